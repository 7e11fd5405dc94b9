' Tests that drive the FM radio form by clicking its menu items and reading its members through
' Cal, with each control access wrapped in Ui.Run. Most tests check two results of a click: the
' txtInfo display, which they wait for; and radio registers, preset frequencies in FMROptions.xml,
' or the tune position. Radio() only finds the form after Ui.Open, so every test begins with Pick.
' Tests that need another band point PRONTO_RADIO_STATIONS at a temporary file, and restore the
' variable and delete the file in Finally.
Imports ProntoAppsFT2

''' <summary>The FM radio as the shell built it, on the radio chip's stand-in (stations in radio.stations).</summary>
Public Class FMRadioTests

    ''' <summary>
    ''' Returns the owner of the first registered app manager that is a frmFMRadio, and throws if
    ''' the radio app has not been opened.
    ''' </summary>
    Private Shared Function Radio() As frmFMRadio
        For Each m As Pronto.AppManager In Pronto.AppManager.Registered
            If TypeOf m.Owner Is frmFMRadio Then Return DirectCast(m.Owner, frmFMRadio)
        Next
        Throw New InvalidOperationException("no FM radio registered")
    End Function

    Private Shared Function Info() As String
        Return Ui.Run(Function() DirectCast(Cal.Member(Radio(), "txtInfo"), Control).Text)
    End Function

    ''' <summary>Picks the item of the radio's menu and waits until the display shows the text.</summary>
    Private Shared Sub Pick(ByVal item As String, ByVal shown As String, Optional ByVal timeoutMs As Integer = 10000)
        Ui.Open("FM Radio")
        Ui.Run(Sub() Cal.Click(Radio(), item))
        ' The failure message reads the display again, so it shows what was on screen when the
        ' wait timed out.
        Assert.True(Ui.WaitFor(Function() Info().Contains(shown), timeoutMs), item & " shows " & Info())
    End Sub

    Private Shared Function Register(ByVal r As Byte) As Byte
        Return ProntoLib.I2C.ReadRadio(r)
    End Function

    <Fact>
    Public Sub StartPlaysAndShowsTheStationStopSwitchesTheRadioOff()
        Pick("miStart", "Station: Frequency 88 MHz")
        ' Only the bit with value 4 of register 13 is compared: it is 4 after Start and 0 after
        ' Stop, and Stop also leaves the lowest bit of register 15 at 0.
        Assert.Equal(4, Register(13) And 4)
        Ui.Run(Sub() Cal.Click(Radio(), "miStop"))
        Assert.Equal(0, Register(13) And 4)
        Assert.Equal(0, Register(15) And 1)
    End Sub

    <Fact>
    Public Sub MuteAndUnmute()
        Pick("miStart", "Station")
        Pick("miMute", "Muted")
        Assert.Equal(0, Register(13) And 4)
        ' A second click of Mute unmutes, so the bit goes from 0 back to 4.
        Ui.Run(Sub() Cal.Click(Radio(), "miMute"))
        Assert.Equal(4, Register(13) And 4)
        ' muted, then started again: the next Mute mutes
        Pick("miMute", "Muted")
        Pick("miStart", "Station")
        ' If Start kept the muted state, this click would unmute and the bit would read 4.
        Ui.Run(Sub() Cal.Click(Radio(), "miMute"))
        Assert.Equal(0, Register(13) And 4)
    End Sub

    <Fact>
    Public Sub ManualTuneInTo101_5()
        Pick("miStart", "Station")
        Pick("miManualTuneIn", "Station")
        ' The manual tune-in dialog is taken from the form's field once the menu item has opened
        ' it.
        Dim tuneIn As Object = Ui.Run(Function() Cal.Member(Radio(), "formRadioManualTuneIn"))
        Ui.Run(Sub()
                   Cal.SetText(tuneIn, "txtFreq", "101.5")
                   Cal.Click(tuneIn, "btnSet")
               End Sub)
        ' StartsWith is used because the display goes on with the signal strength after this text.
        Assert.True(Ui.WaitFor(Function() Info().StartsWith("Station: Frequency 101.5 MHz, Stereo; False")), Info())
    End Sub

    <Fact>
    Public Sub SeekUpFindsTheNextStationSeekDownGoesRoundTheBandAndAnEmptyBandHasNone()
        Pick("miStart", "Frequency 88 MHz")
        ' From 88 MHz a seek up stops at the next station, 89.4. A seek down from there passes 88
        ' and continues from the top of the band to 101.7.
        Pick("miSeekUP", "Frequency 89.4 MHz, Stereo; True, Signal strength 50 dBµV")
        Pick("miSeekDN", "Frequency 101.7 MHz")
        ' GetTempFileName creates an empty file, so the radio now sees a band with no stations.
        Dim band As String = IO.Path.GetTempFileName()
        Environment.SetEnvironmentVariable("PRONTO_RADIO_STATIONS", band)
        Try
            ' a seek on the empty band that the radio ends late, on 94.3 after 45 untuned ticks; the next seek
            ' still gets its own 50 ticks before it gives up
            Pick("miSeekUP", "Seeking")
            Dim scanner As Object = Ui.Run(Function() Cal.Member(Cal.Member(Radio(), "oFMRadio"), "oFMScanner"))
            Assert.True(Ui.WaitFor(Function()
                                       ' After 45 seek ticks, one station is written to the band
                                       ' and the radio is tuned to it. The file is then emptied
                                       ' again, so 94.3 exists only at that moment.
                                       If CInt(Cal.Member(scanner, "iSeekCount")) < 45 Then Return False
                                       IO.File.WriteAllText(band, "94.3 3 1")
                                       ProntoLib.Radio.SetFrequency(94.3)
                                       IO.File.WriteAllText(band, "")
                                       Return True
                                   End Function))
            Assert.True(Ui.WaitFor(Function() Info().Contains("Frequency 94.3 MHz")), Info())
            Pick("miSeekDN", "Seeking")
            ' No "not found" within 2 seconds shows the new seek counts its ticks from zero rather
            ' than from 45. The next wait then allows 15 seconds for it to give up.
            Assert.False(Ui.WaitFor(Function() Info().Contains("No FM radio station found"), 2000), "gave up early")
            Assert.True(Ui.WaitFor(Function() Info().Contains("No FM radio station found"), 15000), Info())
        Finally
            Environment.SetEnvironmentVariable("PRONTO_RADIO_STATIONS", Nothing)
            IO.File.Delete(band)
        End Try
    End Sub

    <Fact>
    Public Sub AutomaticPresetStoresTheStationsFoundAndTellsHowMany()
        Pick("miStart", "Frequency 88 MHz")
        Ui.Run(Sub() Cal.Click(Radio(), "miAutomaticPreset"))
        ' The presets fill in scan order: slot 1 holds 89.4, slot 2 94.3 and slot 3 101.7.
        Assert.True(Ui.WaitFor(Function() Stored(3) = "101.7", 20000), "slot 3 holds " & Stored(3))
        Assert.Equal("89.4", Stored(1))
        Assert.Equal("94.3", Stored(2))
        ' the second 89.4 ended the collecting: no further seek took the radio on to 94.3
        Assert.Equal(89.4, ProntoLib.Radio.TunePosition)
        ' The OK answer closes the box that reports the count; the speech output is read after
        ' that.
        Ui.Answer("OK")
        Assert.Contains("speech: 3 stations found", Ui.TakeOutput())
        Assert.True(Ui.WaitFor(Function() Info() = "1 89.4"), Info())
    End Sub

    <Fact>
    Public Sub AutomaticPresetOfMoreThanTenStationsTwiceStoresTheFirstTenOfEachRun()
        Dim band As String = IO.Path.GetTempFileName()
        Environment.SetEnvironmentVariable("PRONTO_RADIO_STATIONS", band)
        Try
            Pick("miStart", "Frequency 88 MHz")
            ' Two runs with different decimals show that the second run overwrites every slot the
            ' first one filled.
            For Each decimals As String In New String() {".1", ".3"}
                Dim lines As New List(Of String)
                ' Twelve stations, 90.x to 101.x, which is more than the ten slots.
                For mhz As Integer = 90 To 101
                    lines.Add(mhz & decimals & " 4 1")
                Next
                IO.File.WriteAllLines(band, lines.ToArray())
                ' Earlier output is discarded so the assertions see only this run's speech.
                Ui.TakeOutput()
                Ui.Run(Sub() Cal.Click(Radio(), "miAutomaticPreset"))
                ' Slot n holds (89+n).x: slot 1 is 90.1, slot 10 is 99.1, and 100.1 and 101.1 are
                ' not stored.
                Assert.True(Ui.WaitFor(Function() Stored(10) = "99" & decimals, 20000), "slot 10 holds " & Stored(10))
                Ui.Answer("OK")
                Dim said As String = Ui.TakeOutput()
                Assert.Contains("speech: 12 stations found. 10 radio stations are stored", said)
                Assert.DoesNotContain("Unable to save", said)
                Assert.True(Ui.WaitFor(Function() Info() = "1 90" & decimals), Info())
                For slot As Integer = 1 To 10
                    Assert.Equal((89 + slot) & decimals, Stored(slot))
                Next
            Next
        Finally
            Environment.SetEnvironmentVariable("PRONTO_RADIO_STATIONS", Nothing)
            IO.File.Delete(band)
        End Try
    End Sub

    <Fact>
    Public Sub RadioStationInfo()
        ' An empty expected text always matches, so Pick only opens the app and clicks, without
        ' waiting for the display.
        Pick("miManualTuneIn", "")
        Ui.Run(Sub()
                   Dim tuneIn As Object = Cal.Member(Radio(), "formRadioManualTuneIn")
                   Cal.SetText(tuneIn, "txtFreq", "94.3")
                   Cal.Click(tuneIn, "btnSet")
               End Sub)
        Ui.Run(Sub() Cal.Click(Radio(), "miRadioStationInfo"))
        Dim list As ListBox = Ui.Run(Function() DirectCast(Cal.Member(Cal.Member(Radio(), "formRadioInfo"), "lstRadioInfo"), ListBox))
        ' The selected line of the info list describes the manually tuned 94.3 MHz station.
        Assert.Equal("Station: Frequency 94.3 MHz, Stereo; False, Signal strength 30 dBµV", Ui.Run(Function() CStr(list.SelectedItem)))
    End Sub

    Private Shared Function Stored(ByVal slot As Integer) As String
        ' Reads the Frequency value under RadioStation<slot> in the user's FMROptions.xml, or the
        ' empty string when it is not there.
        Return Pronto.FormReader.ReadUserData("FMROptions.xml", "RadioStation" & slot, "Frequency", "")
    End Function

    <Fact>
    Public Sub NextAndPreviousStoredStationAndThePresetsSurviveARestart()
        Pick("miStart", "Frequency 88 MHz")
        For Each station As String In New String() {"89.4", "94.3"}
            Pick("miSeekUP", "Frequency " & station & " MHz")
            ' The first seek up reaches 89.4 and is stored with miQSS1; the second reaches 94.3
            ' and is stored with miQSS2.
            Dim slot As Integer = If(station = "89.4", 1, 2)
            Ui.Run(Sub() Cal.Click(Radio(), "miQSS" & slot))
            Assert.True(Ui.WaitFor(Function() Stored(slot) = station), "slot " & slot)
        Next
        Pick("miNextStoredRadioStation", "1 89.4")
        Pick("miNextStoredRadioStation", "2 94.3")
        Pick("miPreviousStoredRadioStation", "1 89.4")
        ' A new clsPresetRadioStations reads the same file, as a restart would. PRS is zero-based,
        ' so slot 1 is PRS(0).
        Dim restarted As clsPresetRadioStations = Ui.Run(Function() New clsPresetRadioStations("FMROptions.xml"))
        Assert.Equal("89.4", restarted.PRS(0).Frequency)
        Assert.Equal("94.3", restarted.PRS(1).Frequency)
    End Sub

End Class
