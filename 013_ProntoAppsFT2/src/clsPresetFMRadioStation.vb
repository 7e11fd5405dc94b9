''' <summary>
''' Holds one preset station's name, genre and frequency, all as strings.
''' </summary>
Public Class clsPresetFMRadioStation
    Public Name As String
    Public Genre As String
    Public Frequency As String
End Class
