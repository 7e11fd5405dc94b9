' Starts RichEdSrv.exe as its own process, passing it the handle of an IPComm window that is
' created on the interface thread, and waits until that window reports a live partner. Every
' request goes through Msg (plain integers) or Text (a string plus up to six integers), and both
' call Start first, so all tests of the class share one server. The server's answers come back
' through the window's handlers: GotMsg writes the selection range into Sel, and GotTextMsg runs
' Answer, which stores the selected text in SelText. The tests read Sel and SelText right after
' the request returns.
Imports Pronto.Applications.RichEd
Imports M = Pronto.Applications.RichEd.RichEdMsgs

''' <summary>
''' RichEdSrv runs as its own process, as the shell starts it; the test plays the shell's RichEd
''' client: its IPComm window lives on the interface thread and is the server's partner.
''' </summary>
Public Class RichEdSrvTests

    ''' <summary>
    ''' The test's own window, Nothing until Start has run; it is created and used only inside
    ''' Ui.Run.
    ''' </summary>
    Private Shared IPC As IPComm
    ''' <summary>
    ''' "first-last" from the last GotMsg, for example "16-16" for a caret at 16.
    ''' </summary>
    Private Shared Sel As String
    Private Shared SelText As String

    Private Shared Function StartServer(ByVal partner As IPComm) As Process
        ' The window handle is the server's only command-line argument; the exe is looked for
        ' beside the test assembly.
        Dim server As Process = Process.Start(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RichEdSrv.exe"), partner.Hwnd.ToString)
        ' Fails the test at once if the server never registers, instead of letting later requests
        ' fail without a clear cause.
        Assert.True(Ui.WaitFor(Function() partner.PartnerIsAlive), "the server registers")
        Return server
    End Function

    ''' <summary>One server for the tests of this class, started at the first request.</summary>
    Private Shared Sub Start()
        ' Later calls return here, so only the first request of the class starts a server.
        If IPC IsNot Nothing Then Return
        Ui.Run(Sub()
                   IPC = New IPComm(IntPtr.Zero)
                   ' The message id is ignored, so any GotMsg overwrites Sel: WParam 13 and LParam
                   ' 18 give "13-18".
                   AddHandler IPC.GotMsg, Sub(ByVal i As Short, ByRef m As Microsoft.WindowsCE.Forms.Message) Sel = m.WParam.ToInt32 & "-" & m.LParam.ToInt32
                   AddHandler IPC.GotTextMsg, AddressOf Answer
               End Sub)
        ' Started only after both handlers are attached, so no early answer is lost.
        Dim server As Process = StartServer(IPC)
        ' The shared server is never stopped by a test, so it is killed when the test domain
        ' unloads.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() server.Kill()
    End Sub

    Private Shared Function Msg(ByVal id As Short, ByVal w As Integer, ByVal l As Integer) As Integer
        Start()
        Return Ui.Run(Function() IPC.SendMsg(id, w, l))
    End Function

    Private Shared Function Text(ByVal id As Short, ByVal s As String, ByVal v1 As Integer, Optional ByVal v2 As Integer = 0, Optional ByVal v3 As Integer = 0, Optional ByVal v4 As Integer = 0, Optional ByVal v5 As Integer = 0, Optional ByVal v6 As Integer = 0) As Integer
        Start()
        Return Ui.Run(Function() IPC.SendTextMsg(id, s, v1, v2, v3, v4, v5, v6))
    End Function

    ''' <summary>The partner's side: the selected text comes back as a text message, and the question
    ''' whether a word ends a sentence is answered (not after "Dr.").</summary>
    Private Shared Sub Answer(ByVal id As Short, ByVal s As String, ByVal v1 As Integer, ByVal v2 As Integer, ByVal v3 As Integer, ByVal v4 As Integer, ByVal v5 As Integer, ByVal v6 As Integer, ByRef result As Integer)
        If id = M.MESSAGE_GETSEL_TEXT_UNICODE Then SelText = s
        ' Returning 0 for "Dr." tells the server that this word ends no sentence; every other word
        ' returns 1.
        If id = M.MESSAGE_FIND_SENTENCE_START Then result = If(s = "Dr.", 0, 1)
    End Sub

    Private Shared Function NewControl(ByVal s As String) As Integer
        ' The result is the new control's handle, which later requests pass as their first
        ' integer.
        Dim edit As Integer = Text(M.MESSAGE_CREATECONTROL, "", 0, 0, 0, 200, 100)
        Text(M.MESSAGE_REPLACE_SEL_TEXT, s, edit)
        Return edit
    End Function

    Private Shared Function Selected(ByVal edit As Integer, ByVal first As Integer, ByVal last As Integer) As String
        Text(M.MESSAGE_SETSEL, "", edit, first, last)
        ' The length asked for is last - first; the text itself arrives through Answer and lands
        ' in SelText.
        Msg(M.MESSAGE_GETSEL_TEXT_UNICODE, edit, last - first)
        Return SelText
    End Function

    <Fact>
    Public Sub EditsTheTextOfAControl()
        Dim edit As Integer = NewControl("Hello world")
        Assert.Equal(11, Msg(M.MESSAGE_GET_TEXT_LENGTH, edit, 0))
        Assert.Equal("Hello", Selected(edit, 0, 5))
        ' Copies "Hello" (0-5); pasting at 11 gives "Hello worldHello" with the caret at 16.
        Msg(M.MESSAGE_COPY_SEL_TEXT, edit, 0)
        Text(M.MESSAGE_SETSEL, "", edit, 11, 11)
        Msg(M.MESSAGE_PASTE, edit, 0)
        Msg(M.MESSAGE_GETSEL, edit, 0)
        Assert.Equal("16-16", Sel)
        Text(M.MESSAGE_SETSEL, "", edit, 0, 6)
        ' Cuts "Hello " (0-6), which leaves the 10 characters "worldHello".
        Msg(M.MESSAGE_CUT_SEL_TEXT, edit, 0)
        Assert.Equal("worldHello", Selected(edit, 0, 10))
        Msg(M.MESSAGE_SET_LIMIT_TEXT, edit, 12)
        ' Inserting 13 characters into 10 stops at the limit of 12.
        Text(M.MESSAGE_REPLACE_SEL_TEXT, "a longer text", edit)
        Assert.Equal(12, Msg(M.MESSAGE_GET_TEXT_LENGTH, edit, 0))
        ' An end of -1 selects to the end of the text.
        Text(M.MESSAGE_SETSEL, "", edit, 0, -1)
        Msg(M.MESSAGE_CLEAR_SEL_TEXT, edit, 0)
        Assert.Equal(0, Msg(M.MESSAGE_GET_TEXT_LENGTH, edit, 0))
    End Sub

    <Fact>
    Public Sub FindsAndSelectsText()
        Dim edit As Integer = NewControl("Hello world, hello World")
        ' With every flag clear, case is ignored: "WORLD" is found at 6.
        Assert.Equal(6, Text(M.MESSAGE_FIND, "WORLD", edit, 0, -1, 0, 0, 0))
        Assert.Equal(19, Text(M.MESSAGE_FIND, "World", edit, 0, -1, 0, 1, 0))
        Assert.Equal(13, Text(M.MESSAGE_FIND, "hello", edit, 0, -1, 1, 0, 1))
        ' FIND also selects its match: 13 to 18 is the five letters of "hello".
        Msg(M.MESSAGE_GETSEL, edit, 0)
        Assert.Equal("13-18", Sel)
        ' -1 means no match; "worl" occurs inside "world", yet with the last flag set it is not
        ' found.
        Assert.Equal(-1, Text(M.MESSAGE_FIND, "worl", edit, 0, -1, 0, 0, 1))
    End Sub

    <Fact>
    Public Sub SavesAndReadsFiles()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "RichEdSrvTests.rtf")
        Dim edit As Integer = NewControl("{Grüße}" & vbCrLf & "line 2")
        Assert.Equal(1, Text(M.MESSAGE_SAVE_FILE, file, edit, 1, 0))
        Dim copy As Integer = NewControl("old")
        Assert.Equal(1, Text(M.MESSAGE_READ_FILE, file, copy, 1, 0))
        ' The CR LF of the source comes back as a single CR, so the 15 characters read back as 14.
        Assert.Equal("{Grüße}" & vbCr & "line 2", Selected(copy, 0, 14))
        Text(M.MESSAGE_SETSEL, "", edit, 0, 7)
        Assert.Equal(1, Text(M.MESSAGE_SAVE_FILE_EX, file, edit, 1, 1))
        ' The selection 0-7 is written with nothing added around it.
        Assert.Equal("{Grüße}", IO.File.ReadAllText(file))
        Text(M.MESSAGE_SETSEL, "", copy, 14, 14)
        Assert.Equal(1, Text(M.MESSAGE_READ_FILE_EX, file, copy, 1, 1))
        ' Reading at the end of copy's 14 characters adds the 7 of "{Grüße}", giving 21.
        Assert.Equal(21, Msg(M.MESSAGE_GET_TEXT_LENGTH, copy, 0))
        Assert.Equal(0, Text(M.MESSAGE_READ_FILE, "/nonexistent/a.rtf", copy, 1, 0))
    End Sub

    <Fact>
    Public Sub AnswersLineWordAndSentenceQueries()
        Dim edit As Integer = NewControl("ab" & vbCrLf & "Dr. Who came. He left.")
        Assert.Equal(1, Msg(M.MESSAGE_LINEFROMCHAR, edit, 4))
        Assert.Equal(3, Msg(M.MESSAGE_FIRSTCHARINLINE, edit, 1))
        Assert.Equal(22, Msg(M.MESSAGE_LINE_LENGTH, edit, 4))
        ' Char 9 is inside "Who" (7-9); the second integer set to 1 gives that word's start, 0
        ' gives the next word, "came" at 11.
        Assert.Equal(7, Text(M.MESSAGE_FIND_WORD_START, "", edit, 9, 1, 0))
        Assert.Equal(11, Text(M.MESSAGE_FIND_WORD_START, "", edit, 9, 0, 0))
        Assert.Equal(7, Text(M.MESSAGE_FIND_SENTENCE_START, "", edit, 12, 1, 0))
        ' Char 12 is inside "came"; with the last integer set, Answer's reply that "Dr." ends no
        ' sentence moves the start back to 3 instead of 7.
        Assert.Equal(3, Text(M.MESSAGE_FIND_SENTENCE_START, "", edit, 12, 1, 1))
        ' "He" at 17 is where the next sentence starts.
        Assert.Equal(17, Text(M.MESSAGE_FIND_SENTENCE_START, "", edit, 12, 0, 1))
        Assert.Equal(1, Text(M.MESSAGE_SET_CHARFORMAT_EX, "Tahoma", edit, 1, 1, 10, 0, 0))
    End Sub

    <Fact>
    Public Sub CountsAndDestroysControls()
        Dim count As Integer = Msg(M.MESSAGE_GET_INSTANCE_CNT, 0, 0)
        Dim edit As Integer = NewControl("x")
        Assert.Equal(count + 1, Msg(M.MESSAGE_GET_INSTANCE_CNT, 0, 0))
        Assert.Equal(1, Msg(M.MESSAGE_DESTROYCONTROL, edit, 0))
        Assert.Equal(count, Msg(M.MESSAGE_GET_INSTANCE_CNT, 0, 0))
        Dim free As Long = Pronto.Tools.Memory.FreeRamInKb()
        ' The server and this process read free memory at different times, so the values are
        ' allowed to differ by 65536 KB.
        Assert.InRange(Msg(M.MESSAGE_GETFREERAM, 0, 0), free - 65536, free + 65536)
    End Sub

    <Fact>
    Public Sub RequestWithABadWindowHandleFails()
        ' 12345 is no control the server made: queries return -1 and DESTROYCONTROL returns 0.
        Assert.Equal(-1, Msg(M.MESSAGE_GET_TEXT_LENGTH, 12345, 0))
        Assert.Equal(-1, Text(M.MESSAGE_FIND, "x", 12345, 0, -1))
        Assert.Equal(0, Msg(M.MESSAGE_DESTROYCONTROL, 12345, 0))
    End Sub

    <Fact>
    Public Sub EndsWhenThePartnerIsGone()
        ' Uses its own window and server, so the shared one keeps running.
        Dim partner As IPComm = Ui.Run(Function() New IPComm(IntPtr.Zero))
        Dim server As Process = StartServer(partner)
        Ui.Run(Sub() partner.Dispose())
        ' WaitForExit returns False after 10 s, which would fail the test if the server outlives
        ' its partner.
        Assert.True(server.WaitForExit(10000))
    End Sub

End Class
