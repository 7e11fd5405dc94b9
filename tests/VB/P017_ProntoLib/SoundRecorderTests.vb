' Records short clips with a SoundRecorder, checks the file headers, and checks the order of
' recording and playback events; Run hooks each event to a shared log, starts the recorder and
' waits for a named entry.
Imports System.Linq
Imports System.Threading
Imports ProntoLib

Public Class SoundRecorderTests
    ''' <summary>
    ''' Returns the seconds from the start call until last shows in the log; after five seconds the
    ''' assertion fails with last as its message.
    ''' </summary>
    Private Shared Function Run(ByVal start As Action(Of SoundRecorder), ByVal log As List(Of String), ByVal last As String) As Double
        Dim sr As New SoundRecorder
        AddHandler sr.OnRecordingBegin, Sub() log.Add("rec begin")
        AddHandler sr.OnRecordingComplete, Sub() log.Add("rec complete")
        AddHandler sr.OnPlayBegin, Sub() log.Add("play begin")
        AddHandler sr.OnPlayComplete, Sub() log.Add("play complete")
        Dim t As Date = Now
        start(sr)
        Assert.True(SpinWait.SpinUntil(Function() log.Contains(last), 5000), last)
        Return (Now - t).TotalSeconds
    End Function

    <Fact>
    Public Sub RecordsAnMp3FileAndPlaysItBack()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "P017_rec.mp3")
        Dim log As New List(Of String)
        Run(Sub(sr) sr.Record(file, 500, 44100, 96, "MP3"), log, "rec complete")
        Dim head() As Byte = IO.File.ReadAllBytes(file).Take(2).ToArray
        ' An MP3 file starts with an MPEG frame sync (0xFF, then a byte with its top three bits
        ' set) or with an ID3 tag whose first letter is I.
        Assert.True(head(0) = &HFF AndAlso (head(1) And &HE0) = &HE0 OrElse head(0) = AscW("I"c), "MPEG frame or tag")
        Dim seconds As Double = Run(Sub(sr) sr.Playback(file), log, "play complete")
        Assert.Equal({"rec begin", "rec complete", "play begin", "play complete"}, log)
        ' Playing the 500 ms clip must take between 0.4 and 2 seconds.
        Assert.InRange(seconds, 0.4, 2)
    End Sub

    <Fact>
    Public Sub WavRecordingHoldsItsSamplesInTheDataChunk()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "P017_rec.wav")
        Run(Sub(sr) sr.Record(file, 300, 8000, 0, "WAV"), New List(Of String), "rec complete")
        Dim b() As Byte = IO.File.ReadAllBytes(file)
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(b, 0, 4))
        ' In the 44-byte WAV header, bytes 24 to 27 hold the sample rate.
        Assert.Equal(8000, BitConverter.ToInt32(b, 24))
        ' Bytes 40 to 43 hold the data chunk size, which must cover every byte after the header.
        Assert.Equal(b.Length - 44, BitConverter.ToInt32(b, 40))
        Assert.InRange(b.Length - 44, 3200, 8000)
    End Sub
End Class
