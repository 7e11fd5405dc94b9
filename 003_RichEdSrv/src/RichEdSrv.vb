' Runs a host process that carries out rich-edit operations on behalf of a partner window, talking
' with it through an IPComm channel. Main joins the command-line arguments into the partner's
' window handle, builds a RichEdServer, then pumps the thread's message queue so that IPC events
' and timer ticks get dispatched. Each incoming request is routed by message ID to a native
' RichEdCt export, with the target control's handle in WParam or Value1, and the native return
' value goes back through msg.Result or the result argument. A timer polls whether the partner is
' still alive and, once it is not, sets the shared _Exit flag that ends the loop and lets Main
' return.
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms
Imports System.Windows.Forms


Module RichEdSrv

    ''' <summary>
    ''' The three coredll imports form a standard Win32 message pump; GetMessage with a zero window
    ''' handle and a 0..0 filter takes every message for this thread, and returns False when WM_QUIT
    ''' arrives.
    ''' </summary>
    Private Declare Function GetMessage Lib "coredll.dll" (ByRef msg As tagMSG, _
                                                           ByVal hwnd As IntPtr, _
                                                           ByVal wMsgFiltermin As Integer, _
                                                           ByVal wMsgFilermax As Integer) As Boolean
    Private Declare Function TranslateMessage Lib "coredll.dll" (ByRef msg As tagMSG) As Boolean
    Private Declare Function DispatchMessage Lib "coredll.dll" (ByRef msg As tagMSG) As Integer
    Private Structure POINT
        Dim x As Integer
        Dim y As Integer
    End Structure
    ''' <summary>
    ''' Mirrors the native MSG layout field by field so it can be passed ByRef to the coredll calls;
    ''' reordering or retyping fields would corrupt what GetMessage writes.
    ''' </summary>
    Private Structure tagMSG
        Dim hwnd As IntPtr
        Dim message As Integer
        Dim wparam As IntPtr
        Dim lparam As IntPtr
        Dim time As Integer
        Dim point As POINT
    End Structure
    ''' <summary>
    ''' Shared stop flag: set only by the timer tick when the partner is gone, and read by the loop
    ''' in Main before each GetMessage.
    ''' </summary>
    Public _Exit As Boolean = False
    Public Sub Main(ByVal args() As String)
        ' Arguments are joined with no separator, so the partner handle is expected as a single
        ' decimal number; two arguments "12" and "34" would become "1234".
        Dim cmdline As String = ""
        For Each elem As String In args
            cmdline += elem
        Next elem
        ' The server is held only in this local; its WithEvents fields hook the IPC and timer
        ' events, which fire from DispatchMessage in the loop below.
        Dim reds As New RichEdServer(cmdline)
        Dim msg As tagMSG
        Try
            ' AndAlso checks _Exit first, so once a timer tick sets it, the loop stops right after
            ' that dispatch instead of blocking in GetMessage for another message. Any exception
            ' escaping a handler ends the loop and is discarded, so Main returns quietly.
            Do While Not _Exit AndAlso GetMessage(msg, IntPtr.Zero, 0, 0)
                TranslateMessage(msg)
                DispatchMessage(msg)
            Loop
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Bridges IPC requests to the native RichEdCt library: each handler decodes the integer
    ''' arguments, calls the matching export and hands back its return value; it also owns the
    ''' watchdog timer that decides when the process stops.
    ''' </summary>
    Private Class RichEdServer
        Friend WithEvents IPC As Pronto.Applications.RichEd.IPComm
        ''' <summary>
        ''' Watchdog timer; as a Windows Forms timer its Tick is delivered through this thread's
        ''' message loop, so it only fires while Main is pumping.
        ''' </summary>
        Private WithEvents SuizidTimer As System.Windows.Forms.Timer
        Private Declare Function _SetWindowPos Lib "CoreDLL.DLL" _
                          Alias "SetWindowPos" _
                          (ByVal hREdit As IntPtr, _
                           ByVal InsertAfter As Integer, _
                           ByVal x As Integer, _
                           ByVal y As Integer, _
                           ByVal cx As Integer, _
                           ByVal cy As Integer, _
                           ByVal uflags As Integer) As Integer
        ''' <summary>
        ''' The returned handle is sent back as an Int32 in the CREATECONTROL case, and later
        ''' requests name the control by that value.
        ''' </summary>
        Private Declare Function _createRichWindow Lib "RichEdCt.DLL" Alias "createRichWindow" (ByVal hParent As IntPtr, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer) As IntPtr
        Private Declare Function _destroyRichWindow Lib "RichEdCt.DLL" Alias "destroyRichWindow" (ByVal hREdit As IntPtr) As Integer
        Private Declare Function _setsel Lib "RichEdCt" Alias "setsel" (ByVal hREdit As IntPtr, ByVal p1 As Integer, ByVal p2 As Integer) As Integer
        ''' <summary>
        ''' p1 and p2 are filled by reference; the GETSEL handler forwards them in a separate
        ''' message because msg.Result carries only one value.
        ''' </summary>
        Private Declare Function _getsel Lib "RichEdCt" Alias "getsel" (ByVal hREdit As IntPtr, ByRef p1 As Integer, ByRef p2 As Integer) As Integer
        Private Declare Function _get_text_length Lib "RichEdCt" Alias "get_text_length" (ByVal hREdit As IntPtr) As Integer
        Private Declare Function _clear_sel_text Lib "RichEdCt" Alias "clear_sel_text" (ByVal hREdit As IntPtr) As Integer
        Private Declare Function _cut_sel_text Lib "RichEdCt" Alias "cut_sel_text" (ByVal hREdit As IntPtr) As Integer
        Private Declare Function _copy_sel_text Lib "RichEdCt" Alias "copy_sel_text" (ByVal hREdit As IntPtr) As Integer
        Private Declare Function _paste Lib "RichEdCt" Alias "paste" (ByVal hREdit As IntPtr) As Integer
        Private Declare Sub _replace_sel_text Lib "RichEdCt" Alias "replace_sel_text" (ByVal hREdit As IntPtr, ByVal text As String)
        Private Declare Function _find Lib "RichEdCt" Alias "find" (ByVal hREdit As IntPtr, ByVal text As String, ByVal first As Integer, _
                                             ByVal last As Integer, ByVal backwards As Boolean, _
                                             ByVal case_sensitive As Boolean, ByVal whole_words As Boolean) As Integer
        Private Declare Function _save_file Lib "RichEdCt" Alias "save_file" (ByVal hREdit As IntPtr, ByVal fname As String, ByVal RTF As Boolean, ByVal selection As Boolean) As Integer
        Private Declare Function _save_file_ex Lib "RichEdCt" Alias "save_file_ex" (ByVal hREdit As IntPtr, ByVal fname As String, ByVal rtf_params As Integer, ByVal selection As Boolean) As Integer
        Private Declare Function _read_file Lib "RichEdCt" Alias "read_file" (ByVal hREdit As IntPtr, ByVal fname As String, ByVal RTF As Boolean, ByVal insert As Boolean) As Integer
        Private Declare Function _read_file_ex Lib "RichEdCt" Alias "read_file_ex" (ByVal hREdit As IntPtr, ByVal fname As String, ByVal rtf_params As Integer, ByVal insert As Boolean) As Integer
        Private Declare Function _set_limit_text Lib "RichEdCt" Alias "set_limit_text" (ByVal hREdit As IntPtr, ByVal limit As Integer) As Integer
        Private Declare Function _set_cfmt_ex Lib "RichEdCt" Alias "set_charformat_ex" (ByVal hREdit As IntPtr, ByVal effects As Integer, ByVal mask As Integer, ByVal size As Integer, ByVal offset As Integer, ByVal font As String, ByVal area As Integer) As Integer
        Private Declare Function _find_word_start Lib "RichEdCt" Alias "find_word_start" (ByVal hREdit As IntPtr, ByVal pos As Integer, ByVal left As Boolean, ByVal stop_at_changes As Boolean) As Integer
        ''' <summary>
        ''' The callback is marshalled as a function pointer; passing Nothing sends a null pointer,
        ''' which happens when Value4 of the request is zero.
        ''' </summary>
        Private Declare Function _find_sentence_start Lib "RichEdCt" Alias "find_sentence_start" (ByVal hREdit As IntPtr, ByVal pos As Integer, ByVal left As Boolean, ByVal comp_func As fnIsSentenceEnd) As Integer
        ''' <summary>
        ''' Returns a pointer into a native buffer rather than a string; the caller copies the
        ''' characters out before calling _FlushBuffer.
        ''' </summary>
        Private Declare Function _getseltext_b Lib "RichEdCt" Alias "getseltext_b" (ByVal hREdit As IntPtr) As IntPtr
        Private Declare Sub _FlushBuffer Lib "RichEdCt" Alias "FlushBuffer" ()
        Private Declare Sub _init Lib "RichEdCt" Alias "init" ()
        Private Declare Sub _terminate Lib "RichEdCt" Alias "terminate" ()
        Private Declare Function _get_instance_cnt Lib "RichEdCT" Alias "get_instance_cnt" () As Integer
        Private Declare Function _linelength Lib "RichEdCt" Alias "linelength" (ByVal hREdit As IntPtr, ByVal Pos As Integer) As Integer
        Private Declare Function _firstcharinline Lib "RichEdCt" Alias "firstcharinline" (ByVal hREdit As IntPtr, ByVal line As Integer) As Integer
        Private Declare Function _linefromchar Lib "RichEdCt" Alias "linefromchar" (ByVal hREdit As IntPtr, ByVal pos As Integer) As Integer


        ''' <summary>
        ''' Parses the command line as the partner's window handle; an empty or non-numeric value
        ''' yields 0, in which case the IPC object is still built around IntPtr.Zero but Register is
        ''' skipped. Example: "65540" gives handle 65540.
        ''' </summary>
        Public Sub New(ByVal cmdline As String)

            Dim hwnd As Integer = 0
            Try
                hwnd = Integer.Parse(cmdline)
            Catch x As Exception
                hwnd = 0
            End Try

            IPC = New Pronto.Applications.RichEd.IPComm(New IntPtr(hwnd))

            If hwnd <> 0 Then
                IPC.Register()
            End If

            ' The first liveness check comes 5 seconds after start; each successful check shortens
            ' the interval to 2 seconds.
            SuizidTimer = New Timer
            SuizidTimer.Interval = 5000
            SuizidTimer.Enabled = True
        End Sub

        'Handle Messages
        Private Sub IPC_GotMsg(ByVal MsgID As Short, ByRef msg As Microsoft.WindowsCE.Forms.Message) Handles IPC.GotMsg

            ' Handles requests that carry no text: WParam holds the rich edit handle, LParam an
            ' optional integer argument, and the native return value is written to msg.Result for
            ' the sender.
            Select Case MsgID
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_GOT_FOCUS
                    ' InsertAfter -1 is HWND_TOPMOST and flags 1 Or 2 are SWP_NOSIZE and
                    ' SWP_NOMOVE, so the 50, 50, 200, 200 values are ignored and the window is
                    ' only raised to the topmost z-order.
                    _SetWindowPos(msg.WParam, -1, 50, 50, 200, 200, &H1 Or &H2)
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_DESTROYCONTROL
                    msg.Result = New IntPtr(_destroyRichWindow(msg.WParam))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_GETSEL
                    Dim p1, p2 As Integer
                    msg.Result = New IntPtr(_getsel(msg.WParam, p1, p2))
                    ' The native return code goes back in msg.Result, while the two selection
                    ' positions follow in their own message with the same ID.
                    IPC.SendMsg(Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_GETSEL, p1, p2)
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_GET_TEXT_LENGTH
                    msg.Result = New IntPtr(_get_text_length(msg.WParam))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_CLEAR_SEL_TEXT
                    msg.Result = New IntPtr(_clear_sel_text(msg.WParam))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_CUT_SEL_TEXT
                    msg.Result = New IntPtr(_cut_sel_text(msg.WParam))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_COPY_SEL_TEXT
                    msg.Result = New IntPtr(_copy_sel_text(msg.WParam))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_PASTE
                    msg.Result = New IntPtr(_paste(msg.WParam))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_SET_LIMIT_TEXT
                    msg.Result = New IntPtr(_set_limit_text(msg.WParam, msg.LParam.ToInt32))

                ' LParam gives the number of characters to copy from the native buffer; a zero
                ' pointer leaves the reply empty, and any failure while copying also yields an
                ' empty string.
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_GETSEL_TEXT_UNICODE
                    Dim strg As String = ""

                    Try
                        Dim ptr As IntPtr = _getseltext_b(msg.WParam)
                        If ptr.ToInt32 <> 0 Then
                            strg = System.Runtime.InteropServices.Marshal.PtrToStringUni(ptr, msg.LParam.ToInt32)
                            ' Removes embedded NUL characters from the reply while keeping its
                            ' length; "a", NUL, "b" becomes "a b".
                            strg = strg.Replace(Chr(0), " "c)
                        End If
                        ' The buffer is flushed after its contents were copied, and also when the
                        ' pointer was zero; an exception thrown before this line skips the flush.
                        _FlushBuffer()
                    Catch ex As Exception
                        strg = ""
                    End Try
                    ' Comparing a string with Nothing using = treats Nothing as an empty string,
                    ' so this ensures a non-null String is sent.
                    If strg = Nothing Then strg = ""
                    ' The text is returned as a separate text message rather than in msg.Result;
                    ' the six numeric fields are unused and sent as zero.
                    IPC.SendTextMsg(Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_GETSEL_TEXT_UNICODE, strg, 0, 0, 0, 0, 0, 0)
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_INIT
                    _init()
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_TERMINATE
                    _terminate()
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_GET_INSTANCE_CNT
                    msg.Result = New IntPtr(_get_instance_cnt())
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_LINE_LENGTH
                    msg.Result = New IntPtr(_linelength(msg.WParam, msg.LParam.ToInt32))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_FIRSTCHARINLINE
                    msg.Result = New IntPtr(_firstcharinline(msg.WParam, msg.LParam.ToInt32))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_LINEFROMCHAR
                    msg.Result = New IntPtr(_linefromchar(msg.WParam, msg.LParam.ToInt32))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_GETFREERAM
                    msg.Result = New IntPtr(GetFreeRamKb())
            End Select
        End Sub

        ''' <summary>
        ''' Handles requests that carry a string: Value1 is the rich edit handle (the parent for
        ''' CREATECONTROL), Value2 to Value6 are the call's integer arguments, any nonzero value
        ''' counts as True for Boolean parameters, and the native return value is written to result.
        ''' </summary>
        Private Sub IPC_GotTextMessage(ByVal MsgID As Short, ByVal Text As String, ByVal Value1 As Integer, ByVal Value2 As Integer, ByVal Value3 As Integer, ByVal Value4 As Integer, ByVal Value5 As Integer, ByVal Value6 As Integer, ByRef result As Integer) Handles IPC.GotTextMsg
            Select Case MsgID
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_CREATECONTROL
                    ' Value2 to Value5 give left, top, width and height; the returned handle is
                    ' truncated to an Int32 to fit result.
                    result = _createRichWindow(New IntPtr(Value1), Value2, Value3, Value4, Value5).ToInt32
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_SETSEL
                    result = _setsel(New IntPtr(Value1), Value2, Value3)
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_FIND
                    ' Text is the search string, Value2 and Value3 bound the range, and Value4 to
                    ' Value6 select backwards, case-sensitive and whole-word search.
                    result = _find(New IntPtr(Value1), Text, Value2, Value3, (Value4 <> 0), (Value5 <> 0), (Value6 <> 0))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_SAVE_FILE
                    result = _save_file(New IntPtr(Value1), Text, (Value2 <> 0), (Value3 <> 0))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_SAVE_FILE_EX
                    result = _save_file_ex(New IntPtr(Value1), Text, Value2, (Value3 <> 0))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_READ_FILE
                    result = _read_file(New IntPtr(Value1), Text, (Value2 <> 0), (Value3 <> 0))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_READ_FILE_EX
                    result = _read_file_ex(New IntPtr(Value1), Text, Value2, (Value3 <> 0))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_FIND_WORD_START
                    result = _find_word_start(New IntPtr(Value1), Value2, (Value3 <> 0), (Value4 <> 0))
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_FIND_SENTENCE_START
                    ' When Value4 is nonzero the native search is given IsSentenceEnd, which can
                    ' call back to the partner during the search; otherwise no callback is passed.
                    If (Value4 <> 0) Then
                        result = _find_sentence_start(New IntPtr(Value1), Value2, (Value3 <> 0), AddressOf IsSentenceEnd)
                    Else
                        result = _find_sentence_start(New IntPtr(Value1), Value2, (Value3 <> 0), Nothing)
                    End If
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_REPLACE_SEL_TEXT
                    ' The native call returns nothing, so result stays as the sender supplied it.
                    _replace_sel_text(New IntPtr(Value1), Text)
                Case Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_SET_CHARFORMAT_EX
                    ' Argument order is Value2 effects, Value3 mask, Value4 size, Value5 offset,
                    ' Text the font name, Value6 area.
                    result = _set_cfmt_ex(New IntPtr(Value1), Value2, Value3, Value4, Value5, Text, Value6)
            End Select
        End Sub

        ''' <summary>
        ''' Sends the word to the partner under the FIND_SENTENCE_START ID and returns whatever
        ''' integer the partner answers, so the partner decides what ends a sentence. It runs while
        ''' the native search is still in progress.
        ''' </summary>
        Private Function IsSentenceEnd(ByVal word As String) As Integer
            Return IPC.SendTextMsg(Pronto.Applications.RichEd.RichEdMsgs.MESSAGE_FIND_SENTENCE_START, word, 0, 0, 0, 0, 0, 0)
        End Function

        ''' <summary>
        ''' Example: 12000 KB free physical and 30000 KB free virtual gives 12000. Convert.ToInt32
        ''' throws OverflowException if the minimum exceeds the Int32 range.
        ''' </summary>
        Private Function GetFreeRamKb() As Integer
            Dim vfree, vtotal, pfree, ptotal As Long
            Pronto.Tools.Memory.PhysicalRam(ptotal, pfree)
            Pronto.Tools.Memory.VirtualRam(vtotal, vfree)
            ' Both give the total and then the free memory, in KB. The smaller of physical and
            ' virtual free memory is reported.
            Return System.Convert.ToInt32(System.Math.Min(pfree, vfree))
        End Function

        ''' <summary>
        ''' Signature find_sentence_start expects for its callback; IsSentenceEnd must keep matching
        ''' it.
        ''' </summary>
        Private Delegate Function fnIsSentenceEnd(ByVal word As String) As Integer

        ''' <summary>
        ''' Each tick asks the partner whether it is still alive; once it is not, the timer stops
        ''' and _Exit makes the loop in Main end right after this dispatch.
        ''' </summary>
        Private Sub SuizidTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles SuizidTimer.Tick

            If Not IPC.PartnerIsAlive() Then
                _Exit = True
                SuizidTimer.Enabled = False
            Else
                SuizidTimer.Interval = 2000
            End If
        End Sub
    End Class

End Module
