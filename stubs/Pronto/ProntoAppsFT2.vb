' Stand-in members of the notetaker shell's API that 013_ProntoAppsFT2 (FM radio, e-mail client) calls and
' the core stand-in lacks: the speech parser's spelling state, timed and two-text message boxes, the save
' dialog's folder and pattern filter, free disk space, the mailto request of another instance and the
' address book's contact picker.
Namespace Pronto

    Partial Public Class ParserControl
        ''' <summary>The text is being spelled (read letter by letter).</summary>
        Public IsSpelling As Boolean
    End Class

End Namespace

Namespace Pronto.StandardDialogs

    Partial Public Class MsgBox

        Public Shared Sub ShowMessage(ByVal text As String, ByVal speech As String, ByVal type As enMessageType)
            Show(text, speech)
        End Sub

        ''' <summary>A message that closes by itself after the given time (or on OK), then the callback.</summary>
        Public Shared Sub ShowVolatile(ByVal text As String, ByVal speech As String, ByVal milliseconds As Integer, ByVal callback As MsgBoxDone)
            Output.Speech(speech)
            Using dlg As New MessageForm(text, New DialogResult() {DialogResult.OK}, 0), t As New System.Windows.Forms.Timer
                t.Interval = milliseconds
                AddHandler t.Tick, Sub() dlg.DialogResult = DialogResult.OK
                t.Start()
                dlg.ShowDialog()
            End Using
            If callback IsNot Nothing Then callback(DialogResult.OK)
        End Sub

    End Class

    Partial Public Class SaveAsDlg
        Partial Public Class clsFileFilter
            Public ShowFoldersOnly As Boolean
            Public FileSearchPattern As String = "*"
        End Class
    End Class

End Namespace

Namespace Pronto.Tools

    Partial Public Class Memory
        ''' <summary>Free bytes on the volume of the path.</summary>
        Public Shared Function GetFreeDiskSpace(ByVal path As String) As Long
            Return New IO.DriveInfo(IO.Path.GetPathRoot(IO.Path.GetFullPath(path.Replace("\"c, IO.Path.DirectorySeparatorChar)))).AvailableFreeSpace
        End Function
    End Class

End Namespace

Namespace Pronto.Applications

    ''' <summary>The e-mail client's mailto service: another instance hands its mailto line to the running client.</summary>
    Public Class EmailClient
        Public Shared Event evMailto(ByVal MailTo As String)

        Public Shared Sub Mailto(ByVal line As String)
            RaiseEvent evMailto(line)
        End Sub
    End Class

End Namespace

Namespace Pronto.Applications.Connection

    ''' <summary>A picked contact: address, shown name, field (1 To, 2 Cc, 3 Bcc), returned state.</summary>
    Public Delegate Sub Del_ContactData(ByVal strContactDataPara As String, ByVal strShow As String, ByVal ConnectionDataTyp As Integer, ByRef intProcessState As Integer)

    ''' <summary>The address book's contact picker: an app registers where picked contacts go. The stand-in
    ''' has no address book with e-mail addresses, so the picker offers none.</summary>
    Public Class AppConnectionContactData

        Public Shared Sub RegisterContactData(ByVal receiver As Del_ContactData)
        End Sub

        Public Shared Sub ContactData(ByVal field As String, ByVal filter As String, ByVal typ As Integer, ByRef intProcessState As Integer)
            intProcessState = 0
        End Sub

    End Class

End Namespace
