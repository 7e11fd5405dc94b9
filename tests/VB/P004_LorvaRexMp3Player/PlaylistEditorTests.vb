' Drives the playlist editor that the Loader registered, found as the registered manager whose
' Owner is a PlsDlg, and does all of it on the interface thread through Ui.Run. Menus are clicked
' by item name through Cal.Click, and check boxes are set through Cal.Member. The open and save
' dialogs are answered by filling the last visible dialog's first list or text box and pressing
' OK. OpenWithTestFolder builds the songs on the storage card, opens the editor from the shell
' item "Playlist", empties it and adds the folder. It returns the names in the order the editor
' shows them, and later tests state the expected orders as places in that array through Order. All
' tests share the one editor and the stored Options.
Imports System.IO
Imports System.Linq
Imports LorvaRex.Mp3Player

''' <summary>The playlist editor's jobs, through the shell's menu item "Playlist" and the editor the Loader built.</summary>
Public Class PlaylistEditorTests

    Private Const Folder As String = "\Storage Card\PlaylistTest"

    ''' <summary>An MP3 file of 0.4 s: one frame header (128 kbit/s, 44.1 kHz) and silence.</summary>
    Friend Shared Sub WriteMp3(ByVal file As String)
        ' 6400 bytes: the header bytes at the start and zeros after them.
        Dim b(6399) As Byte
        b(0) = &HFF : b(1) = &HFB : b(2) = &H90
        IO.File.WriteAllBytes(file, b)
    End Sub

    Private Shared Function Dlg() As PlsDlg
        Return DirectCast(Pronto.AppManager.Registered.Find(Function(m) TypeOf m.Owner Is PlsDlg).Owner, PlsDlg)
    End Function

    ''' <summary>Opens the editor on the songs of the test folder (a.mp3, b.mp3, c.wav, in the folder's order), with the first selected.</summary>
    Private Shared Function OpenWithTestFolder() As String()
        Directory.CreateDirectory(Folder)
        ' c.wav gets the same bytes as the MP3 files.
        For Each f As String In {"a.mp3", "b.mp3", "c.wav"}
            WriteMp3(Folder & "\" & f)
        Next
        ' A file that is no song; the first test checks that only the three songs are listed.
        File.WriteAllText(Folder & "\notes.txt", "")
        Ui.Open("Playlist")
        Menu("miPlNew")
        Menu("miPlAddDir")
        Pick("PlaylistTest")
        ' The folder's order is taken from the editor and not assumed, which is why the first test
        ' sorts it before comparing.
        Return Shown().Split(","c)
    End Function

    ''' <summary>The songs in this order of their first places.</summary>
    Private Shared Function Order(ByVal first() As String, ByVal ParamArray places() As Integer) As String
        ' With first = {"a.mp3","b.mp3","c.wav"}, Order(first, 1, 0, 2) gives "b.mp3,a.mp3,c.wav".
        Return String.Join(",", places.Select(Function(i) first(i)))
    End Function

    ''' <summary>Ticks or clears a check box, as a click does.</summary>
    Private Shared Sub Tick(ByVal box As String, ByVal value As Boolean)
        ' Setting CheckState raises the box's change events, as a click would.
        Ui.Run(Sub() DirectCast(Cal.Member(Dlg(), box), CheckBox).CheckState = If(value, CheckState.Checked, CheckState.Unchecked))
    End Sub

    Private Shared Sub Menu(ByVal item As String)
        Ui.Run(Sub() Cal.Click(Dlg(), item))
    End Sub

    ''' <summary>Answers the open file dialog (or the save dialog) with this name.</summary>
    Private Shared Sub Pick(ByVal name As String)
        Ui.Run(Sub()
                   ' The last match in Application.OpenForms is the dialog opened most recently.
                   Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Visible AndAlso (TypeOf x Is Pronto.StandardDialogs.OpenFileDlg OrElse TypeOf x Is Pronto.StandardDialogs.SaveAsDlg))
                   Dim field As Control = f.Controls.Cast(Of Control)().First(Function(c) TypeOf c Is ListBox OrElse TypeOf c Is TextBox)
                   ' A list selects the item with this name; a text box takes it as typed, and the
                   ' save test types the name without ".m3u".
                   If TypeOf field Is ListBox Then DirectCast(field, ListBox).SelectedItem = name Else field.Text = name
                   f.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
               End Sub)
    End Sub

    Private Shared Function Shown() As String
        Return Ui.Run(Function() String.Join(",", DirectCast(Cal.Member(Dlg(), "lsFiles"), ListBox).Items.Cast(Of String)()))
    End Function

    Private Shared Sub SelectAt(ByVal i As Integer)
        Ui.Run(Sub() DirectCast(Cal.Member(Dlg(), "lsFiles"), ListBox).SelectedIndex = i)
    End Sub

    Private Shared Function Position() As Integer
        Return Ui.Run(Function() Dlg().Playlist.Position)
    End Function

    <Fact>
    Public Sub NewEmptiesTheListAndAddFolderTakesItsSongs()
        Assert.Equal({"a.mp3", "b.mp3", "c.wav"}, OpenWithTestFolder().OrderBy(Function(n) n))
        Assert.Equal("", Ui.Run(Function() Dlg().PlaylistStatus))
        Menu("miPlNew")
        Assert.Equal("", Shown())
        Assert.Equal("The playlist is empty", Ui.Run(Function() Dlg().PlaylistStatus))
    End Sub

    <Fact>
    Public Sub AddFileInsertsTheSongAfterTheSelection()
        ' The song sits beside the test folder, so adding the folder does not pick it up.
        Dim song As String = "\Storage Card\PlaylistTest.MP3"
        WriteMp3(song)
        Try
            Dim first() As String = OpenWithTestFolder()
            Menu("miPlAddFile")
            Pick("PlaylistTest.MP3")
            ' The new song goes right after the selected first song, and the selection moves to
            ' it: place 2, counted from 1.
            Assert.Equal(first(0) & ",PlaylistTest.MP3," & Order(first, 1, 2), Shown())
            Assert.Equal(2, Position())
        Finally
            File.Delete(song)
        End Try
    End Sub

    <Fact>
    Public Sub MoveMenusReorderTheListAndRemoveTakesTheSelectedSongOut()
        Dim first() As String = OpenWithTestFolder()
        ' Each move menu moves the selected song, and the selection follows it: down, to the end,
        ' up, then back to the start.
        Menu("miPlMoveDown")
        Assert.Equal(Order(first, 1, 0, 2), Shown())
        Menu("miPlMoveLast")
        Assert.Equal(Order(first, 1, 2, 0), Shown())
        Menu("miPlMoveUp")
        Assert.Equal(Order(first, 1, 0, 2), Shown())
        Menu("miPlMoveFirst")
        Assert.Equal(Order(first, 0, 1, 2), Shown())
        SelectAt(1)
        ' Removing the second song selects the one that followed it.
        Menu("miPlRemSel")
        Assert.Equal(Order(first, 0, 2), Shown())
        Assert.Equal(first(2), Ui.Run(Function() Dlg().Playlist.CurrentSong.Name))
    End Sub

    <Fact>
    Public Sub SaveWritesAnM3uThatOpenLoadsAgain()
        Dim saved As String = "\Storage Card\PlaylistTestMix.m3u"
        Try
            Dim first() As String = OpenWithTestFolder()
            Menu("miPlSave")
            Pick("PlaylistTestMix")
            ' Saving "PlaylistTestMix" creates PlaylistTestMix.m3u, whose first line is the
            ' #EXTM3U header.
            Assert.Equal("#EXTM3U", File.ReadAllLines(saved)(0))
            Menu("miPlNew")
            Menu("miPlOpen")
            Pick("PlaylistTestMix.m3u")
            Assert.Equal(Order(first, 0, 1, 2), Shown())
            ' Loading keeps the saved order and selects the first song.
            Assert.Equal(1, Position())
            ' a damaged playlist is reported, not a crash
            File.WriteAllLines(saved, {"#EXTM3U", "#EXTINF:", "a" & ChrW(0) & ".mp3"})
            Menu("miPlOpen")
            Pick("PlaylistTestMix.m3u")
            Assert.NotEqual("", Ui.Run(Function() Dlg().PlaylistStatus))
        Finally
            File.Delete(saved)
        End Try
    End Sub

    <Fact>
    Public Sub PlayModeBoxesAreKeptAcrossARestart()
        Ui.Open("Playlist")
        For Each box As String In {"cbAutoAdvance", "cbConinuosPlay", "cbRandom"}
            Tick(box, True)
        Next
        ' A new Options reads the stored settings, so the ticks must have been saved when they
        ' were set.
        Dim restarted As New Options
        Assert.True(restarted.PlaylistOptions.AutomaticAdvance AndAlso restarted.PlaylistOptions.ContinuousPlay AndAlso restarted.PlaylistOptions.RandomPlayback)
        Tick("cbRandom", False)
        Assert.False(New Options().PlaylistOptions.RandomPlayback)
        Tick("cbAutoAdvance", False)
        ' Clears the boxes again so the other tests start with all play modes off.
        Tick("cbConinuosPlay", False)
    End Sub

    <Fact>
    Public Sub PlayPlaysTheSelectedSongAndTheModesPickTheNext()
        OpenWithTestFolder()
        Tick("cbAutoAdvance", True)
        Tick("cbConinuosPlay", True)
        Try
            SelectAt(1)
            Ui.Run(Sub() Cal.Click(Dlg(), "btPlay"))
            ' Playing hides the editor.
            Assert.False(Ui.Run(Function() Dlg().Visible))
            ' b ends, then c (the last), after which continuous play starts over
            Assert.True(Ui.WaitFor(Function() Dlg().Playlist.Position = 3))
            Assert.True(Ui.WaitFor(Function() Dlg().Playlist.Position = 1))
            Tick("cbConinuosPlay", False)
            Assert.True(Ui.WaitFor(Function() Dlg().Playlist.Position = 3))
            ' Each song lasts 0.4 s, so after 600 ms the player would have moved on if it were
            ' going to; with continuous play off it stays on the last song, 3.
            Threading.Thread.Sleep(600)
            Assert.Equal(3, Position())
        Finally
            Tick("cbAutoAdvance", False)
            Tick("cbConinuosPlay", False)
        End Try
    End Sub

End Class
