' The README's example for 003: it plays the shell's RichEd client. It starts RichEdSrv with its own
' window handle, waits until the server registers, sends requests and prints the answers, then closes
' its window and waits for the server to end by itself.
Imports Pronto.Applications.RichEd

Module RichEdPartner

    ''' <summary>
    ''' WithEvents lets IPC_GotMsg receive the server's messages while Main sends its requests.
    ''' </summary>
    Private WithEvents IPC As IPComm

    Sub Main()
        IPC = New IPComm(IntPtr.Zero)
        ' The server gets this side's window handle as its only argument, written as decimal text.
        Dim server As Process = Process.Start(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RichEdSrv.exe"), IPC.Hwnd.ToString)
        ' DoEvents lets queued window messages be handled while waiting, and the 20 ms sleep keeps
        ' the loop from spinning.
        Do Until IPC.PartnerIsAlive
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        ' The returned number identifies the new control in every later request.
        Dim edit As Integer = IPC.SendTextMsg(RichEdMsgs.MESSAGE_CREATECONTROL, "", IPC.Hwnd.ToInt32, 0, 0, 200, 100, 0)
        Console.WriteLine("CREATECONTROL -> " & edit)
        IPC.SendTextMsg(RichEdMsgs.MESSAGE_REPLACE_SEL_TEXT, "Hello world", edit, 0, 0, 0, 0, 0)
        Console.WriteLine("REPLACE_SEL_TEXT ""Hello world""")
        Console.WriteLine("FIND ""world"" -> " & IPC.SendTextMsg(RichEdMsgs.MESSAGE_FIND, "world", edit, 0, -1, 0, 0, 0))
        Console.WriteLine("GETSEL -> " & IPC.SendMsg(RichEdMsgs.MESSAGE_GETSEL, edit, 0))
        Console.WriteLine("GET_TEXT_LENGTH -> " & IPC.SendMsg(RichEdMsgs.MESSAGE_GET_TEXT_LENGTH, edit, 0))
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "RichEdPartner.rtf")
        Console.WriteLine("SAVE_FILE " & file & " -> " & IPC.SendTextMsg(RichEdMsgs.MESSAGE_SAVE_FILE, file, edit, 1, 0, 0, 0, 0))
        Dim edit2 As Integer = IPC.SendTextMsg(RichEdMsgs.MESSAGE_CREATECONTROL, "", IPC.Hwnd.ToInt32, 0, 0, 200, 100, 0)
        ' The second control reads the file the first one saved, so the two GET_TEXT_LENGTH
        ' answers can be compared.
        Console.WriteLine("READ_FILE into control " & edit2 & " -> " & IPC.SendTextMsg(RichEdMsgs.MESSAGE_READ_FILE, file, edit2, 1, 0, 0, 0, 0))
        Console.WriteLine("GET_TEXT_LENGTH of " & edit2 & " -> " & IPC.SendMsg(RichEdMsgs.MESSAGE_GET_TEXT_LENGTH, edit2, 0))
        ' The clock starts before Dispose, so the printed time covers only the server's own
        ' shutdown; CInt rounds it, e.g. 2.6 s prints as 3.
        Dim started As Date = Now
        IPC.Dispose()
        server.WaitForExit()
        Console.WriteLine("partner gone; the server ended after " & CInt((Now - started).TotalSeconds) & " s")
    End Sub

    ''' <summary>
    ''' Only GETSEL replies are printed, with WParam and LParam as the two ends of the selection.
    ''' </summary>
    Private Sub IPC_GotMsg(ByVal MsgID As Short, ByRef msg As Microsoft.WindowsCE.Forms.Message) Handles IPC.GotMsg
        If MsgID = RichEdMsgs.MESSAGE_GETSEL Then Console.WriteLine("  server's GETSEL: " & msg.WParam.ToInt32 & " to " & msg.LParam.ToInt32)
    End Sub

End Module
