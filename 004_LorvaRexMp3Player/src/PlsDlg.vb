' Lets the user build and edit a playlist of audio files in a dialog and start playback from it.
' Init, called from the constructor, sets up the localized form and the file dialogs, then loads
' the default playlist from the storage card. Menu handlers open one shared open-file dialog in
' playlist, file or folder mode, and its done handler uses the folders-only flag and the extension
' to decide whether to add a folder, add a file or replace the list. Edits set bShouldSave, and
' the Play and Close buttons write the list to default.m3u before hiding the dialog. Handlers for
' the Playlist's AddedAt, Cleared, RemovedAt and SelectedAt events keep the list box in step with
' it.
Imports Pronto
Imports Pronto.StandardDialogs
Imports System.IO

Public Class PlsDlg

    ''' <summary>
    ''' Init must run after InitializeComponent because it uses btPlay and btClose, and the Playlist
    ''' event handlers it can trigger touch lsFiles and tbTitle.
    ''' </summary>
    Public Sub New(ByVal oSettings As Options)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Init(oSettings)
    End Sub

    ''' <summary>
    ''' Carries no arguments, so a subscriber has to read the chosen song through the Playlist
    ''' property.
    ''' </summary>
    Public Event Play()
    Private Const sMainSection As String = "Playlist"
    Private Const sLastPls As String = "LastPlaylist"
#Region "Variables and properties"
    ''' <summary>
    ''' Set by the edit handlers and by every OK in the open-file dialog; btPlay and btClose check
    ''' it, overwrite default.m3u and clear it.
    ''' </summary>
    Dim bShouldSave As Boolean
    ''' <summary>
    ''' Holds only the file name without folder or extension, and is offered as the suggested name
    ''' in the save dialog.
    ''' </summary>
    Dim sLastPlaylist As String = ""    'Name of the last playlist loaded or saved
    ''' <summary>
    ''' The selection at the moment the dialog was activated, with -1 for none; btClose puts the
    ''' Playlist back on it.
    ''' </summary>
    Dim nLastIndex As Int32
    ''' <summary>
    ''' Empty when the list is usable, otherwise a load error or the empty-playlist text; adding a
    ''' song clears it again.
    ''' </summary>
    Dim sPlaylistStatus As String

    ''' <summary>
    ''' One remembered folder per dialog mode, so each menu item reopens the shared dialog where
    ''' that kind of pick was last made.
    ''' </summary>
    Dim sLastMp3Path As String
    Dim sLastPlaylsitPath As String
    Dim sLastFolderPath As String

    Private WithEvents oFileDlg As OpenFileDlg
    Private WithEvents oSaveDlg As SaveAsDlg
    Private WithEvents oFR As FormReader
    Dim oSettings As Options
    Private WithEvents oPlaylist As Playlist

    Public ReadOnly Property Playlist() As Playlist
        Get
            Return oPlaylist
        End Get
    End Property

    Public ReadOnly Property PlaylistStatus() As String
        Get
            Return sPlaylistStatus
        End Get
    End Property
#End Region

#Region "Initialization"

    Private Sub Init(ByVal oSettings As Options)
        Me.oSettings = oSettings
        bShouldSave = False
        sLastPlaylist = "default"
        nLastIndex = -1
        sPlaylistStatus = ""

        ' Localizes the controls from the Playlist section of Mp3Player.xml and binds btPlay and
        ' btClose as the default and cancel buttons.
        oFR = New FormReader(Me, False)

        oFR.LocalizeControls("Mp3Player.xml", sMainSection)
        oFR.SetDefaultButton(btPlay)
        oFR.SetCancelButton(btClose)

        oFileDlg = New OpenFileDlg
        sLastFolderPath = Pronto.Strings.Pathes.StorageCard
        sLastMp3Path = Pronto.Strings.Pathes.StorageCard
        sLastPlaylsitPath = Pronto.Strings.Pathes.StorageCard
        oFileDlg.Directory = Pronto.Strings.Pathes.StorageCard

        oSaveDlg = New SaveAsDlg
        ' Saving is limited to the storage card and \STICK, and only those paths are shown.
        Dim alcard As New ArrayList
        alcard.Add(Pronto.Strings.Pathes.StorageCard)
        alcard.Add("\STICK")
        oSaveDlg.FileFilter.AllowedPathes = alcard
        oSaveDlg.FileFilter.ShowAllowedPathOnly = True
        oSaveDlg.OverwritePrompt_SaveButton = True
        oSaveDlg.DefaultExt = "m3u"

        oPlaylist = New Playlist(oSettings.Strings)
        ' Only IOException is caught here, so any other load failure propagates out of the
        ' constructor.
        Try
            oPlaylist.Load("\Storage Card\default.m3u", False)
        Catch ioe As IO.IOException
            sPlaylistStatus = ioe.Message
        End Try

        ' The empty-list message is set only when loading raised no error, so an error text is not
        ' overwritten.
        If sPlaylistStatus = "" Then
            If Playlist.Length <= 0 Then
                sPlaylistStatus = oSettings.Strings.msg_playlist_empty
            End If
        End If
        'Select first song if it exists
        oPlaylist.SelectFirst()
    End Sub

