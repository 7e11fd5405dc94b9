' Records from and plays to the device's wave API, on one background worker thread at a time.
' Audio passes through two unmanaged buffers, which the worker polls for the done flag. Record
' captures 16-bit mono and either writes raw PCM behind a 44-byte WAV header that is patched at
' the end, or encodes it through LAME. Playback loads a whole WAV data chunk, or an MP3 decoded by
' NLayer, into memory and feeds it to the device a tenth of a second at a time. Starting either
' one first stops and joins any running one; Stopp, the pause calls and the rate and volume
' properties reach the live device through shared fields.
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Records from the audio capture device into a WAV or MP3 file and plays WAV or MP3 files back
''' through the audio device, both through the device's wave API. Recording is 16-bit mono at the
''' given sample rate; MP3 is encoded at the given bit rate (kbit/s) by the LAME library. The events
''' are raised on the thread that made the recorder.
''' </summary>
Public Class SoundRecorder
    Public Event OnPlayBegin()
    Public Event OnPaused()
    Public Event OnPlayComplete()
    Public Event OnRecordingBegin()
    Public Event OnRecordingComplete()

    ''' <summary>
    ''' Playback speed in percent, passed to the device as 16.16 fixed point: 100 becomes
    ''' &amp;H10000.
    ''' </summary>
    Private iRate As Integer = 100
    ''' <summary>
    ''' Volume in percent, turned into the device's word by VolumeWord.
    ''' </summary>
    Private iVolume As Integer = 100
    ''' <summary>
    ''' Captured when the recorder is constructed, so every event is posted to the constructing
    ''' thread's context; with none, events run on the worker.
    ''' </summary>
    Private Context As SynchronizationContext = SynchronizationContext.Current
    Private Worker As Thread
    ''' <summary>
    ''' Polled by the worker loops on every pass; Stopp sets it and Start clears it for the next
    ''' run.
    ''' </summary>
    Private StopRequest As Boolean
    ''' <summary>
    ''' The open playback device; PlayProc sets it after waveOutOpen and clears it after
    ''' waveOutReset. Pause, resume and the property setters reach the device only while it is set.
    ''' </summary>
    Private hOut As IntPtr

#Region "Wave API"
    <StructLayout(LayoutKind.Sequential)> Private Structure WAVEFORMATEX
        Public wFormatTag As Short
        Public nChannels As Short
        Public nSamplesPerSec As Integer
        Public nAvgBytesPerSec As Integer
        Public nBlockAlign As Short
        Public wBitsPerSample As Short
        Public cbSize As Short
    End Structure
    <StructLayout(LayoutKind.Sequential)> Private Structure WAVEHDR
        Public lpData As IntPtr
        Public dwBufferLength As Integer
        Public dwBytesRecorded As Integer
        Public dwUser As IntPtr
        Public dwFlags As Integer
        Public dwLoops As Integer
        Public lpNext As IntPtr
        Public reserved As IntPtr
    End Structure
    ''' <summary>
    ''' Set by the device in dwFlags when a buffer has been filled or played out.
    ''' </summary>
    Private Const WHDR_DONE As Integer = 1
    Private Declare Function waveInOpen Lib "coredll" (ByRef h As IntPtr, ByVal dev As Integer, ByRef fmt As WAVEFORMATEX, ByVal cb As IntPtr, ByVal inst As IntPtr, ByVal flags As Integer) As Integer
    Private Declare Function waveInPrepareHeader Lib "coredll" (ByVal h As IntPtr, ByVal hdr As IntPtr, ByVal size As Integer) As Integer
    Private Declare Function waveInAddBuffer Lib "coredll" (ByVal h As IntPtr, ByVal hdr As IntPtr, ByVal size As Integer) As Integer
    Private Declare Function waveInStart Lib "coredll" (ByVal h As IntPtr) As Integer
    Private Declare Function waveInReset Lib "coredll" (ByVal h As IntPtr) As Integer
    Private Declare Function waveInClose Lib "coredll" (ByVal h As IntPtr) As Integer
    Private Declare Function waveOutOpen Lib "coredll" (ByRef h As IntPtr, ByVal dev As Integer, ByRef fmt As WAVEFORMATEX, ByVal cb As IntPtr, ByVal inst As IntPtr, ByVal flags As Integer) As Integer
    Private Declare Function waveOutPrepareHeader Lib "coredll" (ByVal h As IntPtr, ByVal hdr As IntPtr, ByVal size As Integer) As Integer
    Private Declare Function waveOutWrite Lib "coredll" (ByVal h As IntPtr, ByVal hdr As IntPtr, ByVal size As Integer) As Integer
    Private Declare Function waveOutPause Lib "coredll" (ByVal h As IntPtr) As Integer
    Private Declare Function waveOutRestart Lib "coredll" (ByVal h As IntPtr) As Integer
    Private Declare Function waveOutReset Lib "coredll" (ByVal h As IntPtr) As Integer
    Private Declare Function waveOutClose Lib "coredll" (ByVal h As IntPtr) As Integer
    Private Declare Function waveOutSetPlaybackRate Lib "coredll" (ByVal h As IntPtr, ByVal rate As Integer) As Integer
    Private Declare Function waveOutSetVolume Lib "coredll" (ByVal h As IntPtr, ByVal volume As Integer) As Integer
