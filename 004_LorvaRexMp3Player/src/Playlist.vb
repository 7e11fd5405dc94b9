' Keeps an ordered list of MediaFile songs with a current selection, and reads and writes that
' list as an extended M3U file. Each change to the list or selection is announced through an event
' so a view can mirror it. The current index and current song are kept together, with -1 and
' Nothing meaning nothing is selected. SelectAt is the only method that raises SelectedAt, and it
' does nothing when asked for the index already current, so callers reset the index to -1 first to
' force the event. A separate pool of not-yet-picked indices drives random selection and is
' rebuilt whenever the list changes.
Imports System.IO
Imports System.IO.IsolatedStorage
Imports LorvaRex.Mp3Player.Strings

Public Class Playlist
    Public Event AddedAt(ByVal sTitle As String, ByVal nIndex As Integer)
    Public Event RemovedAt(ByVal nIndex As Integer)
    Public Event Cleared()
    Public Event SelectedAt(ByVal nIndex As Integer)

    Private Const sDefPls As String = "\Storage Card\default.m3u"
    Private Const sPlsHdr As String = "#EXTM3U"
    Private Const sInfoHdr As String = "#EXTINF:"

    Private oStrings As Strings.Strings

    Private arSongs As ArrayList
    ''' <summary>
    ''' Indices still available to SelectRandom in the current shuffle round, drawn without
    ''' replacement.
    ''' </summary>
    Private arPending As ArrayList
    ''' <summary>
    ''' Zero-based index of the selected song, or -1 when none is selected; oCrtSong always holds
    ''' the entry at this index or Nothing.
    ''' </summary>
    Private nCrtSong As Integer
    Private oCrtSong As MediaFile

    Public ReadOnly Property Position() As Integer
        Get
            ' One-based for display, so it reads 0 when nothing is selected.
            Return nCrtSong + 1
        End Get
    End Property

    Public ReadOnly Property Length() As Integer
        Get
            Return arSongs.Count
        End Get
    End Property

    Public ReadOnly Property CurrentSong() As MediaFile
        Get
            Return oCrtSong
        End Get
    End Property

    Public ReadOnly Property Songs() As ArrayList
        Get
            Return arSongs
        End Get
    End Property

    Public ReadOnly Property IsFirst() As Boolean
        Get
            If nCrtSong = 0 Then Return True Else Return False
        End Get
    End Property

    Public ReadOnly Property IsLast() As Boolean
        Get
            If nCrtSong = arSongs.Count - 1 Then Return True Else Return False
        End Get
    End Property

    Public Sub New(ByVal oStrings As Strings.Strings)
        Me.oStrings = oStrings
        arSongs = New ArrayList
        arPending = New ArrayList
        oCrtSong = Nothing
        nCrtSong = -1
    End Sub

    ''' <summary>
    ''' Refills the pool with every index 0 to Count-1. Any add, insert, remove or clear calls this,
    ''' so the shuffle round starts over after each change.
    ''' </summary>
    Private Sub RefreshPending()
        arPending.Clear()
        Dim i As Integer = 0
        For i = 0 To arSongs.Count - 1 Step 1
            arPending.Add(i)
        Next
    End Sub

    Public Function Load(Optional ByVal sFile As String = sDefPls, _
                         Optional ByVal clearBeforeLoad As Boolean = False) As Boolean

        ' A missing default playlist is created empty, which then fails the header check below.
        ' Any other path must already exist; opening a missing one throws FileNotFoundException,
        ' an IOException, so Load returns False.
        Dim eFileMode As FileMode = FileMode.OpenOrCreate
        If String.Compare(sFile, sDefPls) <> 0 Then eFileMode = FileMode.Open
        Dim isr As StreamReader = Nothing
        Try
            isr = New StreamReader(New FileStream(sFile, eFileMode))
        Catch ioEx As IOException
            Return False
        End Try

        Dim sLine As String = isr.ReadLine
        ' The first line must begin with the M3U header or nothing is loaded and the current list
        ' is kept.
        If sLine Is Nothing OrElse Not sLine.StartsWith(sPlsHdr) Then
            isr.Close()
            Return False
        End If

        If clearBeforeLoad Then
            Me.Clear()
        End If

        Clear()

        Dim bRet As Boolean = True
        ' Only "#EXTINF:" lines matter: the text after the tag becomes the song name and the
        ' following line its path. Any other line is skipped.
        While sLine IsNot Nothing
            sLine = isr.ReadLine
            If sLine Is Nothing Then Exit While

            If sLine.StartsWith(sInfoHdr) Then
                Dim sPath As String = isr.ReadLine
                If sPath IsNot Nothing Then
                    ' A network path empties the whole list and makes Load return False, so no
                    ' partial playlist remains.
                    If sPath.StartsWith("http://") Then
                        Clear()
                        bRet = False
                        Exit While
                    End If

                    Dim oMedia As MediaFile = New MediaFile(sPath, sLine.Substring(sInfoHdr.Length))
                    ' Songs are added without the file-exists check that InsertSong applies, and
                    ' each raises AddedAt.
                    AddSong(oMedia, False)
                End If
            End If
        End While

        isr.Close()

        If bRet Then
            RefreshPending()
            SelectFirst()
        End If
        Return bRet
    End Function

    Public Sub AddSong(ByVal oSong As MediaFile, ByVal bSelect As Boolean)
        ' ArrayList.Add returns the index of the new entry, which is always the last one.
        Dim nIdx As Integer = arSongs.Add(oSong)
        RefreshPending()
        RaiseEvent AddedAt(oSong.Name, nIdx)
        If bSelect Then SelectAt(nIdx)
    End Sub

    Public Sub InsertSong(ByVal oSong As MediaFile, ByVal nIndex As Integer, ByVal bSelect As Boolean)
        ' Nonexistent files and indices outside 0 to Count are ignored silently; Count itself
        ' appends.
        If Not File.Exists(oSong.Path) Then Return
        If nIndex < 0 Or nIndex > arSongs.Count Then Return

        arSongs.Insert(nIndex, oSong)
        RefreshPending()
        RaiseEvent AddedAt(oSong.Name, nIndex)
        ' Forces SelectAt to raise SelectedAt even when nIndex equals the old current index.
        nCrtSong = -1
        If bSelect Then SelectAt(nIndex)
    End Sub

    Public Sub RemoveSongAt(ByVal nIndex As Integer, ByVal bSelectNext As Boolean)
        If arSongs.Count <= 0 Then Return

        If nIndex < 0 Then Return
        If nIndex >= arSongs.Count Then Return

        arSongs.RemoveAt(nIndex)
        RefreshPending()
        If arSongs.Count = 0 Then
            nCrtSong = -1
            oCrtSong = Nothing
            RaiseEvent RemovedAt(nIndex)
        Else
            ' A song before the current one moves the current one up a place. Removing the
            ' current one leaves nothing selected.
            If nIndex < nCrtSong Then
                nCrtSong -= 1
            ElseIf nIndex = nCrtSong Then
                nCrtSong = -1
                oCrtSong = Nothing
            End If
            RaiseEvent RemovedAt(nIndex)
            If bSelectNext Then
                ' The song that slid into the removed slot is selected. Removing the last entry
                ' leaves nIndex equal to Count, so selection wraps to the first song. For example,
                ' removing index 2 of 3 songs selects index 0.
                If nIndex >= 0 And nIndex < arSongs.Count Then
                    ' Resetting first ensures the event fires. For example, if the current song
                    ' was 3 and index 2 is removed, the current song becomes 2 and SelectAt(2)
                    ' would otherwise return early.
                    nCrtSong = -1
                    SelectAt(nIndex)
                Else
                    SelectFirst()
                End If
            End If
        End If

    End Sub

    Public Sub Clear()
        arSongs.Clear()
        nCrtSong = -1
        oCrtSong = Nothing
        RefreshPending()
        RaiseEvent Cleared()
    End Sub

    Public Sub SelectFirst()
        If arSongs.Count <= 0 Then Return
        SelectAt(0)
    End Sub

    Public Sub SelectLast()
        If arSongs.Count <= 0 Then Return
        SelectAt(arSongs.Count - 1)
    End Sub

    Public Sub SelectNext()
        If arSongs.Count <= 0 Then Return

        Dim nIndex As Integer = nCrtSong
        nIndex += 1
        ' Stops at the end of the list rather than wrapping.
        If nIndex >= arSongs.Count Then Return
        SelectAt(nIndex)
    End Sub

    Public Sub SelectPrevious()
        If arSongs.Count <= 0 Then Return

        Dim nIndex As Integer = nCrtSong
        nIndex -= 1
        If nIndex < 0 Then Return
        SelectAt(nIndex)
    End Sub

    Public Sub SelectAt(ByVal nIndex As Integer)
        If arSongs.Count <= 0 Then Return

        If nIndex < 0 Then Return
        If nIndex >= arSongs.Count Then Return

        ' Reselecting the current song is a no-op and raises no event.
        If nIndex = nCrtSong Then Return
        nCrtSong = nIndex
        oCrtSong = DirectCast(arSongs(nCrtSong), MediaFile)
        RaiseEvent SelectedAt(nCrtSong)
    End Sub

    Public Function SelectRandom() As Boolean
        If arSongs.Count <= 0 Then Return False

        ' After every index has been drawn once, a new round begins.
        If arPending.Count <= 0 Then
            RefreshPending()
        End If

        Dim nIndex As Integer
        Dim nRand As Integer
        Dim oRand As Random = New Random
        ' For example, with pool {0, 1, 2} and nRand 1, song 1 is selected and the pool becomes
        ' {0, 2}.
        nRand = oRand.Next(0, arPending.Count)
        nIndex = CInt(arPending(nRand))
        arPending.RemoveAt(nRand)
        SelectAt(nIndex)
        Return True

    End Function

    Public Sub MoveUp(ByVal nIndex As Integer)
        If arSongs.Count <= 1 Then Return

        If nIndex <= 0 Then Exit Sub
        Dim nNew As Integer = nIndex - 1
        Dim oSong As MediaFile = DirectCast(arSongs(nIndex), MediaFile)
        ' Moves are a remove followed by an insert. The moved song ends up selected because
        ' InsertSong is called with bSelect True.
        RemoveSongAt(nIndex, False)
        nCrtSong = -1
        InsertSong(oSong, nNew, True)
    End Sub

    Public Sub MoveDown(ByVal nIndex As Integer)
        If arSongs.Count <= 1 Then Return

        If nIndex >= arSongs.Count - 1 Then Exit Sub
        Dim nNew As Integer = nIndex + 1
        Dim oSong As MediaFile = DirectCast(arSongs(nIndex), MediaFile)
        RemoveSongAt(nIndex, False)
        nCrtSong = -1
        InsertSong(oSong, nNew, True)
    End Sub

    Public Sub MoveFirst(ByVal nIndex As Integer)
        If arSongs.Count <= 1 Then Return

        If nIndex <= 0 Then Exit Sub
        Dim oSong As MediaFile = DirectCast(arSongs(nIndex), MediaFile)
        RemoveSongAt(nIndex, False)
        nCrtSong = -1
        InsertSong(oSong, 0, True)
    End Sub

    Public Sub MoveLast(ByVal nIndex As Integer)
        If arSongs.Count <= 1 Then Return

        If nIndex >= arSongs.Count - 1 Then Exit Sub
        Dim oSong As MediaFile = DirectCast(arSongs(nIndex), MediaFile)
        RemoveSongAt(nIndex, False)
        nCrtSong = -1
        ' After the removal, Count is one smaller, so inserting at Count appends. For example,
        ' with 4 songs, moving index 1 removes it to leave 3 and then inserts at 3.
        InsertSong(oSong, arSongs.Count, True)
    End Sub

    Public Sub Save(Optional ByVal sFile As String = sDefPls)
        Dim fs As FileStream = Nothing
        Dim sw As StreamWriter = Nothing
        Try
            ' FileMode.Create overwrites any existing file. A failure to open the file or create
            ' the writer skips the save without reporting it.
            fs = New FileStream(sFile, FileMode.Create)
        Catch
            Return
        End Try

        Try
            sw = New StreamWriter(fs)
        Catch
            Return
        End Try

        ' Writes the header, then a name line and a path line for each song, which is the layout
        ' Load parses.
        sw.WriteLine(sPlsHdr)
        For Each m As MediaFile In arSongs
            Dim sInfo As String = sInfoHdr + m.Name
            Dim sPath As String = m.Path
            sw.WriteLine(sInfo)
            sw.WriteLine(sPath)
        Next
        sw.Close()


    End Sub

    Public Function FindSong(ByVal oMedia As MediaFile) As Integer
        If oMedia Is Nothing Then Return -1
        If oMedia.Path Is Nothing Then Return -1
        Dim i As Integer = 0
        Dim msong As MediaFile

        For i = 0 To arSongs.Count - 1 Step 1
            msong = DirectCast(arSongs(i), MediaFile)
            ' Songs match by path using the culture-sensitive, case-sensitive String.Compare, and
            ' the first match wins.
            If String.Compare(msong.Path, oMedia.Path) = 0 Then Return i
        Next
        Return -1
    End Function

End Class
