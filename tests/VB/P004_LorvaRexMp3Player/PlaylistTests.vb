Imports System.IO
Imports System.Linq
Imports LorvaRex.Mp3Player

''' <summary>The rules of the playlist that the editor and the player rest on.</summary>
Public Class PlaylistTests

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

    Private Shared Function Names(ByVal pl As Playlist) As String
        Return String.Join(",", pl.Songs.Cast(Of MediaFile)().Select(Function(m) m.Name))
    End Function

    <Fact>
    Public Sub SaveAndLoadKeepNamesAndPathsInM3u()
        Dim pl As Playlist = ABC()
        pl.AddSong(New MediaFile("\Storage Card\x.mp3", "Song X"), False)
        Dim file As String = Path.Combine(Dir, "round.m3u")
        pl.Save(file)
        Assert.Equal({"#EXTM3U", "#EXTINF:A.mp3", Path.Combine(Dir, "A.mp3")}, IO.File.ReadAllLines(file).Take(3).ToArray())
        Dim back As New Playlist(New Strings.Strings)
        Assert.True(back.Load(file, False))
        Assert.Equal("A.mp3,B.mp3,C.mp3,Song X", Names(back))
        Assert.Equal("\Storage Card\x.mp3", DirectCast(back.Songs(3), MediaFile).Path)
        Assert.Equal(1, back.Position)
    End Sub

    <Fact>
    Public Sub AnHttpEntryAbortsTheLoadAndEmptiesTheList()
        Dim file As String = Path.Combine(Dir, "stream.m3u")
        Directory.CreateDirectory(Dir)
        IO.File.WriteAllLines(file, {"#EXTM3U", "#EXTINF:local", "\Storage Card\x.mp3", "#EXTINF:radio", "http://127.0.0.1:10700/stream"})
        Dim pl As New Playlist(New Strings.Strings)
        Assert.False(pl.Load(file, False))
        Assert.Equal(0, pl.Length)
    End Sub

    <Fact>
    Public Sub MovesReorderAndKeepTheMovedSongSelected()
        Dim pl As Playlist = ABC()
        pl.MoveDown(0)
        Assert.Equal("B.mp3,A.mp3,C.mp3", Names(pl))
        Assert.Equal("A.mp3", pl.CurrentSong.Name)
        pl.MoveLast(0)
        Assert.Equal("A.mp3,C.mp3,B.mp3", Names(pl))
        pl.MoveFirst(1)
        Assert.Equal("C.mp3,A.mp3,B.mp3", Names(pl))
        pl.MoveUp(2)
        Assert.Equal("C.mp3,B.mp3,A.mp3", Names(pl))
        Assert.Equal(2, pl.Position)
        pl.MoveUp(0)
        pl.MoveDown(2)
        Assert.Equal("C.mp3,B.mp3,A.mp3", Names(pl))
    End Sub

    <Fact>
    Public Sub RandomPlaysEverySongOnceBeforeAnyRepeats()
        Dim pl As Playlist = ABC()
        Dim picked As New List(Of Integer)
        For i As Integer = 1 To 3
            Assert.True(pl.SelectRandom())
            picked.Add(pl.Position)
        Next
        Assert.Equal({1, 2, 3}, picked.OrderBy(Function(p) p).ToArray())
        Assert.True(pl.SelectRandom())
    End Sub

End Class
