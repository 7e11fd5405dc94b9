' Stand-in members of the notetaker shell's API that 015_SolvoRix (line calculator, phone) calls and the core
' stand-in lacks: the FormReader's menu jump, time as text with seconds, the speech parser's verbosity,
' the shell's clipboard, its dial service and address book.
Namespace Pronto

    Partial Public Class FormReader

        ''' <summary>Opens the form's menu at this item: the item is read out.</summary>
        Public Sub JumpToMenuItem(ByVal mi As MenuItem)
            Output.Braille(mi.Text)
            Output.Speech(mi.Text)
        End Sub

    End Class

    Partial Public Module DateTime

        Public Function Time2HMSStr(ByVal d As Date) As String
            Return d.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

    Public Enum enVerbosity
        None
        Normal
    End Enum

    Partial Public Class ParserControl
        Public verbosity As enVerbosity = enVerbosity.Normal
    End Class

End Namespace

Namespace Pronto.Tools

    ''' <summary>The shell's clipboard, shared by all apps: here the desktop's clipboard.</summary>
    Public Class Clipboard

        Public Enum ClipboardFormats
            UnicodeText
        End Enum

        Public Shared Sub SetData(ByVal format As ClipboardFormats, ByVal value As Object)
            System.Windows.Forms.Clipboard.SetText(CStr(value), TextDataFormat.UnicodeText)
        End Sub

    End Class

End Namespace

Namespace Pronto.Applications.Connection

    ''' <summary>Dials (or opens the call or SMS dialog for) a number: number, shown name, dial type, returned state.</summary>
    Public Delegate Sub Del_Dial(ByVal strDialTo As String, ByVal strShow As String, ByVal DialTyp As Integer, ByRef intProcessState As Integer)

    ''' <summary>The shell's dial service: the phone app registers how it dials, for other apps to dial through
    ''' it; no app here dials through it.</summary>
    Public Class AppConnectionDial

        Public Shared Sub RegisterDial(ByVal dialer As Del_Dial)
        End Sub

    End Class

End Namespace

Namespace Pronto.Applications.Phone

    ''' <summary>The shell's address book as the phone app searches it: number to name.</summary>
    Public Class clsPhoneContacts

        Public Shared ReadOnly Contacts As New Dictionary(Of String, String)

        ''' <summary>Sets strName to the contact whose number ends like strPhoneNo (its last 7 digits); leaves it when none.</summary>
        Public Shared Sub Search_NameForCallPhoneNo(ByVal strPhoneNo As String, ByVal intSearchSort As Integer, ByRef strName As String)
            Dim tail As String = Right(strPhoneNo, 7)
            For Each entry As KeyValuePair(Of String, String) In Contacts
                If tail.Length > 0 AndAlso entry.Key.EndsWith(tail) Then
                    strName = entry.Value
                    Return
                End If
            Next
        End Sub

    End Class

End Namespace
