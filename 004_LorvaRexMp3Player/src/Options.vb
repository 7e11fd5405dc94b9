''' <summary>
''' The player's settings: its messages (Mp3Player.xml may give them in the device's language) and the
''' play modes, which are kept in the user data.
''' </summary>
Public Class Options
    Private Const sFile As String = "Mp3Player.xml"

    Public Strings As New Strings.Strings
    Public PlaylistOptions As New PlaylistOptions

    Public Sub New()
        Pronto.FormReader.LocalizeStrings(Strings, sFile, "")
        Pronto.FormReader.ReadUserData(PlaylistOptions, sFile, PlaylistOptions.GetType.Name)
    End Sub

    ''' <summary>
    ''' Keeps one group of settings in the user data, in the section named after its class.
    ''' </summary>
    Public Sub Save(ByVal oGroup As Object)
        Pronto.FormReader.WriteUserData(oGroup, sFile, oGroup.GetType.Name)
    End Sub
End Class

''' <summary>
''' What happens when a song ends: go on to the next (AutomaticAdvance), start over after the last
''' (ContinuousPlay), or pick the next at random (RandomPlayback).
''' </summary>
Public Class PlaylistOptions
    Public AutomaticAdvance As Boolean
    Public ContinuousPlay As Boolean
    Public RandomPlayback As Boolean
End Class
