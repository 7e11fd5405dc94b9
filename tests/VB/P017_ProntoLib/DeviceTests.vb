' Tests ProntoLib's device classes by observing what they do to their environment. Display cells
' are read back through I2C.ReadPICBuffer. The compass and USB HID host get window messages sent
' to the Hwnd they expose, with IDs from coredll's RegisterWindowMessage or WM_COPYDATA. The HID
' host and data channel are driven through OpenNETCF point-to-point queues, with a second thread
' playing the driver or reader. Radio and the MP3 player are checked through state and events, and
' registry-backed features through values written and read on both sides. Most objects are created
' inside Ui.Run, and cleanup in Finally puts back cultures, layouts and registry keys.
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
                   ' Each byte is one cell with dot n in bit n-1: a = 1, b = dots 1 and 2 = 3, c =
                   ' dots 1 and 4 = 1 + 8 = 9; the seventh byte, past the six characters, stays 0.
                   Assert.Equal(New Byte() {1, 3, 9, 0, &H21, &H23, 0}, I2C.ReadPICBuffer(1, 7))
                   ' Six dots (the default) drop the capital's dot 7 but keep the attribute's dot 8.
                   b.SetText("A", -1, Braille.enBrailleAttribute.Dot8)
                   ' &H81 is dot 1 plus the attribute's dot 8 (&H80); switching to eight dots
                   ' re-renders without another SetText and adds dot 7 (&H40), giving &HC1.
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
        ' 94.3 is a listed station received in mono at field strength 30; seeking up reaches 101.7
        ' in stereo, and the next seek up wraps round to 89.4.
        Radio.Seek(True)
        Assert.Equal(101.7, Radio.TunePosition)
        Assert.True(Radio.Stereo)
        Radio.Seek(True)
        Assert.Equal(89.4, Radio.TunePosition)
        ' 100.0 is not a listed station: the radio is not tuned but still holds the requested
        ' frequency.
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
                   ' The clock runs on after being set, so the read-back may be up to two seconds
                   ' later but never earlier than 07:05 today.
                   Assert.InRange((r.RTCTime - t).TotalSeconds, 0, 2)
               End Sub)
    End Sub

    Private Declare Function RegisterWindowMessage Lib "coredll" (ByVal MessageName As String) As Integer

    <Fact>
    Public Sub CompassRecalibratesBeforeAndAfterItsSamples()
        Ui.Run(Sub()
                   Dim a As New Ambient()
                   Dim culture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
                   Try
                       ' right after a reset no sample has come yet: the scale factors stay neutral
                       a.ResetCompassCalibration()
                       a.RecalibrateCompass()
                       Assert.Equal(1.0, a.CalibrationData.Xsf)
                       Assert.Equal(1.0, a.CalibrationData.Ysf)
                       ' the calibration words, then samples (X in the low half, Y in the high half)
                       ' from X -100 to 100 and Y -150 to 350: X is stretched to Y's span of 500
                       Microsoft.WindowsCE.Forms.MessageWindow.SendMessage(Microsoft.WindowsCE.Forms.Message.Create(a.Hwnd, RegisterWindowMessage("WM_PRONTO_AMBIENT_CAL"), IntPtr.Zero, IntPtr.Zero))
                       a.ResetCompassCalibration()
                       For Each xy As Integer() In {New Integer() {-100, -150}, New Integer() {100, 350}}
                           ' X is masked to 16 bits and Y shifted into the upper half: (-100,
                           ' -150) gives &HFF6AFF9C and (100, 350) gives &H015E0064.
                           Dim w As Integer = (xy(0) And &HFFFF) Or (xy(1) << 16)
                           Microsoft.WindowsCE.Forms.MessageWindow.SendMessage(Microsoft.WindowsCE.Forms.Message.Create(a.Hwnd, RegisterWindowMessage("WM_PRONTO_AMBIENT_DATA"), New IntPtr(w), IntPtr.Zero))
                       Next
                       a.RecalibrateCompass()
                       ' The spans are 200 for X and 500 for Y, so Xsf = 500 / 200 = 2.5 and Y
                       ' keeps 1.0; the midpoints are 0 and (-150 + 350) / 2 = 100, and the
                       ' offsets are their negatives.
                       Assert.Equal(2.5, a.CalibrationData.Xsf)
                       Assert.Equal(1.0, a.CalibrationData.Ysf)
                       Assert.Equal(0.0, a.CalibrationData.Xoff)
                       Assert.Equal(-100.0, a.CalibrationData.Yoff)
                       ' saved on a device whose locale writes a decimal comma, and loaded again
                       Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                       ' Saving, resetting and loading must give back 2.5 and -100.0 although
                       ' de-DE writes 2.5 as 2,5.
                       a.SaveCalibrationData()
                       a.ResetCompassCalibration()
                       a.LoadCalibrationData()
                       Assert.Equal(2.5, a.CalibrationData.Xsf)
                       Assert.Equal(-100.0, a.CalibrationData.Yoff)
                   Finally
                       Thread.CurrentThread.CurrentCulture = culture
                       a.Dispose()
                   End Try
               End Sub)
    End Sub

    Private Declare Function ActivateKeyboardLayout Lib "coredll" (ByVal HKL As Integer, ByVal Flags As Integer) As Integer

    <Fact>
    Public Sub ActiveKeyboardLayoutIsFoundAmongTheLayouts()
        Const Key As String = "System\CurrentControlSet\Control\Layouts\"
        For Each l As String() In {New String() {"00000407", "German"}, New String() {"00000409", "US"}}
            Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Key & l(0))
                k.SetValue("Layout Text", l(1))
            End Using
        Next
        ' the handle of the active German layout: its language in both halves
        Dim before As Integer = ActivateKeyboardLayout(&H4070407, 0)
        Try
            ' The collection is built while German is active, and CurrentLayout's name must come
            ' from the Layout Text written above.
            Dim layouts As New ProntoInputEx.KeyboardLayoutCollection()
            Assert.NotNull(layouts.CurrentLayout)
            Assert.Equal("German", layouts.CurrentLayout.Name)
        Finally
            ActivateKeyboardLayout(before, 0)
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(Key & "00000407", False)
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(Key & "00000409", False)
        End Try
    End Sub

    <Fact>
    Public Sub LicenceCheckRefusesAPresentLicence()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "P017_licence.lic")
        IO.File.WriteAllText(file, "key")
        Dim info As New Utilities.LicenseInfo
        info.LicenseFile = file
        info.ProductID = "PRONTO"
        ' A licence file with content exists and the product ID is set, yet VerifyLicense must
        ' return False.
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
                   ' The value holds a non-ASCII letter and &, < and >, which must come back
                   ' unchanged through Utilities and through Microsoft.Win32.Registry alike.
                   Assert.True(u.RegWriteValue("HKEY_CURRENT_USER\" & Key, "Greeting", "Grüße & <more>"))
                   Assert.Equal("Grüße & <more>", u.RegReadValue("HKEY_CURRENT_USER\" & Key, "Greeting", type))
                   Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Key, True)
                       Assert.Equal("Grüße & <more>", k.GetValue("Greeting"))
                       k.SetValue("Greeting", "Hallo")
                   End Using
                   Assert.Equal("Hallo", u.RegReadValue("HKEY_CURRENT_USER\" & Key, "Greeting", type))
                   ' 1 is the registry's REG_SZ string type.
                   Assert.Equal(1, type)
                   u.Dispose()
               End Sub)
    End Sub
End Class

''' <summary>The USB HID host, with the test as its driver: a device is announced by WM_COPYDATA, and its
''' requests and reports pass through the driver's message queues.</summary>
Public Class HidHostTests
    <Fact>
    Public Sub GetFeatureGivesTheDevicesFeatureReport()
        ' The process ID in the queue names keeps other test processes from opening the same
        ' queues.
        Dim name As String = "P017-hid-" & Diagnostics.Process.GetCurrentProcess().Id & "-"
        ' The test reads qOut (opened with True) and writes qIn and qFeature; each takes messages
        ' of up to 64 bytes, eight at a time.
        Dim qIn As New OpenNETCF.WindowsCE.Messaging.P2PMessageQueue(False, name & "in", 64, 8)
        Dim qOut As New OpenNETCF.WindowsCE.Messaging.P2PMessageQueue(True, name & "out", 64, 8)
        Dim qFeature As New OpenNETCF.WindowsCE.Messaging.P2PMessageQueue(False, name & "feature", 64, 8)
        ' the device's information block: input, output and feature reports of 8, 8 and 4 bytes, and the queues
        Dim info As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(&H110)
        Dim cds As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(16)
        Dim host As HidHost = Nothing, device As HidHost.HidDevice = Nothing
        Try
            ' The block is 272 bytes (&H110), zeroed first; the last queue handle at &H10C fills
            ' its final four bytes.
            Runtime.InteropServices.Marshal.Copy(New Byte(&H10F) {}, 0, info, &H110)
            Runtime.InteropServices.Marshal.WriteInt32(info, 0, 7)
            Runtime.InteropServices.Marshal.WriteInt16(info, &HF8, 8)
            Runtime.InteropServices.Marshal.WriteInt16(info, &HFA, 8)
            Runtime.InteropServices.Marshal.WriteInt16(info, &HFC, 4)
            Runtime.InteropServices.Marshal.WriteInt32(info, &H104, qIn.Handle.ToInt32)
            Runtime.InteropServices.Marshal.WriteInt32(info, &H108, qOut.Handle.ToInt32)
            Runtime.InteropServices.Marshal.WriteInt32(info, &H10C, qFeature.Handle.ToInt32)
            ' The 16 bytes form the WM_COPYDATA structure: the value &H101, the block's length
            ' &H110 and, at offset 8, the pointer to it.
            Runtime.InteropServices.Marshal.WriteInt32(cds, 0, &H101)
            Runtime.InteropServices.Marshal.WriteInt32(cds, 4, &H110)
            Runtime.InteropServices.Marshal.WriteIntPtr(cds, 8, info)
            Ui.Run(Sub()
                       host = New HidHost()
                       AddHandler host.OnDeviceAttach, Sub(d) device = d
                       Dim m As Microsoft.WindowsCE.Forms.Message = Microsoft.WindowsCE.Forms.Message.Create(host.Hwnd, &H4A, IntPtr.Zero, cds)
                       ' SendMessage returns only after the host has handled the message, so
                       ' OnDeviceAttach has set device before Open.
                       Microsoft.WindowsCE.Forms.MessageWindow.SendMessage(m)
                       device.Open()
                   End Sub)
            ' the driver answers a feature request (type 3, report ID 2) with the report 7 9
            Dim driver As New Threading.Thread(Sub()
                                                   Dim request As New OpenNETCF.WindowsCE.Messaging.Message()
                                                   ' The driver waits up to 5 seconds and answers only
                                                   ' a feature request, echoing its report ID.
                                                   If qOut.Receive(request, 5000) = OpenNETCF.WindowsCE.Messaging.ReadWriteResult.Success AndAlso request.MessageBytes(0) = 3 Then
                                                       qFeature.Send(New OpenNETCF.WindowsCE.Messaging.Message(New Byte() {3, request.MessageBytes(1), 7, 9}, False))
                                                   End If
                                               End Sub)
            driver.Start()
            ' The reply 3, 2, 7, 9 comes back as 2, 7: GetFeature gives the report from its ID on,
            ' without the leading type byte.
            Assert.Equal(New Byte() {2, 7}, device.GetFeature(2).Take(2))
            ' Join ends the driver thread before Finally closes the queues.
            driver.Join()
        Finally
            Ui.Run(Sub()
                       ' The host is disposed before the memory it was pointed at is freed and
                       ' before the queues close.
                       If host IsNot Nothing Then host.Dispose()
                   End Sub)
            Runtime.InteropServices.Marshal.FreeHGlobal(cds)
            Runtime.InteropServices.Marshal.FreeHGlobal(info)
            qIn.Close()
            qOut.Close()
            qFeature.Close()
        End Try
    End Sub
End Class

''' <summary>The braille device's data channel, with the test as the reader at the other end of its queue.</summary>
Public Class HIDDataChannelTests
    <Fact>
    Public Sub SendWaitsForTheReaderToMakeRoomForALongPacket()
        ' 20 blocks of 59 bytes, more than the 16 the queue holds
        Dim data(20 * 59 - 1) As Byte
        For i As Integer = 0 To data.Length - 1
            ' The bytes count up modulo 256 so a lost, doubled or reordered block changes the
            ' result.
            data(i) = CByte(i And &HFF)
        Next
        ' The test reads this queue (True), which has room for 16 messages of 64 bytes.
        Dim peer As New OpenNETCF.WindowsCE.Messaging.P2PMessageQueue(True, "HIDDataChannelOut", 64, 16)
        Dim chan As HIDDataChannel = Nothing
        Dim got As New List(Of Byte)
        ' the reader starts to drain the queue only a moment after the packet went out
        Dim reader As New Threading.Thread(Sub()
                                               Threading.Thread.Sleep(300)
                                               Dim m As New OpenNETCF.WindowsCE.Messaging.Message()
                                               While got.Count < data.Length AndAlso peer.Receive(m, 2000) = OpenNETCF.WindowsCE.Messaging.ReadWriteResult.Success
                                                   ' Byte 0 holds the length and the payload starts at
                                                   ' byte 5 with length - 4 bytes: a full block has 63
                                                   ' there and carries 59 bytes, filling 5 + 59 = 64.
                                                   got.AddRange(m.MessageBytes.Skip(5).Take(m.MessageBytes(0) - 4))
                                               End While
                                           End Sub)
        Try
            Ui.Run(Sub() chan = New HIDDataChannel())
            reader.Start()
            ' Send must return True although its 20 blocks exceed the queue's 16 slots and the
            ' reader starts late, so it has to wait for room.
            Assert.True(chan.Send(data))
            reader.Join()
            ' got is read only after Join, when the reader has stopped adding to it.
            Assert.Equal(data, got.ToArray)
        Finally
            Ui.Run(Sub()
                       If chan IsNot Nothing Then chan.Dispose()
                   End Sub)
            peer.Close()
        End Try
    End Sub
End Class

Public Class Mp3PlayerTests
    <Fact>
    Public Sub PlaysAFileToItsEnd()
        ' One MPEG-1 layer III header (128 kbit/s) and 8000 bytes in all: half a second.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "P017_play.mp3")
        ' 8000 bytes are 64000 bits, half a second at 128 kbit/s; after the 4-byte header the rest
        ' is zeros.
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
        ' t is taken before the player is made, so the 0.4 to 2 second window covers setup and the
        ' half-second of audio.
        Assert.InRange((Now - t).TotalSeconds, 0.4, 2)
    End Sub
End Class