#End Region

#Region "LAME"
    Private Declare Function lame_init Lib "libmp3lame.so.0" () As IntPtr
    Private Declare Function lame_set_in_samplerate Lib "libmp3lame.so.0" (ByVal gf As IntPtr, ByVal rate As Integer) As Integer
    Private Declare Function lame_set_num_channels Lib "libmp3lame.so.0" (ByVal gf As IntPtr, ByVal n As Integer) As Integer
    Private Declare Function lame_set_mode Lib "libmp3lame.so.0" (ByVal gf As IntPtr, ByVal mode As Integer) As Integer
    Private Declare Function lame_set_brate Lib "libmp3lame.so.0" (ByVal gf As IntPtr, ByVal kbps As Integer) As Integer
    Private Declare Function lame_init_params Lib "libmp3lame.so.0" (ByVal gf As IntPtr) As Integer
    Private Declare Function lame_encode_buffer Lib "libmp3lame.so.0" (ByVal gf As IntPtr, ByVal left As Short(), ByVal right As Short(), ByVal n As Integer, ByVal mp3 As Byte(), ByVal size As Integer) As Integer
    Private Declare Function lame_encode_flush Lib "libmp3lame.so.0" (ByVal gf As IntPtr, ByVal mp3 As Byte(), ByVal size As Integer) As Integer
    Private Declare Function lame_close Lib "libmp3lame.so.0" (ByVal gf As IntPtr) As Integer
