' Tests Playlist directly, without the editor. ABC builds a list of three songs from files it
' writes to a temporary folder. Positions count from 1, and 0 means no current song, as the traces
' below show.
Imports System.IO
Imports System.Linq
Imports LorvaRex.Mp3Player

''' <summary>The rules of the playlist that the editor and the player rest on.</summary>
Public Class PlaylistTests

    ''' <summary>
    ''' Shared by every test; ABC rewrites the same three files on each call.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "P004_Playlist")

    ''' <summary>A playlist of the songs A.mp3, B.mp3, C.mp3 (files in a temporary folder).</summary>
    Private Shared Function ABC() As Playlist
        Directory.CreateDirectory(Dir)
        Dim pl As New Playlist(New Strings.Strings)
        For Each n As String In {"A", "B", "C"}
            PlaylistEditorTests.WriteMp3(Path.Combine(Dir, n & ".mp3"))
            pl.AddSong(New MediaFile(Path.Combine(Dir, n & ".mp3"), Nothing), False)
        Next
        Return pl
    End Function

    <Fact>
    Public Sub AnHttpEntryAbortsTheLoadAndEmptiesTheList()
        Dim file As String = Path.Combine(Dir, "stream.m3u")
        Directory.CreateDirectory(Dir)
        IO.File.WriteAllLines(file, {"#EXTM3U", "#EXTINF:local", "\Storage Card\x.mp3", "#EXTINF:radio", "http://127.0.0.1:10700/stream"})
        Dim pl As New Playlist(New Strings.Strings)
        ' The local entry before the http one is not kept: the load fails and the list ends empty.
        Assert.False(pl.Load(file, False))
        Assert.Equal(0, pl.Length)
    End Sub

    <Fact>
    Public Sub LoadTellsTheScreenTheOldSongsAreGoneAndSelectsTheFirstNewOne()
        Dim pl As Playlist = ABC()
        pl.SelectFirst()
        Dim cleared As Boolean = False
        AddHandler pl.Cleared, Sub() cleared = True
        Dim file As String = Path.Combine(Dir, "other.m3u")
        ' D.mp3 is never written, yet the load succeeds.
        IO.File.WriteAllLines(file, {"#EXTM3U", "#EXTINF:D", Path.Combine(Dir, "D.mp3")})
        Assert.True(pl.Load(file, False))
        Assert.True(cleared)
        ' The song's name is the file name without its extension.
        Assert.Equal("D", pl.CurrentSong.Name)
    End Sub

    <Fact>
    Public Sub RemovingASongWithoutSelectingNextKeepsTheCurrentOneOrNone()
        Dim pl As Playlist = ABC()
        pl.SelectLast()
        ' Removing A while C is current leaves C at place 2, still the last.
        pl.RemoveSongAt(0, False)
        Assert.Equal(2, pl.Position)
        Assert.True(pl.IsLast)
        pl.SelectPrevious()
        Assert.Equal(1, pl.Position)
        ' FindSong counts from 0: B is at place 1 but index 0.
        Assert.Equal(0, pl.FindSong(pl.CurrentSong))
        ' Removing the current song with no next selected leaves Position 0 and no current song;
        ' SelectNext then starts at 1.
        pl.RemoveSongAt(0, False)
        Assert.Equal(0, pl.Position)
        Assert.Null(pl.CurrentSong)
        pl.SelectNext()
        Assert.Equal(1, pl.Position)
    End Sub

    <Fact>
    Public Sub RandomPlaysEverySongOnceBeforeAnyRepeatsAndNoneOfAnEmptyList()
        Dim pl As Playlist = ABC()
        Dim picked As New List(Of Integer)
        For i As Integer = 1 To 3
            Assert.True(pl.SelectRandom())
            picked.Add(pl.Position)
        Next
        ' Three random picks give places 1, 2 and 3 once each; a fourth pick still succeeds.
        Assert.Equal({1, 2, 3}, picked.OrderBy(Function(p) p).ToArray())
        Assert.True(pl.SelectRandom())
        pl.Clear()
        ' On an empty list no song is picked and the current song stays Nothing.
        Assert.False(pl.SelectRandom())
        Assert.Null(pl.CurrentSong)
    End Sub

End Class