#End Region

#Region "Menu"

    Private Sub miPlNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlNew.Click
        ' The Cleared handler empties the list box, and bShouldSave makes the next Play or Close
        ' write the empty list over default.m3u.
        oPlaylist.Clear()
        sLastPlaylist = "default"
        bShouldSave = True
    End Sub

    Private Sub miPlOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlOpen.Click
        oFileDlg.Directory = sLastPlaylsitPath
        oFileDlg.FileFilter.ShowFoldersOnly = False
        oFileDlg.FileFilter.FileSearchPattern = "*.m3u"
        oFileDlg.Show()
    End Sub

    Private Sub miPlSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlSave.Click
        ' Unlike the open dialog, the save dialog always starts at the storage card root.
        oSaveDlg.Directory = Pronto.Strings.Pathes.StorageCard
        oSaveDlg.Show(sLastPlaylist)
    End Sub


    Private Sub miPlAddFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlAddFile.Click
        oFileDlg.Directory = sLastMp3Path
        oFileDlg.FileFilter.ShowFoldersOnly = False
        oFileDlg.FileFilter.FileSearchPattern = "*.*"
        oFileDlg.Show()
    End Sub

    Private Sub miPlAddDir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlAddDir.Click
        oFileDlg.Directory = sLastFolderPath
        oFileDlg.FileFilter.ShowFoldersOnly = True
        oFileDlg.FileFilter.FileSearchPattern = "*"
        oFileDlg.Show()
    End Sub

    Private Sub miPlRemSel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlRemSel.Click
        ' SelectedIndex is -1 when nothing is selected, and the same guard is used by each move
        ' handler below.
        If lsFiles.SelectedIndex < 0 Then
            Return

        End If
        ' The RemovedAt handler then reselects the row at the same index, or the new last row.
        oPlaylist.RemoveSongAt(lsFiles.SelectedIndex, True)
        bShouldSave = True
    End Sub

    Private Sub miPlMoveUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlMoveUp.Click
        If lsFiles.SelectedIndex < 0 Then
            Return
        End If
        oPlaylist.MoveUp(lsFiles.SelectedIndex)
        bShouldSave = True
    End Sub

    Private Sub miPlMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlMoveDown.Click
        If lsFiles.SelectedIndex < 0 Then
            Return
        End If
        oPlaylist.MoveDown(lsFiles.SelectedIndex)
        bShouldSave = True
    End Sub

    Private Sub miPlMoveFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlMoveFirst.Click
        If lsFiles.SelectedIndex < 0 Then
            Return

        End If
        oPlaylist.MoveFirst(lsFiles.SelectedIndex)
        bShouldSave = True
    End Sub

    Private Sub miPlMoveLast_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPlMoveLast.Click
        If lsFiles.SelectedIndex < 0 Then
            Return
        End If
        oPlaylist.MoveLast(lsFiles.SelectedIndex)
        bShouldSave = True
    End Sub

#End Region

