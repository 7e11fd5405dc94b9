' Stand-in for the notetaker shell's folders (Pronto.Strings.Pathes): the device's folders, which
' land at the root of this machine (\Flashdisk is /Flashdisk, see shared/DESIGN.md).
Namespace Pronto.Strings

    Public Class Pathes
        Public Shared Function Flashdisk() As String
            Return "\Flashdisk"
        End Function
        Public Shared Function ProgramFolder() As String
            Return "\Flashdisk\Pronto"
        End Function
        Public Shared Function Localize(Optional ByVal language As Integer = -1) As String
            Return "\Flashdisk\Pronto\Localize"
        End Function
        Public Shared Function User(Optional ByVal language As Integer = -1) As String
            Return "\Flashdisk\User"
        End Function
        Public Shared Function StorageCard() As String
            Return "\Storage Card"
        End Function
        Public Shared Function Beep() As String
            Return "\Flashdisk\Pronto\Beep"
        End Function
    End Class

End Namespace
