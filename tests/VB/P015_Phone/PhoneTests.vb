''' <summary>The phone app's calls, status, profiles and AT console, against the modem stand-in.</summary>
<Collection("Phone")>
Public Class PhoneTests

    ''' <summary>
    ''' One PhoneModem, with its modem process and opened phone app, is shared by every test of the
    ''' "Phone" collection through PhoneCollection's fixture, so connection, profile and modem state
    ''' carry over between tests.
    ''' </summary>
    Private ReadOnly Modem As PhoneModem

    Public Sub New(ByVal modem As PhoneModem)
        Me.Modem = modem
    End Sub

    ''' <summary>
    ''' Part looks for a property, then a field of that name, walking up the base types, so the
    ''' phone form's non-public call dialog member is found.
    ''' </summary>
    Private Function Call_() As Form
        Return Ui.Run(Function() PhoneModem.Part(Of Form)(Modem.Phone, "objfrmPhoneCall"))
    End Function

    Private Sub Dial(ByVal number As String)
        Modem.Click(Modem.Phone, "CallButton")
        Ui.Run(Sub() PhoneModem.Part(Of TextBox)(Call_(), "PhoneNoTextBox").Text = number)
        Modem.Click(Call_(), "PhoneCallButton")
    End Sub

    ''' <summary>
    ''' Polls until State's first line, the call line, equals the text, e.g. "call active
    ''' 0301234567" after a dial or "call idle" after hanging up; State sends "state" and collects
    ''' lines up to "end".
    ''' </summary>
    Private Sub WaitForCall(ByVal state As String)
        Assert.True(Ui.WaitFor(Function() Modem.State()(0) = state), state)
    End Sub

    <Fact>
    Public Sub ConnectsThroughASerialProfileEditedAndSwitchedTo()
        ' Settings index 0 selects no profile, because UseSerialProfile picks profile nr at
        ' settings index nr while the profile editor's 0-based list takes nr - 1; the phone must
        ' drop to disconnected.
        Modem.ChooseProfile(0)
        Assert.True(Ui.WaitFor(Function() Modem.Status().EndsWith("disconnected no partner profile selected")), Modem.Status())
        Modem.UseSerialProfile(2, "serial phone")
        Assert.True(Ui.WaitFor(Function() Modem.Status() = PhoneModem.Ready), Modem.Status())
        Modem.WaitForInfo("ready port Serial")
        ' The choice and the name are persisted: the active profile number and PROFILE_2's name.
        Assert.Equal("2", Pronto.FormReader.ReadUserData("PhoneConnectionConfig.XML", "PROFILE_MANAGEMENT", "NR_ACTIVE", ""))
        Assert.Equal("serial phone", Pronto.FormReader.ReadUserData("PhoneConnectionConfig.XML", "PROFILE_2", "strProfileName", ""))
        ' The active profile edited and picked again: the phone connects anew (signal and battery asked again).
        Modem.UseSerialProfile(2, "serial phone")
        ' Leaving Ready first and only then returning shows the connection was rebuilt, not just
        ' left standing.
        Assert.True(Ui.WaitFor(Function() Modem.Status() <> PhoneModem.Ready), Modem.Status())
        Assert.True(Ui.WaitFor(Function() Modem.Status() = PhoneModem.Ready), Modem.Status())
        ' Another profile confirmed with its channel and data bits fields emptied and a new baud rate: the baud rate
        ' is kept, channel and data bits stay.
        Ui.Open("mobile phone profiles...")
        Ui.Run(Sub()
                   Dim profiles As Form = Application.OpenForms("frmConnectionConfig")
                   ' Index 4 is profile 5, since the profile list is 0-based.
                   PhoneModem.Part(Of ListBox)(profiles, "ProfileNrListBox").SelectedIndex = 4
                   PhoneModem.Part(Of TextBox)(profiles, "ChannelTextBox").Text = ""
                   PhoneModem.Part(Of TextBox)(profiles, "DatabitsTextBox").Text = ""
                   PhoneModem.Part(Of ListBox)(profiles, "BaudrateListBox").SelectedIndex = 2
                   PhoneModem.Part(Of Button)(profiles, "ButtonOK").PerformClick()
               End Sub)
        Assert.Equal("19200", Pronto.FormReader.ReadUserData("PhoneConnectionConfig.XML", "PROFILE_5", "intBaudrate", ""))
        ' The emptied fields do not overwrite the stored values: channel stays 1 and data bits
        ' stay 8.
        Assert.Equal("1", Pronto.FormReader.ReadUserData("PhoneConnectionConfig.XML", "PROFILE_5", "intChannel", ""))
        Assert.Equal("8", Pronto.FormReader.ReadUserData("PhoneConnectionConfig.XML", "PROFILE_5", "intDataBits", ""))
    End Sub

    ''' <summary>A damaged Phone.XML leaves the defaults: the reset (ATZ) and listing (AT+CMGL) commands stay in use.</summary>
    <Fact>
    Public Sub DamagedSettingsFileKeepsTheDefaultCommands()
        Dim file As String = Pronto.Strings.Pathes.User() & "\Phone.XML"
        ' The user's file is kept in memory, or Nothing if there was none, so Finally can restore
        ' it or delete the damaged copy.
        Dim saved As String = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Try
            ' Written with unclosed elements, so the file is not complete XML.
            IO.File.WriteAllText(file, "<UserData><Section Name=""SETTING"">")
            Dim settings As New SolvoRix.PhoneSettingData
            settings.LoadAppPhoneSettings()
            settings.LoadAppPhoneAdjustment()
            ' The flags must still hold 6, the value this test takes as the default reset and
            ' listing commands.
            Assert.Equal(6, settings.ATCommandFlags)
        Finally
            If saved Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, saved)
        End Try
    End Sub

    ''' <summary>A profile that can't be written (damaged PhoneConnectionConfig.XML) is reported on OK, and the form stays
    ''' open with the edits.</summary>
    <Fact>
    Public Sub ProfileThatCannotBeSavedIsReportedAndKept()
        Dim file As String = Pronto.Strings.Pathes.User() & "\PhoneConnectionConfig.XML"
        Dim saved As String = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Try
            Ui.Open("mobile phone profiles...")
            ' The form is opened and taken while the file is intact, so it loads normally and only
            ' the later save meets the damage.
            Dim profiles As Form = Ui.Run(Function() Application.OpenForms("frmConnectionConfig"))
            IO.File.WriteAllText(file, "<UserData><Section Name=""PROFILE_3"">")
            Ui.Run(Sub() PhoneModem.Part(Of TextBox)(profiles, "ProfileNameTextBox").Text = "third")
            ' Clears earlier output so the check below sees only what the OK click produced.
            Ui.TakeOutput()
            ' The click is posted instead of run, and Ui.Answer then confirms with OK the message
            ' that the failed save brings up.
            Ui.Post(Sub() PhoneModem.Part(Of Button)(profiles, "ButtonOK").PerformClick())
            Ui.Answer("OK")
            Assert.Contains("speech: error profile not saved", Ui.TakeOutput())
            Assert.True(Ui.Run(Function() profiles.Visible AndAlso PhoneModem.Part(Of TextBox)(profiles, "ProfileNameTextBox").Text = "third"))
        Finally
            If saved Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, saved)
            ' Runs after the file is restored and closes the form that the failed OK left open.
            Ui.Run(Sub() PhoneModem.Part(Of Button)(Application.OpenForms("frmConnectionConfig"), "ButtonCancel").PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub StatusLineShowsSignalBatteryAndConnection()
        ' Connected picks profile 1 only if the status does not already end in " connected ", then
        ' waits for the Ready text.
        Modem.Connected()
        Assert.Equal("signal strength 21 of 31  Battery 85 % connected ", Modem.Status())
    End Sub

    <Fact>
    Public Sub DialsANumberAndHangsUp()
        Modem.Connected()
        Dial("0301234567")
        WaitForCall("call active 0301234567")
        Modem.WaitForInfo("dialed 0301234567")
        Modem.Click(Modem.Phone, "HangUpButton")
        WaitForCall("call idle")
    End Sub

    <Fact>
    Public Sub IncomingCallShowsTheCallerAndIsAnswered()
        Modem.Connected()
        Pronto.Applications.Phone.clsPhoneContacts.Contacts("+491709876543") = "Anna"
        Modem.Tell("ring +491709876543")
        Modem.WaitForInfo("call Anna , +491709876543")
        Modem.Click(Modem.Phone, "AnswerButton")
        WaitForCall("call active +491709876543")
        Modem.Click(Modem.Phone, "HangUpButton")
        WaitForCall("call idle")
    End Sub

    <Fact>
    Public Sub RecentNumbersOfferTheNumbersDialled()
        Modem.Connected()
        ' Two numbers are dialled in a row; the recent list must offer both, with the last one
        ' selected.
        Dial("0301111111")
        Dial("0302222222")
        Modem.Click(Modem.Phone, "HangUpButton")
        Modem.Click(Modem.Phone, "CallButton")
        Modem.Click(Call_(), "PhoneNoChoiceButton")
        Ui.Run(Sub()
                   Dim numbers As ListBox = PhoneModem.Part(Of ListBox)(PhoneModem.Part(Of Form)(Call_(), "objfrmPhoneNumbers"), "ListBoxPhoneNo")
                   Assert.Equal("0302222222", numbers.SelectedItem)
                   numbers.SelectedIndex = numbers.Items.IndexOf("0301111111")
                   PhoneModem.Part(Of Button)(PhoneModem.Part(Of Form)(Call_(), "objfrmPhoneNumbers"), "OKButton").PerformClick()
                   Assert.Equal("0301111111", PhoneModem.Part(Of TextBox)(Call_(), "PhoneNoTextBox").Text)
                   PhoneModem.Part(Of Button)(Call_(), "CancelButton").PerformClick()
               End Sub)
    End Sub

    <Fact>
    Public Sub ATConsoleSendsACommandAndShowsTheAnswer()
        Modem.Connected()
        Ui.Run(Sub() PhoneModem.Part(Of MenuItem)(Modem.Phone, "MI_Status").PerformClick())
        Dim console As Form = Ui.Run(Function() PhoneModem.Part(Of Form)(Modem.Phone, "objfrmDevelopHelper"))
        Ui.Run(Sub()
                   ' Start is checked before sending and unchecked at the end, so the console is
                   ' left off for later tests.
                   PhoneModem.Part(Of CheckBox)(console, "CB_Start").Checked = True
                   PhoneModem.Part(Of TextBox)(console, "TB_ATCommand").Text = "AT+CBC"
                   PhoneModem.Part(Of Button)(console, "BT_SendATCommand").PerformClick()
               End Sub)
        ' The incoming items are joined before searching, so the battery reply is found even if it
        ' spans several items.
        Assert.True(Ui.WaitFor(Function() String.Concat(PhoneModem.Part(Of ListBox)(console, "LB_Incoming").Items.Cast(Of String)()).Contains("+CBC: 0,85")))
        Ui.Run(Sub()
                   Assert.Contains("AT+CBC" & vbCr, PhoneModem.Part(Of ListBox)(console, "LB_Outgoing").Items.Cast(Of String)())
                   PhoneModem.Part(Of CheckBox)(console, "CB_Start").Checked = False
               End Sub)
    End Sub

    ''' <summary>The AT console's macro (its settings default to start and log) writes what it sends and gets to the card's log.</summary>
    <Fact>
    Public Sub ATConsoleMacroWritesTheLog()
        Dim log As String = Pronto.Strings.Pathes.StorageCard & "\Pronto_Phone_Log_ATCommands.txt"
        IO.File.Delete(log)
        ' With the setting section removed, the macro's settings fall back to the defaults the
        ' summary names, start and log.
        Pronto.FormReader.RemoveUserDataSection("PHONE_ATCOMMAND_MACRO.XML", "setting")
        Pronto.FormReader.WriteUserData("PHONE_ATCOMMAND_MACRO.XML", "ATCommands_Macro", "Text_ATCommand_0", "AT+CBC")
        Pronto.FormReader.WriteUserData("PHONE_ATCOMMAND_MACRO.XML", "ATCommands_Macro", "WaitTime_Response_ATCommand_0", "500")
        Modem.Connected()
        Ui.Run(Sub()
                   PhoneModem.Part(Of MenuItem)(Modem.Phone, "MI_Status").PerformClick()
                   PhoneModem.Part(Of MenuItem)(PhoneModem.Part(Of Form)(Modem.Phone, "objfrmDevelopHelper"), "MI_StartATMacro").PerformClick()
               End Sub)
        ' The macro ends after its last command's wait and closes the log.
        Assert.True(Ui.WaitFor(Function() IO.File.Exists(log) AndAlso IO.File.ReadAllText(log).Contains("Log End")), "log")
        Assert.Contains("Out_Start AT+CBC", IO.File.ReadAllText(log))
        Assert.Contains("+CBC: 0,85", IO.File.ReadAllText(log))
        ' The macro file's settings turn the log off: the macro runs and writes none.
        IO.File.Delete(log)
        Pronto.FormReader.WriteUserData("PHONE_ATCOMMAND_MACRO.XML", "setting", "log_file", "0")
        ' The console opened above is still a member of the phone form and is reused.
        Dim console As Form = Ui.Run(Function() PhoneModem.Part(Of Form)(Modem.Phone, "objfrmDevelopHelper"))
        Ui.Run(Sub() PhoneModem.Part(Of MenuItem)(console, "MI_StartATMacro").PerformClick())
        ' With no log to watch, the end of the run is seen through the console's private running
        ' flag, read as a field by Part.
        Assert.True(Ui.WaitFor(Function() Not PhoneModem.Part(Of Boolean)(console, "m_boMacro_ATCommand_IsRunning")), "macro end")
        Assert.False(IO.File.Exists(log))
    End Sub

End Class

''' <summary>The phone's AT command manager fed as the serial port feeds it, without the modem.</summary>
Public Class ATCommandReplyTests

    ''' <summary>
    ''' A reply whose OK comes after an unsolicited notice (+CMTI): the receive path goes on and reads the
    ''' next signal reply.
    ''' </summary>
    <Theory>
    <InlineData("+CSQ: 21,99")>
    <InlineData("+CBC: 0,85")>
    <InlineData("AT+CMGD=2" & vbCr)>
    Public Sub ANoticeBeforeTheOKOfAReplyLeavesTheReceivePathRunning(ByVal reply As String)
        Dim manager As New SolvoRix.vsclsATCommandManager
        Dim signal As String = Nothing
        AddHandler manager.ATCommand_Signalquality, Sub(s) signal = s
        ' The responses run on a worker task so that a stalled receive path fails the 5000 ms Wait
        ' instead of hanging the test.
        Dim receive As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                ' The +CMTI notice sits between the reply under test and its OK, e.g. "+CSQ:
                ' 21,99", blank line, notice, blank line, OK.
                manager.OnResponse(reply & vbCrLf & vbCrLf & "+CMTI: ""SM"",3" & vbCrLf & vbCrLf & "OK" & vbCrLf)
                manager.OnResponse(vbCrLf & "+CSQ: 17,99" & vbCrLf & vbCrLf & "OK" & vbCrLf)
            End Sub)
        Assert.True(receive.Wait(5000), "receive path")
        ' Only the second response carries 17; even in the "+CSQ: 21,99" case the value must end
        ' as 17, which shows the second response was handled.
        Assert.Equal("17", signal)
    End Sub

End Class