#Region "New/load/save"

    Private Sub PlsDlg_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Setting Checked below fires CheckStateChanged, but those handlers return early because
        ' the boxes now equal the options.
        nLastIndex = lsFiles.SelectedIndex

        cbAutoAdvance.Checked = oSettings.PlaylistOptions.AutomaticAdvance
        cbConinuosPlay.Checked = oSettings.PlaylistOptions.ContinuousPlay
        cbRandom.Checked = oSettings.PlaylistOptions.RandomPlayback
    End Sub

    Private Sub oFileDlg_done(ByVal result As OpenFileDlg.enButton, ByVal fullname As String) Handles oFileDlg.done
        ' Cancel returns before bShouldSave is set, so nothing is marked for saving.
        If result <> OpenFileDlg.enButton.OK Then
            Return
        End If
        ' Only the extension is lowercased, so its match is case-insensitive and the path still
        ' names the file on a case-sensitive file system.

        If oFileDlg.FileFilter.ShowFoldersOnly Then
            ' In folder mode fullname is the chosen folder, and every audio file directly inside
            ' it is appended.
            sLastFolderPath = oFileDlg.Directory
            LoadFolder(fullname)
        Else
            ' A file with any other extension matches no case and adds nothing, yet still sets
            ' bShouldSave below.
            Select Case IO.Path.GetExtension(fullname).ToLower()
                Case ".mp3", ".wma", ".wav"
                    sLastMp3Path = oFileDlg.Directory
                    LoadFile(fullname)

                Case ".m3u"
                    sLastPlaylist = IO.Path.GetFileNameWithoutExtension(fullname)
                    sLastPlaylsitPath = oFileDlg.Directory

                    ' Clearing first makes the loaded file replace the list rather than extend it,
                    ' and any load error is kept as the status.
                    oPlaylist.Clear()
                    Try
                        oPlaylist.Load(fullname, False)
                    Catch ex As Exception
                        sPlaylistStatus = ex.Message
                    End Try
                    oPlaylist.SelectFirst()
            End Select
        End If
        bShouldSave = True
    End Sub

    Private Function IsCardWriteProtected() As Boolean
        ' Probes writability by creating and deleting a scratch file in the storage card root;
        ' only an IOException counts as protected.
        Dim sTestFile As String = IO.Path.Combine(Pronto.Strings.Pathes.StorageCard, "testcardfile.file")
        Dim fs As IO.FileStream
        Try
            fs = IO.File.Create(sTestFile)
        Catch eioe As IO.IOException
            Return True

        End Try
        fs.Close()
        IO.File.Delete(sTestFile)

        Return False
    End Function

    Private Sub oSaveDlg_done(ByVal result As SaveAsDlg.enButton, ByVal fullname As String) Handles oSaveDlg.done
        If result = SaveAsDlg.enButton.Save Then
            ' Returning here leaves sLastPlaylist unchanged, so the next save still offers the
            ' previous name.
            If IsCardWriteProtected Then
                Pronto.StandardDialogs.MsgBox.Show(oSettings.Strings.msg_card_write_protected, Pronto.StandardDialogs.MsgBox.enButtons.OK, Pronto.StandardDialogs.MsgBox.enDefaultBt.Second, Nothing)
                Return
            End If
            sLastPlaylist = IO.Path.GetFileNameWithoutExtension(fullname)
            ' A name without the extension gets it appended, for example "mix" is saved as
            ' "mix.m3u".
            If IO.Path.GetExtension(fullname) = ".m3u" Then
                oPlaylist.Save(fullname)
            Else
                fullname = fullname & ".m3u"
                oPlaylist.Save(fullname)
            End If
        End If
    End Sub

    Private Sub LoadFolder(ByVal sPath As String)
        ' GetFiles is not recursive, so subfolders are ignored; lowercasing each path lets ".MP3"
        ' match.
        Dim arrSongs() As String = IO.Directory.GetFiles(sPath)

        For Each sSong As String In arrSongs
            Select Case IO.Path.GetExtension(sSong.ToLower)
                Case ".mp3", ".wma", ".wav"
                    oPlaylist.AddSong(New MediaFile(sSong, Nothing), False)
                Case Else

            End Select
        Next
        oPlaylist.SelectFirst()
        bShouldSave = True
    End Sub

    Private Sub LoadFile(ByVal sPath As String)
        Dim oMf As New MediaFile(sPath, Nothing)
        ' An empty list just gets the song appended.
        If oPlaylist.Length <= 0 Then
            'Add song to playlist
            oPlaylist.AddSong(oMf, True)
            bShouldSave = True
            Return
        End If
        'Insert song at first position after current selected position
        Dim nNewIndex As Int32 = lsFiles.SelectedIndex + 1
        If nNewIndex >= 0 And nNewIndex < lsFiles.Items.Count Then
            oPlaylist.InsertSong(oMf, nNewIndex, True)
        Else
            oPlaylist.AddSong(oMf, True)
        End If

        bShouldSave = True
    End Sub


#End Region

