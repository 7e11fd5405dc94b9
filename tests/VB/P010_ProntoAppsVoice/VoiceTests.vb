' Drives the voice recorder through the shell's menu and its form, reading the form's private
' members by name with Cal.Member and clicking menu items on the interface thread. Most tests open
' the recorder with OpenFree and then act. Because recording and playback finish later, tests then
' poll the form's "status" text with Ui.WaitFor until it is back at "free". Sample files and
' recordings under \Storage Card are deleted in Finally blocks, which keeps the newest-recording
' choice stable for the next test. Whether CountPlays is set up before or after OpenFree decides
' whether the playback that opening starts is counted.
Imports System.IO
Imports System.Linq
Imports ProntoAppsVoice
Imports ProntoAppsVoice.VoiceRecorder

''' <summary>The voice recorder's jobs, through the shell's menu item "Voicerecorder" and the form the Loader built.</summary>
Public Class VoiceTests

    Private Const VoiceDir As String = "\Storage Card\VOICE"

    ''' <summary>
    ''' Finds the form among the registered modules by its owner's type, so the recorder must be
    ''' opened before any helper that uses it.
    ''' </summary>
    Private Shared Function Form() As Voice
        Return DirectCast(Pronto.AppManager.Registered.Find(Function(m) TypeOf m.Owner Is Voice).Owner, Voice)
    End Function

    Private Shared Function Status() As String
        Return Ui.Run(Function() Cal.Member(Form(), "status").ToString())
    End Function

    ''' <summary>Opens the recorder (which plays the newest recording), waits until it is free and lets it record ms at most.</summary>
    Private Shared Sub OpenFree(ByVal recordMs As Integer)
        Ui.Open("Voicerecorder")
        Assert.True(Ui.WaitFor(Function() Status() = "free"))
        ' Set straight on the settings object in milliseconds, so each test's recordings stop
        ' after the length it chose.
        Ui.Run(Sub() DirectCast(Cal.Member(Form(), "oSet"), Voice_Settings).RecordTime = recordMs)
    End Sub

    ''' <summary>Counts the playbacks the recorder starts from now on.</summary>
    Private Shared Function CountPlays() As Func(Of Integer)
        Dim n As Integer
        ' The handler on the inner ProntoLib recorder increments the captured n, and the returned
        ' function reads n when called.
        Ui.Run(Sub() AddHandler DirectCast(Cal.Member(Cal.Member(Form(), "SoundRecorder"), "sr"), ProntoLib.SoundRecorder).OnPlayBegin, Sub() n += 1)
        Return Function() n
    End Function

    Private Shared Sub Click(ByVal item As String)
        Ui.Run(Sub() Cal.Click(Form(), item))
    End Sub

    Private Shared Function Selected() As String
        Return Ui.Run(Function() DirectCast(Cal.Member(Form(), "LB_Files"), ListBox).Text)
    End Function

    ''' <summary>A WAV file of ms milliseconds of silence (8 kHz, 16-bit mono).</summary>
    Private Shared Sub WriteWav(ByVal file As String, ByVal ms As Integer)
        ' 8000 samples per second at 2 bytes each are 16 bytes per millisecond, so 300 ms gives
        ' 4800 data bytes.
        Dim n As Integer = 16 * ms
        Using w As New BinaryWriter(IO.File.Create(file))
            ' The RIFF size counts everything after its own 8 bytes: the 44-byte header minus 8,
            ' plus the data.
            w.Write("RIFF".ToCharArray()) : w.Write(36 + n) : w.Write("WAVEfmt ".ToCharArray()) : w.Write(16)
            ' PCM format 1, one channel, 8000 Hz, 16000 bytes per second, 2-byte frames and 16
            ' bits; the S suffix writes the short fields as 2 bytes.
            w.Write(1S) : w.Write(1S) : w.Write(8000) : w.Write(16000) : w.Write(2S) : w.Write(16S)
            w.Write("data".ToCharArray()) : w.Write(n) : w.Write(New Byte(n - 1) {})
        End Using
    End Sub

    <Fact>
    Public Sub RecordsAMemoAtTheChosenQualityIntoTheVoiceFolder()
        OpenFree(1500)
        Directory.CreateDirectory(VoiceDir)
        ' Listed before recording so the new file is found as the only difference; Single fails if
        ' none or several appear.
        Dim before() As String = Directory.GetFiles(VoiceDir)
        Click("miQualVeryGood")
        Click("MI_Record")
        Assert.Equal("recording", Status())
        Assert.True(Ui.WaitFor(Function() Status() = "free"))
        Dim made As String = Directory.GetFiles(VoiceDir).Except(before).Single()
        Try
            Assert.Matches("^" & Date.Now.ToString("yyMMdd") & "_\d{3}\.mp3$", Path.GetFileName(made))
            Assert.Equal(Path.GetFileName(made), Selected())
            ' the first MPEG frame: 192 kbit/s (index 11) at 48 kHz (index 1)
            Dim b() As Byte = File.ReadAllBytes(made)
            Assert.Equal({&HFF, 11, 1}, {b(0), b(2) >> 4, (b(2) >> 2) And 3})
            Assert.Equal("2", Pronto.FormReader.ReadUserData("Voice.xml", "", "Quality", ""))
        Finally
            ' Puts the quality back to Normal and removes the memo, so the next test starts
            ' without either change.
            Click("miQualNormal")
            File.Delete(made)
        End Try
    End Sub

    <Fact>
    Public Sub OpeningPlaysTheNewestRecordingAndPlayPlaysTheShownOne()
        Directory.CreateDirectory(VoiceDir)
        ' Its name carries the highest possible yyMMdd date and it is written last, so it ranks as
        ' the newest recording.
        Dim newest As String = VoiceDir & "\991231_001.wav"
        WriteWav(newest, 300)
        Try
            ' Set up before opening, so the playback that opening starts counts as the first.
            Dim plays As Func(Of Integer) = CountPlays()
            OpenFree(1500)
            Assert.Equal("991231_001.wav", Selected())
            Assert.Equal(1, plays())
            Click("MI_PlayShownFile")
            Assert.True(Ui.Run(Function() DirectCast(Cal.Member(Form(), "PreventFromShutdown_Timer"), System.Windows.Forms.Timer).Enabled))
            Assert.Equal("special_playback", Status())
            Assert.True(Ui.WaitFor(Function() Status() = "free"))
            Assert.Equal(2, plays())
        Finally
            File.Delete(newest)
        End Try
    End Sub

    <Fact>
    Public Sub PlaysAnOfferedWavFileButNoOtherKind()
        ' Offer gets an absolute path. The counter starts after opening, so only the offered
        ' file's playback counts. The .mp3 twin is refused.
        Dim offered As String = New FileInfo("\Storage Card\VoiceOffered.wav").FullName
        WriteWav(offered, 300)
        Try
            OpenFree(1500)
            Dim plays As Func(Of Integer) = CountPlays()
            Assert.False(Ui.Run(Function() ProntoShell.Shell.Offer(Path.ChangeExtension(offered, ".mp3"))))
            Assert.True(Ui.Run(Function() ProntoShell.Shell.Offer(offered)))
            Assert.Equal("VoiceOffered.wav", Selected())
            Assert.True(Ui.WaitFor(Function() Status() = "free"))
            Assert.Equal(1, plays())
        Finally
            File.Delete(offered)
        End Try
    End Sub

    <Fact>
    Public Sub DeletesTheShownRecordingOnlyAfterOK()
        Directory.CreateDirectory(VoiceDir)
        Dim memo As String = VoiceDir & "\991231_002.wav"
        WriteWav(memo, 100)
        Try
            OpenFree(1500)
            Assert.Equal("991231_002.wav", Selected())
            ' Posted rather than run, because the click opens a confirmation box that Ui.Answer
            ' must answer; Cancel keeps the file.
            Ui.Post(Sub() Cal.Click(Form(), "MI_Delete"))
            Ui.Answer("Cancel")
            Assert.True(File.Exists(memo))
            ' Clears earlier output so the check below sees only the second deletion's speech.
            Ui.TakeOutput()
            Ui.Post(Sub() Cal.Click(Form(), "MI_Delete"))
            Ui.Answer("OK")
            Assert.True(Ui.WaitFor(Function() Not File.Exists(memo)))
            Assert.Contains("speech: voicemessage deleted", Ui.TakeOutput())
        Finally
            File.Delete(memo)
        End Try
    End Sub

    <Fact>
    Public Sub RecordsTheCardIDAsWavPlaysItAndAsksBeforeOverwriting()
        Dim cardID As String = "\Storage Card\CardID.wav"
        ' Removed first, so the first recording does not meet the overwrite question.
        File.Delete(cardID)
        OpenFree(500)
        Dim plays As Func(Of Integer) = CountPlays()
        Click("miRecCardID")
        Assert.True(Ui.WaitFor(Function() Status() = "free"))
        Assert.Equal(1, plays())
        Dim b() As Byte = File.ReadAllBytes(cardID)
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(b, 0, 4))
        ' 500 ms of 16-bit mono at 44.1 kHz are 44100 data bytes. The bounds allow half to double
        ' of that, 22050 to 88200, after the 44-byte header.
        Assert.InRange(b.Length, 44 + 2 * 44100 \ 4, 44 + 2 * 44100)
        Ui.Post(Sub() Cal.Click(Form(), "miRecCardID"))
        ' Answering No keeps the file byte for byte and leaves the recorder free.
        Ui.Answer("No")
        Assert.Equal("free", Status())
        Assert.Equal(b, File.ReadAllBytes(cardID))
    End Sub

    <Fact>
    Public Sub RecordsAnAlarmSoundUnderTheNextHigherNumber()
        Dim beep As String = Pronto.Strings.Pathes.Beep() & "\timalarm_"
        ' the higher number is written last, so a folder that lists the newest first lists it before 03
        WriteWav(beep & "03.wav", 10)
        WriteWav(beep & "97.wav", 10)
        Try
            OpenFree(300)
            Click("miRecAlarm")
            Assert.True(Ui.WaitFor(Function() Status() = "free"))
            ' 98 follows the highest number, 97, not the 03 that a newest-first listing shows
            ' first.
            Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(beep & "98.wav"), 0, 4))
        Finally
            For Each n As String In {"97", "03", "98"}
                File.Delete(beep & n & ".wav")
            Next
        End Try
    End Sub

    <Fact>
    Public Sub StopRecordingDuringAPlaybackLeavesTheNextRecordingWhole()
        Dim memo As String = "\Storage Card\VoiceStopTest.wav"
        Dim made As String = "\Storage Card\VoiceStopTestRec.wav"
        WriteWav(memo, 500)
        Try
            OpenFree(1500)
            Dim rec As SoundRecorder = Ui.Run(Function() DirectCast(Cal.Member(Form(), "SoundRecorder"), SoundRecorder))
            Ui.Run(Sub() rec.playback(memo))
            Assert.True(Ui.WaitFor(Function() CBool(Cal.Member(rec, "IsPlaying"))))
            ' Called while a playback runs; the wait below expects it to end the playback before a
            ' recording starts.
            Ui.Run(Sub() rec.stop_recording())
            Assert.True(Ui.WaitFor(Function() Not CBool(Cal.Member(rec, "IsPlaying"))))
            Dim done As Boolean
            ' Attached before recording starts, so the completion cannot be missed.
            Ui.Run(Sub() AddHandler rec.sr.OnRecordingComplete, Sub() done = True)
            Ui.Run(Sub() rec.record(made, 500, 8000, 0, "WAV"))
            Assert.True(Ui.WaitFor(Function() done))
            ' 500 ms at 8 kHz, 16-bit mono are 8000 bytes after the header; a stopped one has none
            Assert.InRange(File.ReadAllBytes(made).Length, 44 + 8000 \ 2, 44 + 8000 * 2)
        Finally
            File.Delete(memo)
            File.Delete(made)
        End Try
    End Sub

    <Fact>
    Public Sub TakesARecordTimeOf10To120MinutesAndKeepsItInTheUserData()
        OpenFree(1500)
        Dim dlg As RecordTime = Ui.Run(Function() DirectCast(Cal.Member(Form(), "RecTimeDlg"), RecordTime))
        Click("mi_Time")
        ' 15 minutes are stored as 15 × 60000 = 900000 ms.
        Ui.Run(Sub() Cal.SetText(dlg, "txtRecTime", "15"))
        Ui.Run(Sub() Cal.Click(dlg, "btnOK"))
        Assert.Equal("900000", Pronto.FormReader.ReadUserData("Voice.xml", "", "RecordTime", ""))
        ' The value goes to the user data, not to the localized Voice.xml.
        Assert.DoesNotContain("RecordTime", File.ReadAllText(Pronto.Strings.Pathes.Localize() & "\Voice.xml"))
        Click("mi_Time")
        ' Reopening shows the stored milliseconds as minutes again.
        Assert.Equal("15", Ui.Run(Function() DirectCast(Cal.Member(dlg, "txtRecTime"), Control).Text))
        Ui.Run(Sub() Cal.SetText(dlg, "txtRecTime", "5"))
        Ui.TakeOutput()
        ' Posted because 5 lies outside 10 to 120 and the refusal is a message box; RecordTime
        ' stays 900000 afterwards.
        Ui.Post(Sub() Cal.Click(dlg, "btnOK"))
        Ui.Answer("OK")
        Assert.Contains("speech: Please insert a valid value between 10 and 120", Ui.TakeOutput())
        Assert.Equal(900000, Ui.Run(Function() DirectCast(Cal.Member(Form(), "oSet"), Voice_Settings).RecordTime))
        ' Closes the dialog that stays open after the refused value.
        Ui.Run(Sub() Cal.Click(dlg, "btnCancel"))
    End Sub

End Class
