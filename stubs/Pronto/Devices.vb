' Stand-in members of the notetaker shell's API that the interface settings app (012) calls: the
' reading flags of the shell's text box, reading the active control again, a control's localised
' texts by index, and the message box's result type.
Namespace Pronto.Enums
    Public Enum FormReaderPropertyIndex
        speech
        braille
        help
        shortcut
        AutoSpeech
    End Enum
End Namespace

Namespace Pronto.Controls
    Partial Public Class TextBox
        ''' <summary>Whether the shell reads the content (and the label) of the box with the reading voice.</summary>
        Public UseReadingVoiceForContent As Boolean
        Public UseReadingVoiceForLabel As Boolean
    End Class
End Namespace

Namespace Pronto

    Partial Public Class FormReader

        ''' <summary>Reads the active control again, e.g. after its text changed.</summary>
        Public Sub ShowActiveControl()
            GotInfo()
        End Sub

        Partial Public Class clsLocalisationData
            Default Public ReadOnly Property Item(ByVal index As Enums.FormReaderPropertyIndex) As String
                Get
                    Select Case index
                        Case Enums.FormReaderPropertyIndex.speech : Return speech
                        Case Enums.FormReaderPropertyIndex.braille : Return braille
                        Case Enums.FormReaderPropertyIndex.help : Return help
                        Case Enums.FormReaderPropertyIndex.shortcut : Return shortcut
                        Case Else : Return AutoSpeech
                    End Select
                End Get
            End Property
        End Class

    End Class

End Namespace

Namespace Pronto.StandardDialogs
    Partial Public Class MsgBox
        ''' <summary>The answer of a message box, numbered as DialogResult.</summary>
        Public Enum enResult
            None
            OK
            Cancel
            Abort
            Retry
            Ignore
            Yes
            No
        End Enum
    End Class
End Namespace