#Region "Modes check boxes"
    Private Sub cbAutoAdvance_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbAutoAdvance.CheckStateChanged
        ' Returning when nothing changed avoids saving the options again when Activated syncs the
        ' boxes.
        If oSettings.PlaylistOptions.AutomaticAdvance = cbAutoAdvance.Checked Then
            Return
        End If
        oSettings.PlaylistOptions.AutomaticAdvance = cbAutoAdvance.Checked
        oSettings.Save(oSettings.PlaylistOptions)
    End Sub

    Private Sub cbConinuosPlay_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbConinuosPlay.CheckStateChanged
        If oSettings.PlaylistOptions.ContinuousPlay = cbConinuosPlay.Checked Then
            Return
        End If
        oSettings.PlaylistOptions.ContinuousPlay = cbConinuosPlay.Checked
        oSettings.Save(oSettings.PlaylistOptions)
    End Sub

    Private Sub cbRandom_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbRandom.CheckStateChanged
        If oSettings.PlaylistOptions.RandomPlayback = cbRandom.Checked Then
            Return
        End If
        oSettings.PlaylistOptions.RandomPlayback = cbRandom.Checked
        oSettings.Save(oSettings.PlaylistOptions)
    End Sub
#End Region

#Region "Win buttons"
    Private Sub btPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btPlay.Click
        ' Edits are saved to default.m3u whatever named playlist was loaded, so that is the list
        ' the dialog reloads when it is next constructed.
        If bShouldSave Then
            oPlaylist.Save("\Storage Card\default.m3u")
            bShouldSave = False
        End If
        'Play and hide dialog
        If Me.lsFiles.Items.Count > 0 Then
            If lsFiles.SelectedIndex >= 0 Then
                RaiseEvent Play()
            End If
        End If
        Me.Hide()
    End Sub

    Private Sub btClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClose.Click
        If bShouldSave Then
            oPlaylist.Save("\Storage Card\default.m3u")
            bShouldSave = False
        End If

        ' Undoes any selection made while the dialog was open, so closing does not leave the
        ' Playlist on a browsed song.
        If nLastIndex > -1 Then
            oPlaylist.SelectAt(nLastIndex)
        End If
        Me.Hide()
    End Sub
#End Region

#Region "Playlist events"
    Private Sub lsFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lsFiles.SelectedIndexChanged
        ' The list box drives the Playlist selection, and tbTitle shows position over length, for
        ' example "3/10".
        oPlaylist.SelectAt(lsFiles.SelectedIndex)
        tbTitle.Text = oPlaylist.Position.ToString & "/" & oPlaylist.Length.ToString
    End Sub

    Private Sub oPlaylist_AddedAt(ByVal sTitle As String, ByVal nIndex As Integer) Handles oPlaylist.AddedAt
        ' Inserting at the reported index keeps the rows in the same order as the Playlist.
        lsFiles.Items.Insert(nIndex, sTitle)
        tbTitle.Text = oPlaylist.Position.ToString & "/" & oPlaylist.Length.ToString
        sPlaylistStatus = ""
    End Sub

    Private Sub oPlaylist_Cleared() Handles oPlaylist.Cleared
        lsFiles.Items.Clear()
        sPlaylistStatus = oSettings.Strings.msg_playlist_empty
        tbTitle.Text = oPlaylist.Position.ToString & "/" & oPlaylist.Length.ToString
    End Sub

    Private Sub oPlaylist_RemovedAt(ByVal nIndex As Integer) Handles oPlaylist.RemovedAt
        ' Indexes outside the rows are ignored.
        If nIndex < 0 Then Return
        If nIndex >= lsFiles.Items.Count Then Return

        lsFiles.Items.RemoveAt(nIndex)
        If lsFiles.Items.Count <= 0 Then
            sPlaylistStatus = oSettings.Strings.msg_playlist_empty
            tbTitle.Text = oPlaylist.Position.ToString & "/" & oPlaylist.Length.ToString
            Return
        End If
        ' Example: removing row 4 of 5 leaves 4 rows, so row 3 is selected; removing row 1 selects
        ' the new row 1, the song that followed.
        If nIndex >= lsFiles.Items.Count Then
            lsFiles.SelectedIndex = nIndex - 1
        Else
            lsFiles.SelectedIndex = nIndex
        End If
        tbTitle.Text = oPlaylist.Position & "/" & oPlaylist.Length.ToString
    End Sub

    Private Sub oPlaylist_SelectedAt(ByVal nIndex As Integer) Handles oPlaylist.SelectedAt
        If nIndex < 0 Then
            Return
        End If

        If nIndex >= lsFiles.Items.Count Then
            Return
        End If

        'If already selected return
        If nIndex = lsFiles.SelectedIndex Then
            Return
        End If
        ' This fires lsFiles_SelectedIndexChanged, which calls SelectAt; if that raises SelectedAt
        ' again, the equality check above ends the round trip.
        lsFiles.SelectedIndex = nIndex
    End Sub

#End Region

End Class
