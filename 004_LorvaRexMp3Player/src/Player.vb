''' <summary>
''' Joins the playlist editor to the shell: the shell's menu item opens the editor, and its Play plays
''' the selected song through the device's MP3 player. When a song ends, the play modes choose the
''' next one.
''' </summary>
Public Class Player
    Private oSettings As Options
    Private WithEvents oPlsDlg As PlsDlg
    Private WithEvents oAppManager As Pronto.AppManager
    Private WithEvents oMp3 As ProntoLib.Mp3Player
    Private bPlaying As Boolean
    Private bPlayAfterStop As Boolean

    Public Sub New()
        oSettings = New Options
        oPlsDlg = New PlsDlg(oSettings)
        oAppManager = New Pronto.AppManager(oPlsDlg)
        oAppManager.AddMenuItem("Playlist", Pronto.AppManager.MenuSection.Program, 1000)
        oMp3 = New ProntoLib.Mp3Player
    End Sub

    Private Sub oAppManager_On_MenuItemClick(ByVal mi As MenuItem) Handles oAppManager.On_MenuItemClick
        oPlsDlg.Show()
        oPlsDlg.BringToFront()
    End Sub

    Private Sub oPlsDlg_Play() Handles oPlsDlg.Play
        If bPlaying Then
            ' The player opens a file only when stopped, so the song that plays is stopped first.
            bPlayAfterStop = True
            oMp3.StopPlay()
        Else
            PlayCurrent()
        End If
    End Sub

    Private Sub PlayCurrent()
        oMp3.Play(oPlsDlg.Playlist.CurrentSong.Path)
    End Sub

    Private Sub oMp3_OnPlayBegin() Handles oMp3.OnPlayBegin
        bPlaying = True
    End Sub

    Private Sub oMp3_OnStopped() Handles oMp3.OnStopped
        bPlaying = False
        If bPlayAfterStop Then
            bPlayAfterStop = False
            PlayCurrent()
        End If
    End Sub

    Private Sub oMp3_OnPlayComplete() Handles oMp3.OnPlayComplete
        bPlaying = False
        Dim oModes As PlaylistOptions = oSettings.PlaylistOptions
        Dim oPls As Playlist = oPlsDlg.Playlist
        If Not oModes.AutomaticAdvance Then Return
        If oModes.RandomPlayback Then
            If Not oPls.SelectRandom() Then Return
        ElseIf Not oPls.IsLast Then
            oPls.SelectNext()
        ElseIf oModes.ContinuousPlay Then
            oPls.SelectFirst()
        Else
            Return
        End If
        PlayCurrent()
    End Sub
End Class
