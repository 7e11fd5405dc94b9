Imports DirectMailClient

''' <summary>
''' MailAgent.exe &lt;client window&gt; &lt;mode&gt; &lt;operation&gt; &lt;account&gt; &lt;message ID&gt;
''' &lt;part or second mailbox&gt; &lt;mailbox&gt;: does one operation for the client that started it
''' ("0" stands for an empty value) and returns 0, or the eMailClientErrors value of why it could
''' not start.
''' </summary>
Module modMain
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 7 Then Return eMailClientErrors.UNKNOWN_ERROR
        util.RegisterCustomWindowsMessages()
        Dim oClient As Client
        Dim eCannotStart As eMailClientErrors = eMailClientErrors.UNKNOWN_ERROR
        Try
            Dim hWnd As New IntPtr(CInt(args(0)))
            Select Case CInt(args(1))
                Case Client.MailOperationMode.POP
                    eCannotStart = eMailClientErrors.CANNOT_START_POP_OPERATION
                    oClient = New PopClient(hWnd)
                Case Client.MailOperationMode.IMAP
                    eCannotStart = eMailClientErrors.CANNOT_START_IMAP_OPERATION
                    oClient = New ProntoImapClient(hWnd)
                Case Client.MailOperationMode.SMTP
                    oClient = New SmtpClient(hWnd)
                Case Client.MailOperationMode.LOCAL
                    oClient = New LocalClient(hWnd)
                Case Else
                    Return eCannotStart
            End Select
            If Not oClient.SetAccount(args(3)) Then Return eCannotStart
            If Not oClient.SetAdditionalParameters(args(2), args(4), args(5), args(6)) Then Return eCannotStart
            oClient.Work()
            oClient.WaitUntilQueueIsRead()
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return eCannotStart
        End Try
        Return eMailClientErrors.NoError
    End Function
End Module
