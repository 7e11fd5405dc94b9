Namespace Strings
    ''' <summary>
    ''' The player's messages. FormReader.LocalizeStrings replaces them with the texts of Mp3Player.xml.
    ''' </summary>
    Public Class Strings
        Public msg_playlist_empty As String = "The playlist is empty"
        Public msg_card_write_protected As String = "The card is write protected"
    End Class
End Namespace