#End Region

    Private Sub Raise(ByVal a As Action)
        ' Post returns at once, so a handler never blocks the worker.
        If Context IsNot Nothing Then Context.Post(Sub(o) a(), Nothing) Else a()
    End Sub

    Private Sub Start(ByVal work As ThreadStart)
        ' Only one recording or playback runs at once: the previous worker is stopped and joined,
        ' so its complete event is posted before the new work starts.
        Stopp()
        ' Reset after the join; otherwise the new worker would see the old stop request and end at
        ' once.
        StopRequest = False
        Worker = New Thread(work)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Private Shared Function Format(ByVal Rate As Integer, ByVal Channels As Integer) As WAVEFORMATEX
        Dim f As WAVEFORMATEX
        ' Tag 1 is plain PCM. Example: 44100 Hz mono gives blocks of 2 bytes and 88200 bytes a
        ' second; stereo doubles both.
        f.wFormatTag = 1
        f.nChannels = CShort(Channels)
        f.nSamplesPerSec = Rate
        f.wBitsPerSample = 16
        f.nBlockAlign = CShort(2 * Channels)
        f.nAvgBytesPerSec = Rate * 2 * Channels
        Return f
    End Function

    ''' <summary>
    ''' Two buffers of a tenth of a second each go round between the device and the caller.
    ''' </summary>
    Private Shared Function NewHeaders(ByVal Bytes As Integer) As IntPtr()
        ' Each header and its data buffer live in unmanaged memory, so the device can write the
        ' flags and recorded counts there while the worker reads them. The other header fields
        ' start at zero.
        Dim h(1) As IntPtr
        For i As Integer = 0 To 1
            Dim hdr As WAVEHDR
            hdr.lpData = Marshal.AllocHGlobal(Bytes)
            hdr.dwBufferLength = Bytes
            h(i) = Marshal.AllocHGlobal(Marshal.SizeOf(hdr))
            Marshal.StructureToPtr(hdr, h(i), False)
        Next
        Return h
    End Function

    Private Shared Function Header(ByVal p As IntPtr) As WAVEHDR
        ' Returns a copy; changes reach the device only after StructureToPtr writes them back.
        Return CType(Marshal.PtrToStructure(p, GetType(WAVEHDR)), WAVEHDR)
    End Function

    Private Shared Sub FreeHeaders(ByVal h() As IntPtr)
        For Each p As IntPtr In h
            ' The data buffer pointer is read from the header before the header itself is freed.
            Marshal.FreeHGlobal(Header(p).lpData)
            Marshal.FreeHGlobal(p)
        Next
    End Sub

    ''' <summary>
    ''' Encoding "MP3" writes an MP3 file, anything else a WAV file. MaxTime (ms) ends the recording.
    ''' </summary>
    Public Sub Record(ByVal FileName As String, ByVal MaxTime As Integer, ByVal SampleRate As Integer, ByVal BitRate As Integer, ByVal Encoding As String)
        ' A zero or negative rate falls back to 44100 Hz or 96 kbit/s; the encoding name is
        ' compared without regard to case.
        Start(Sub() RecordProc(FileName, MaxTime, If(SampleRate > 0, SampleRate, 44100), If(BitRate > 0, BitRate, 96), UCase(Encoding) = "MP3"))
    End Sub

    Private Sub RecordProc(ByVal FileName As String, ByVal MaxTime As Integer, ByVal SampleRate As Integer, ByVal BitRate As Integer, ByVal Mp3 As Boolean)
        Dim fmt As WAVEFORMATEX = Format(SampleRate, 1)
        Dim hIn As IntPtr
        Dim out As IO.FileStream = Nothing
        Dim gf As IntPtr
        ' Each buffer holds a tenth of a second: 8820 bytes at 44100 Hz mono.
        Dim hdrs() As IntPtr = NewHeaders(fmt.nAvgBytesPerSec \ 10)
        Dim total As Long = 0
        Try
            out = IO.File.Create(FileName)
            If Mp3 Then
                gf = lame_init()
                lame_set_in_samplerate(gf, SampleRate)
                lame_set_num_channels(gf, 1)
                ' Mode 3 is LAME's mono mode, matching the single captured channel.
                lame_set_mode(gf, 3)
                lame_set_brate(gf, BitRate)
                lame_init_params(gf)
            Else
                ' Reserves the 44-byte header as zeros; the real header needs the data length and
                ' is written over it in Finally.
                out.Write(New Byte(43) {}, 0, 44)
            End If
            ' Device -1 selects the wave mapper. No callback is given, so completion is seen only
            ' by polling WHDR_DONE. If opening fails, Finally still closes the file and raises
            ' OnRecordingComplete, but OnRecordingBegin is never raised.
            If waveInOpen(hIn, -1, fmt, IntPtr.Zero, IntPtr.Zero, 0) <> 0 Then Exit Try
            For Each p As IntPtr In hdrs
                ' Both buffers are queued before the start, so the device has one to fill while
                ' the other is read.
                waveInPrepareHeader(hIn, p, Marshal.SizeOf(GetType(WAVEHDR)))
                waveInAddBuffer(hIn, p, Marshal.SizeOf(GetType(WAVEHDR)))
            Next
            waveInStart(hIn)
            Raise(Sub() RaiseEvent OnRecordingBegin())
            Dim started As Date = Now
            Dim i As Integer = 0
            ' MaxTime of 0 or below means no limit. Both conditions are checked on every pass,
            ' including the 10 ms waits, so audio in the buffer being filled when the recording
            ' ends is not written.
            While Not StopRequest AndAlso (MaxTime <= 0 OrElse (Now - started).TotalMilliseconds < MaxTime)
                Dim hdr As WAVEHDR = Header(hdrs(i))
                ' Buffers complete in the order they were queued, so the worker waits on buffer i
                ' and then switches to the other one.
                If (hdr.dwFlags And WHDR_DONE) = 0 Then
                    Thread.Sleep(10)
                    Continue While
                End If
                ' dwBytesRecorded can be less than the buffer length, and only that many bytes are
                ' copied.
                Dim pcm(hdr.dwBytesRecorded - 1) As Byte
                Marshal.Copy(hdr.lpData, pcm, 0, pcm.Length)
                If Mp3 Then
                    ' Byte pairs become 16-bit samples; for example, 8820 bytes give 4410 samples.
                    Dim samples(pcm.Length \ 2 - 1) As Short
                    Buffer.BlockCopy(pcm, 0, samples, 0, samples.Length * 2)
                    ' Sized at 1.25 times the sample count plus 7200, LAME's worst case for one
                    ' call: 4410 samples give a bound of 12712, so 12713 bytes. The call returns
                    ' how many MP3 bytes it produced, which can be 0.
                    Dim mp3buf(samples.Length * 5 \ 4 + 7200) As Byte
                    out.Write(mp3buf, 0, lame_encode_buffer(gf, samples, samples, samples.Length, mp3buf, mp3buf.Length))
                Else
                    out.Write(pcm, 0, pcm.Length)
                End If
                ' Counts captured PCM bytes in both modes, but only the WAV header uses the total.
                total += pcm.Length
                ' Requeues the buffer just read, so the device fills it again after the other one.
                waveInAddBuffer(hIn, hdrs(i), Marshal.SizeOf(GetType(WAVEHDR)))
                i = 1 - i
            End While
            ' Reset hands back any queued buffers before the close, so FreeHeaders can release
            ' them afterwards.
            waveInReset(hIn)
            waveInClose(hIn)
        Finally
            If out IsNot Nothing Then
                ' gf is nonzero only if the MP3 setup ran; the flush writes out the samples LAME
                ' still holds.
                If Mp3 AndAlso gf <> IntPtr.Zero Then
                    Dim mp3buf(7199) As Byte
                    out.Write(mp3buf, 0, lame_encode_flush(gf, mp3buf, mp3buf.Length))
                    lame_close(gf)
                ElseIf Not Mp3 Then
                    ' Rewinds to write the real header over the 44 zero bytes. Example: 1 s at
                    ' 44100 Hz mono gives a total of 88200.
                    out.Position = 0
                    WriteWavHeader(out, fmt, total)
                End If
                out.Close()
            End If
            FreeHeaders(hdrs)
            ' Raised in Finally, so it follows a failed start or an exception as well as a normal
            ' end.
            Raise(Sub() RaiseEvent OnRecordingComplete())
        End Try
    End Sub

    Private Shared Sub WriteWavHeader(ByVal s As IO.Stream, ByVal f As WAVEFORMATEX, ByVal DataBytes As Long)
        Dim w As New IO.BinaryWriter(s)
        ' The RIFF size counts everything after its own field: 36 header bytes plus the data, so
        ' 88236 for 88200 data bytes. The writer is flushed but not disposed, because disposing it
        ' would close the stream that the caller still closes.
        w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(CInt(36 + DataBytes))
        ' "WAVEfmt " is the RIFF form type followed by the id of the format chunk, whose length of
        ' 16 comes next.
        w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt ")) : w.Write(16)
        w.Write(f.wFormatTag) : w.Write(f.nChannels) : w.Write(f.nSamplesPerSec) : w.Write(f.nAvgBytesPerSec)
        w.Write(f.nBlockAlign) : w.Write(f.wBitsPerSample)
        w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(CInt(DataBytes))
        w.Flush()
    End Sub

    ''' <summary>
    ''' The 16-bit samples of a PCM WAV file, or of an MP3 file decoded; Rate and Channels tell their
    ''' format.
    ''' </summary>
    Private Shared Function ReadSamples(ByVal FileName As String, ByRef Rate As Integer, ByRef Channels As Integer) As Byte()
        ' Chooses the decoder by file extension only, in any letter case.
        If FileName.ToLower.EndsWith(".mp3") Then
            Using mp3 As New NLayer.MpegFile(FileName)
                Rate = mp3.SampleRate
                Channels = mp3.Channels
                Dim pcm As New IO.MemoryStream
                Dim f(4095) As Single, n As Integer
                Do
                    n = mp3.ReadSamples(f, 0, f.Length)
                    For i As Integer = 0 To n - 1
                        ' Samples are clamped to -1..1 and scaled by 32767, then written as two
                        ' bytes each: 1.0 gives 32767, -1.0 gives -32767, and 1.3 is clamped to
                        ' 1.0 first.
                        pcm.Write(BitConverter.GetBytes(CShort(Math.Max(-1.0F, Math.Min(1.0F, f(i))) * 32767)), 0, 2)
                    Next
                Loop While n > 0
                Return pcm.ToArray
            End Using
        End If
        Using r As New IO.BinaryReader(IO.File.OpenRead(FileName))
            ' Skips the RIFF id, the size and the WAVE form type, then walks the chunks by their
            ' ids and sizes.
            r.ReadBytes(12)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim id As String = Text.Encoding.ASCII.GetString(r.ReadBytes(4))
                Dim size As Integer = r.ReadInt32
                If id = "fmt " Then
                    Dim fmt() As Byte = r.ReadBytes(size)
                    ' In the fmt chunk, the channel count sits at offset 2 and the sample rate at
                    ' offset 4.
                    Channels = BitConverter.ToInt16(fmt, 2)
                    Rate = BitConverter.ToInt32(fmt, 4)
                ElseIf id = "data" Then
                    ' Returns at the first data chunk; chunks after it are never read.
                    Return r.ReadBytes(size)
                Else
                    r.ReadBytes(size)
                End If
            End While
        End Using
        ' A file without a data chunk gives an empty array; Rate and Channels stay as the fmt
        ' chunk set them, or at 0 when there is no fmt chunk.
        Return New Byte() {}
    End Function

    ''' <summary>
    ''' The volume in percent as the device takes it: 16 bits for each channel.
    ''' </summary>
    Private Function VolumeWord() As Integer
        ' Scales the percent to 0..&HFFFF, then copies it into both 16-bit halves, for left and
        ' right: 50 gives &H7FFF and then &H7FFF7FFF. 100 gives &HFFFFFFFF, which the byte round
        ' trip turns into -1 without overflow. A value above 100 or below 0 makes CUInt overflow
        ' and throw.
        Dim v As Long = CLng(iVolume) * &HFFFF \ 100
        Return BitConverter.ToInt32(BitConverter.GetBytes(CUInt(v * &H10001L)), 0)
    End Function

    Public Sub Playback(ByVal FileName As String)
        Start(Sub() PlayProc(FileName))
    End Sub

    Private Sub PlayProc(ByVal FileName As String)
        Dim rate, channels As Integer
        ' The whole file is read into memory before the device is opened; the file's own rate and
        ' channel count choose the output format.
        Dim pcm() As Byte = ReadSamples(FileName, rate, channels)
        Dim fmt As WAVEFORMATEX = Format(rate, channels)
        ' Example: 44100 Hz stereo gives 176400 bytes a second and two buffers of 17640 bytes.
        Dim hdrs() As IntPtr = NewHeaders(fmt.nAvgBytesPerSec \ 10)
        Dim h As IntPtr
        Try
            ' If opening fails, OnPlayComplete is raised without OnPlayBegin.
            If waveOutOpen(h, -1, fmt, IntPtr.Zero, IntPtr.Zero, 0) <> 0 Then Exit Try
            hOut = h
            ' 100 percent gives &H10000 (1.0), and 50 gives &H8000.
            waveOutSetPlaybackRate(h, iRate * &H10000 \ 100)
            waveOutSetVolume(h, VolumeWord())
            For Each p As IntPtr In hdrs
                waveOutPrepareHeader(h, p, Marshal.SizeOf(GetType(WAVEHDR)))
                ' Marks both prepared buffers done by hand, so the loop treats them as free and
                ' fills them first.
                Marshal.WriteInt32(p, CInt(Marshal.OffsetOf(GetType(WAVEHDR), "dwFlags")), WHDR_DONE)
            Next
            Raise(Sub() RaiseEvent OnPlayBegin())
            Dim pos As Integer = 0, i As Integer = 0
            While Not StopRequest
                Dim hdr As WAVEHDR = Header(hdrs(i))
                If (hdr.dwFlags And WHDR_DONE) = 0 Then
                    Thread.Sleep(10)
                    Continue While
                End If
                ' Once all data is queued, the loop ends only when the other buffer has also
                ' finished playing; buffer i is already done.
                If pos >= pcm.Length Then
                    If (Header(hdrs(1 - i)).dwFlags And WHDR_DONE) <> 0 Then Exit While
                    Thread.Sleep(10)
                    Continue While
                End If
                ' The last piece can be shorter: a 20000-byte file with 17640-byte buffers is sent
                ' as 17640 bytes, then 2360.
                Dim n As Integer = Math.Min(hdr.dwBufferLength, pcm.Length - pos)
                Marshal.Copy(pcm, pos, hdr.lpData, n)
                ' Shortens the header to the bytes copied and writes it back before handing it to
                ' the device.
                hdr.dwBufferLength = n
                Marshal.StructureToPtr(hdr, hdrs(i), False)
                waveOutWrite(h, hdrs(i), Marshal.SizeOf(GetType(WAVEHDR)))
                pos += n
                i = 1 - i
            End While
            ' Reset stops output at once when Stopp ended the loop early. hOut is cleared before
            ' the close, so pause and the setters no longer reach this device.
            waveOutReset(h)
            hOut = IntPtr.Zero
            waveOutClose(h)
        Finally
            FreeHeaders(hdrs)
            Raise(Sub() RaiseEvent OnPlayComplete())
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while a playback device is open; otherwise it does nothing and raises nothing.
    ''' </summary>
    Public Sub PausePlayback()
        If hOut <> IntPtr.Zero Then
            waveOutPause(hOut)
            Raise(Sub() RaiseEvent OnPaused())
        End If
    End Sub

    Public Sub ResumePlayback()
        If hOut <> IntPtr.Zero Then
            waveOutRestart(hOut)
            ' Resuming raises OnPlayBegin again.
            Raise(Sub() RaiseEvent OnPlayBegin())
        End If
    End Sub

    ''' <summary>
    ''' Ends the recording or playback; its complete event follows.
    ''' </summary>
    Public Sub Stopp()
        ' Sets the flag even when nothing runs; Start clears it again.
        StopRequest = True
        ' The join lets the worker finish its Finally, so the buffers are freed and the complete
        ' event posted before Stopp returns. On the worker thread itself the join is skipped.
        If Worker IsNot Nothing AndAlso Worker IsNot Thread.CurrentThread Then Worker.Join()
        Worker = Nothing
    End Sub

    ''' <summary>
    ''' Playback speed in percent; 100 is normal.
    ''' </summary>
    Public Property PlaybackRate() As Integer
        Get
            Return iRate
        End Get
        Set(ByVal value As Integer)
            iRate = value
            ' Takes effect at once during playback; otherwise PlayProc applies it when the next
            ' playback opens the device.
            If hOut <> IntPtr.Zero Then waveOutSetPlaybackRate(hOut, iRate * &H10000 \ 100)
        End Set
    End Property

    ''' <summary>
    ''' Playback volume in percent.
    ''' </summary>
    Public Property PlaybackVolume() As Integer
        Get
            Return iVolume
        End Get
        Set(ByVal value As Integer)
            iVolume = value
            ' Likewise takes effect at once during playback; VolumeWord throws here for values
            ' outside 0 to 100.
            If hOut <> IntPtr.Zero Then waveOutSetVolume(hOut, VolumeWord())
        End Set
    End Property
End Class
