Imports System.Linq
Imports System.Threading
Imports ProntoLib

''' <summary>The built-in display, the chips and the licence check on the device stand-ins.</summary>
Public Class DeviceTests
    <Fact>
    Public Sub SetTextPutsTheTableDotsOnTheDisplay()
        Ui.Run(Sub()
                   Dim b As New Braille()
                   Assert.Equal(40, b.CellCount)
                   b.SetText("abc 12")
                   Assert.Equal(New Byte() {1, 3, 9, 0, &H21, &H23, 0}, I2C.ReadPICBuffer(1, 7))
                   ' Six dots (the default) drop the capital's dot 7 but keep the attribute's dot 8.
                   b.SetText("A", -1, Braille.enBrailleAttribute.Dot8)
                   Assert.Equal(&H81, I2C.ReadPICBuffer(1, 1)(0))
                   b.BrailleStyle = Braille.enBrailleStyle.EightDot
                   Assert.Equal(&HC1, I2C.ReadPICBuffer(1, 1)(0))
               End Sub)
    End Sub

    <Fact>
    Public Sub RadioTunesListedStationsAndSeeksToTheNext()
        Radio.On()
        Radio.SetFrequency(94.3)
        Assert.True(Radio.Tuned)
        Assert.False(Radio.Stereo)
        Assert.Equal(30, Radio.FieldStrength)
        Radio.Seek(True)
        Assert.Equal(101.7, Radio.TunePosition)
        Assert.True(Radio.Stereo)
        Radio.Seek(True)
        Assert.Equal(89.4, Radio.TunePosition)
        Radio.SetFrequency(100.0)
        Assert.False(Radio.Tuned)
        Assert.Equal(100.0, Radio.TunePosition)
    End Sub

    <Fact>
    Public Sub ClockKeepsTheTimeItIsSetTo()
        Ui.Run(Sub()
                   Dim r As New RTC()
                   Dim t As Date = Now.Date.AddHours(7).AddMinutes(5)
                   r.RTCTime = t
                   Assert.InRange((r.RTCTime - t).TotalSeconds, 0, 2)
               End Sub)
    End Sub

    <Fact>
    Public Sub LicenceCheckRefusesAPresentLicence()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "P017_licence.lic")
        IO.File.WriteAllText(file, "key")
        Dim info As New Utilities.LicenseInfo
        info.LicenseFile = file
        info.ProductID = "PRONTO"
        Assert.False(Utilities.VerifyLicense(info))
    End Sub

    <Fact>
    Public Sub LicencesFolderIsMadeInTheProgramFolder()
        Try
            Assert.Equal(Pronto.Strings.Pathes.ProgramFolder() & "\Licenses", Utilities.GetLicensesDirectory())
        Finally
            ' a second spelling of the device folder would take the start's new files from then on
            If IO.Directory.GetDirectories("/").Contains("/FlashDisk") Then IO.Directory.Delete("/FlashDisk", True)
        End Try
    End Sub

    <Fact>
    Public Sub RegistryValuesAreSharedWithTheFrameworksRegistry()
        Const Key As String = "ControlPanel\P017"
        Ui.Run(Sub()
                   Dim u As New Utilities()
                   Dim type As Integer
                   Assert.True(u.RegWriteValue("HKEY_CURRENT_USER\" & Key, "Greeting", "Grüße & <more>"))
                   Assert.Equal("Grüße & <more>", u.RegReadValue("HKEY_CURRENT_USER\" & Key, "Greeting", type))
                   Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Key, True)
                       Assert.Equal("Grüße & <more>", k.GetValue("Greeting"))
                       k.SetValue("Greeting", "Hallo")
                   End Using
                   Assert.Equal("Hallo", u.RegReadValue("HKEY_CURRENT_USER\" & Key, "Greeting", type))
                   Assert.Equal(1, type)
                   u.Dispose()
               End Sub)
    End Sub
End Class

Public Class Mp3PlayerTests
    <Fact>
    Public Sub PlaysAFileToItsEnd()
        ' One MPEG-1 layer III header (128 kbit/s) and 8000 bytes in all: half a second.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "P017_play.mp3")
        Dim bytes(7999) As Byte
        Array.Copy(New Byte() {&HFF, &HFB, &H90, 0}, bytes, 4)
        IO.File.WriteAllBytes(file, bytes)
        Dim log As New List(Of String)
        Dim t As Date = Now
        Ui.Run(Sub()
                   Dim p As New Mp3Player()
                   AddHandler p.OnPlayBegin, Sub() log.Add("begin")
                   AddHandler p.OnPlayComplete, Sub() log.Add("complete")
                   p.Play(file)
               End Sub)
        Assert.True(Ui.WaitFor(Function() log.Contains("complete"), 3000))
        Assert.Equal({"begin", "complete"}, log)
        Assert.InRange((Now - t).TotalSeconds, 0.4, 2)
    End Sub
End Class
