''' <summary>Writing, sending, reading and deleting S M S through the phone app, against the modem stand-in.</summary>
<Collection("Phone")>
Public Class SMSTests

    Private ReadOnly Modem As PhoneModem

    Public Sub New(ByVal modem As PhoneModem)
        Me.Modem = modem
        ' xUnit builds a new instance per test, so every S M S test first makes sure the shared
        ' phone is connected, choosing serial profile 1 if it is not.
        modem.Connected()
    End Sub

    Private Function Dialog(ByVal name As String) As Form
        Return Ui.Run(Function() PhoneModem.Part(Of Form)(Modem.Phone, name))
    End Function

    ''' <summary>
    ''' Writes the text and presses send, answering Yes to the question raised when there is more
    ''' than one part; it then fills the number in the second dialog and waits (20000) for the
    ''' modem's "sent &lt;number&gt; &lt;parts&gt; &lt;text&gt;" line.
    ''' </summary>
    Private Sub Send(ByVal text As String, ByVal number As String, ByVal parts As Integer)
        Modem.Click(Modem.Phone, "SMSSendButton")
        Ui.Run(Sub() PhoneModem.Part(Of TextBox)(Dialog("objfrmSendSMSWrite"), "SMSTextBox").Text = text)
        If parts > 1 Then
            Ui.Post(Sub() PhoneModem.Part(Of Button)(Dialog("objfrmSendSMSWrite"), "SendenButton").PerformClick())
            Ui.Answer("Yes")
        Else
            Modem.Click(Dialog("objfrmSendSMSWrite"), "SendenButton")
        End If
        ' The number dialog may not exist yet, so it is checked for Nothing before its visibility.
        Assert.True(Ui.WaitFor(Function() Dialog("objfrmSendSMS") IsNot Nothing AndAlso Dialog("objfrmSendSMS").Visible))
        Ui.Run(Sub() PhoneModem.Part(Of TextBox)(Dialog("objfrmSendSMS"), "TextBoxPhoneNo").Text = number)
        Modem.Click(Dialog("objfrmSendSMS"), "OKButton")
        Assert.True(Ui.WaitFor(Function() Modem.State().Contains("sent " & number & " " & parts & " " & text), 20000), text)
    End Sub

    ''' <summary>The entries of the S M S dialog, after "read S M S" has read the phone's messages.</summary>
    Private Function ReadAll(ByVal number As String) As ListBox
        Modem.Click(Modem.Phone, "SMSReadButton")
        ' Numbers show in the list without their "+", e.g. a message stored from +4930222222 is
        ' listed as 4930222222.
        Dim list As ListBox = Ui.Run(Function() PhoneModem.Part(Of ListBox)(Dialog("objfrmSMS"), "SMSPhoneNoListBox"))
        Assert.True(Ui.WaitFor(Function() list.Items.Contains(number)), number)
        Return list
    End Function

    Private Function TextOf(ByVal list As ListBox, ByVal number As String) As String
        Return Ui.Run(Function()
                          ' Selecting the number's entry is what fills the text box, so the text
                          ' is read in the same UI call.
                          list.SelectedIndex = list.Items.IndexOf(number)
                          Return PhoneModem.Part(Of TextBox)(Dialog("objfrmSMS"), "SMSTextTextBox").Text
                      End Function)
    End Function

    <Fact>
    Public Sub SendsAShortMessage()
        Send("Hello @ 5€ [ok]", "+491701234567", 1)
        Modem.WaitForInfo("S M S sent")
    End Sub

    <Fact>
    Public Sub SendsALongMessageAsConcatenatedParts()
        ' Nine repeats of the 23-character phrase make 207 characters, more than one 160-character
        ' part holds, so the modem must report 2 parts.
        Send(String.Concat(Enumerable.Repeat("part of a long message ", 9)), "+491707654321", 2)
    End Sub

    <Fact>
    Public Sub NewMessageIsAnnouncedAndRead()
        Modem.Tell("store +4930000001 already there")
        ' Counts the received notices before the new message, so an older notice cannot satisfy
        ' the wait.
        Dim received As Integer = Modem.Info().Count(Function(l) l.EndsWith(" received"))
        Modem.Tell("sms +4930123456 Dinner at 8?")
        Assert.True(Ui.WaitFor(Function() Modem.Info().Count(Function(l) l.StartsWith("S M S ") AndAlso l.EndsWith(" received")) > received))
        ' The message is read in the background; "show read S M S" shows what has been read so far.
        Dim list As ListBox = Nothing
        Assert.True(Ui.WaitFor(Function()
                                   ' Clicked again on each poll, so the dialog shows what has been
                                   ' read until the background read has the new number.
                                   PhoneModem.Part(Of MenuItem)(Modem.Phone, "MI_ShowReadSMSDialog").PerformClick()
                                   list = PhoneModem.Part(Of ListBox)(Dialog("objfrmSMS"), "SMSPhoneNoListBox")
                                   Return list.Items.Contains("4930123456")
                               End Function))
        Assert.Equal("Dinner at 8?", TextOf(list, "4930123456"))
        ' Read by its own index (not the first cell's): deleting it empties its cell.
        Modem.Click(Dialog("objfrmSMS"), "ClearButton")
        Assert.True(Ui.WaitFor(Function() Not Modem.State().Any(Function(l) l.Contains("+4930123456"))))
        ' The message stored earlier must survive, so the delete hit the new message's own cell.
        Assert.Contains(Modem.State(), Function(l) l.Contains("+4930000001"))
    End Sub

    <Fact>
    Public Sub ReadsTheListAndOneMessageIn7BitAndUCS2()
        Modem.Tell("store +4930111111 Grüße aus Köln")
        ' Cyrillic text, which needs UCS2, next to the German text of the line above.
        Modem.Tell("store +4930222222 Привет, мир")
        Dim list As ListBox = ReadAll("4930222222")
        Assert.Contains("4930111111", list.Items.Cast(Of String)())
        Assert.Equal("Grüße aus Köln", TextOf(list, "4930111111"))
        Assert.Equal("Привет, мир", TextOf(list, "4930222222"))
        ' A message in two parts reads as one text, also after the list is built again (the filter changed and back).
        Dim whole As String = String.Concat(Enumerable.Repeat("part of a long message ", 9)).TrimEnd()
        Modem.Tell("store +4930444444 " & whole)
        list = ReadAll("4930444444")
        Assert.Equal(whole, TextOf(list, "4930444444"))
        Ui.Run(Sub()
                   Dim shown As ListBox = PhoneModem.Part(Of ListBox)(Dialog("objfrmSMS"), "ShownStatusListBox")
                   Dim state As Integer = shown.SelectedIndex
                   ' Switching the status filter to index 3 and back rebuilds the list; the joined
                   ' text must survive that.
                   shown.SelectedIndex = 3
                   shown.SelectedIndex = state
               End Sub)
        Assert.Equal(whole, TextOf(list, "4930444444"))
    End Sub

    <Fact>
    Public Sub DeletesOneMessage()
        Modem.Tell("store +4930333333 delete me")
        Dim list As ListBox = ReadAll("4930333333")
        ' Only selects the entry; its text is not needed, but the Clear button acts on the
        ' selection.
        TextOf(list, "4930333333")
        Modem.Click(Dialog("objfrmSMS"), "ClearButton")
        Assert.True(Ui.WaitFor(Function() Not list.Items.Contains("4930333333")))
        Assert.DoesNotContain(Modem.State(), Function(l) l.Contains("+4930333333"))
    End Sub

    ''' <summary>A reply goes to the sender's digits behind the prefix setting PHONENOPREFIX ("00").</summary>
    <Fact>
    Public Sub RepliesToAnInternationalSender()
        Modem.Tell("store +491709998877 Call me back")
        Dim list As ListBox = ReadAll("491709998877")
        TextOf(list, "491709998877")
        Ui.Run(Sub() PhoneModem.Part(Of TextBox)(Dialog("objfrmSMS"), "SMSTextTextBox").Text = "On my way")
        Modem.Click(Dialog("objfrmSMS"), "SendButton")
        ' The sender +491709998877 loses its "+": the reply number is "00" followed by the digits,
        ' 00491709998877.
        Assert.Equal("00491709998877", Ui.Run(Function() PhoneModem.Part(Of TextBox)(Dialog("objfrmSendSMS"), "TextBoxPhoneNo").Text))
        Modem.Click(Dialog("objfrmSendSMS"), "OKButton")
        Assert.True(Ui.WaitFor(Function() Modem.State().Contains("sent 00491709998877 1 On my way"), 20000))
    End Sub

End Class
