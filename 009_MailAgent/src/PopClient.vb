' Downloads the messages of one POP3 account, writing each to an .eml file in the Inbox folder and
' posting connection, progress, error and completion window messages to the client window handle.
' SetAccount must run before Work: it loads the account and its saved list of messages left on the
' server, which ReceiveMessage checks to skip duplicates and adds to as it downloads. Work runs
' ReceiveMessages, which connects, walks the message numbers, retries a message line by line when
' the in-memory attempt runs out of memory, saves the list, disconnects and reports completion. In
' line-by-line mode the body reaches the file through the OnTransfer handler, which shares the
' open stream and the mode flags with ReceiveMessage. Each stored message is also described by an
' XML-serialized record sent to a point-to-point queue.
Option Strict On
Imports DirectMailClient
Imports DirectMailClient.util

Imports System.Xml.Serialization
Imports System.Net
Imports Microsoft.WindowsCE.Forms

<CLSCompliant(False)> _
Public Class PopClient
    Inherits MailAgent.Client

    Private strContentTypeFieldName As String = "Content-Type"

    ''' <summary>
    ''' Declared WithEvents so that oPop_OnTransfer receives this component's OnTransfer events.
    ''' </summary>
    Private WithEvents oPop As nsoftware.IPWorks.Pop

    ''' <summary>
    ''' Loaded in SetAccount and written back to XML at the end of ReceiveMessages, but only for
    ''' accounts that leave messages on the server.
    ''' </summary>
    Private oHandlerMessagesLeftOnServer As clsListOfMessagesLeftOnServer
    ''' <summary>
    ''' These flags are shared between ReceiveMessage and oPop_OnTransfer and are set again for each
    ''' message, so the handler acts on the message currently being retrieved.
    ''' </summary>
    Private bHeadersOnly As Boolean = False
    Private bLineByLine As Boolean = False
    Private bHasAttachments As Boolean = False
    ''' <summary>
    ''' Opened by ReceiveMessage for the current .eml file and also written by oPop_OnTransfer while
    ''' Retrieve runs in line-by-line mode.
    ''' </summary>
    Private stream As IO.StreamWriter = Nothing

    ''' <summary>
    ''' The list path is the root directory, this prefix, the account UID and ".xml", built the same
    ''' way in SetAccount and ReceiveMessages.
    ''' </summary>
    Private Const sXMLFileStartName As String = "LstOfMsgsLeftOnSrvrFor_"

    Public Sub New(ByVal clWnd As IntPtr)
        MyBase.New(Client.MailOperationMode.POP, clWnd)
        oPop = New nsoftware.IPWorks.Pop(sCode)
    End Sub

    Public Overrides Sub Work()
        ReceiveMessages()
    End Sub

    ''' <summary>
    ''' Returns False when the settings file does not load or no account matches the address. A list
    ''' file that is missing or unreadable gives an empty list instead of a failure.
    ''' </summary>
    Public Overrides Function SetAccount(ByVal sAccountEmalAddress As String) As Boolean

        oSettings = DirectMailClient.Email.Tools.Settings.FromFile(sAccountsData)
        If oSettings Is Nothing Then Return False

        oAcc = oSettings.Accounts.ReturnAccountBasedOnEmailAddress(sAccountEmalAddress)
        If oAcc Is Nothing Then Return False

        Dim sMessagesLeftFilePath As String = DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath & _
                sXMLFileStartName & oAcc.sAccountUID & ".xml"

        oHandlerMessagesLeftOnServer = clsListOfMessagesLeftOnServer.ReturnMessagesListFromFile(sMessagesLeftFilePath)
        If oHandlerMessagesLeftOnServer Is Nothing Then oHandlerMessagesLeftOnServer = New clsListOfMessagesLeftOnServer()

        Return True

    End Function

    ''' <summary>
    ''' Accepts and ignores all four parameters and always succeeds.
    ''' </summary>
    Public Overrides Function SetAdditionalParameters(ByVal param1 As String, ByVal param2 As String, _
                                                      ByVal param3 As String, ByVal param4 As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Polls every 300 ms with no timeout, so it blocks for as long as the component stays busy.
    ''' </summary>
    Private Sub WaitPop3Idle()
        While oPop.Idle = False
            Threading.Thread.Sleep(300)
        End While
    End Sub

    ''' <summary>
    ''' Any exception, from name resolution, from CInt on a non-numeric port or from the login, is
    ''' logged and ends in a POPconnectionEr window message and False.
    ''' </summary>
    Private Function Connect(ByVal oMailAccount As DirectMailClient.Email.Tools.Account) As Boolean
        Try
            WaitPop3Idle()
            If oPop.Connected Then Disconnect()

            ' Uses the first resolved address; an empty address list throws and takes the error
            ' path.
            oPop.MailServer = Dns.GetHostEntry(oMailAccount.oPOPSettings.sPOPAddr).AddressList(0).ToString
            oPop.MailPort = CInt(oMailAccount.oPOPSettings.sPOPPort)

            oPop.User = oMailAccount.oPOPSettings.sPOPUser
            oPop.Password = oMailAccount.oPOPSettings.sPOPPass

            oPop.AuthMechanism = nsoftware.IPWorks.PopAuthMechanisms.amNormal

            oPop.Connect()
            ' wParam carries the message count and lParam the total mailbox size.
            MessageWindow.PostMessage(Message.Create(clientWnd, util.UWM_MA_POP_SERVER_CONNECTED, New IntPtr(oPop.MessageCount), New IntPtr(oPop.TotalSize)))
            Return True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
        End Try
        MessageWindow.PostMessage(Message.Create(clientWnd, util.UWM_MA_POP_ERROR, New IntPtr(eMailClientErrors.POPconnectionEr), System.IntPtr.Zero))
        Return False
    End Function

    ''' <summary>
    ''' Returns False only when waiting or disconnecting throws.
    ''' </summary>
    Private Function Disconnect() As Boolean
        Try
            WaitPop3Idle()
            If oPop.Connected Then oPop.Disconnect()
            Return True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
        End Try
        Return False
    End Function

    Sub ReceiveMessages()
        Dim count As Integer = 0
        Dim CountReceivdMessages As Integer = 0

        If Connect(oAcc) = False Then
            Return
        End If

        Dim errMsg As eMailClientErrors = eMailClientErrors.NoError
        If oPop.MessageCount > 0 Then
            count = oPop.MessageCount
            Dim isAlreadyReceived As Boolean = False
            Dim ec As eMailClientErrors = eMailClientErrors.NoError
            ' POP message numbers start at 1. Progress is posted before each message, for example
            ' (3, 10) for the third of ten.
            For i As Integer = 1 To count
                MessageWindow.PostMessage(Message.Create(clientWnd, util.UWM_MA_POP_DOWNLOAD_PROGRESS, _
                                                     New IntPtr(i), New IntPtr(count)))

                isAlreadyReceived = False
                ec = ReceiveMessage(i, isAlreadyReceived, False)
                ' Only an OutOfMemoryException in ReceiveMessage yields this code; the retry
                ' streams the body through oPop_OnTransfer instead of holding it in memory.
                If ec = eMailClientErrors.MsgTooBigLineByLineModeSuggested Then
                    ec = ReceiveMessage(i, isAlreadyReceived, True)
                End If

                ' Messages skipped as already received succeed but are not counted. errMsg keeps
                ' the last failing code, and a later success does not clear it.
                If ec = eMailClientErrors.NoError Then
                    If isAlreadyReceived = False Then CountReceivdMessages += 1
                Else
                    errMsg = ec
                End If
            Next
        Else
            ' With an empty mailbox the list is cleared, so the saved file ends up empty.
            oHandlerMessagesLeftOnServer.CurrentMessagesList.Clear()
        End If

        If oAcc.oPOPSettings.bLeaveReceivedMessagesOnTheServer = True Then
            If Not oHandlerMessagesLeftOnServer Is Nothing Then
                Dim sMessagesLeftFilePath As String = DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath & _
                    sXMLFileStartName & oAcc.sAccountUID & ".xml"

                ' A failed save is reported as ReceiveMessageError even when every message
                ' downloaded.
                If oHandlerMessagesLeftOnServer.SaveMessagesList(sMessagesLeftFilePath) = False Then
                    errMsg = eMailClientErrors.ReceiveMessageError
                End If
            End If
        End If

        ' lParam carries the number of newly stored messages, so with ten messages, two failing
        ' and three already received, it is 5.
        If errMsg <> eMailClientErrors.NoError Then MessageWindow.PostMessage(Message.Create(clientWnd, util.UWM_MA_POP_ERROR, New IntPtr(errMsg), New IntPtr(CountReceivdMessages)))

        Disconnect()

        ' SendMessage waits for the window to process the message, unlike the PostMessage calls
        ' above.
        MessageWindow.SendMessage(Message.Create(clientWnd, util.UWM_MA_POP_DOWNLOAD_COMPLETE, New IntPtr(CountReceivdMessages), System.IntPtr.Zero))

    End Sub

    ''' <summary>
    ''' Matches on the decoded, trimmed subject, the date and the UID, the same values
    ''' AddToListOfMessagesLeftOnServer records.
    ''' </summary>
    Private Function CheckEmailAlreadyReceived() As Boolean
        Return oHandlerMessagesLeftOnServer.EmailIsAlreadyReceived(Evvelio.Util.Tools.DecodeText(oPop.MessageSubject).Trim, oPop.MessageDate, oPop.MessageUID)
    End Function

    ''' <summary>
    ''' Appends at the end of the list; ReceiveMessage's cleanup relies on that when it removes the
    ''' last entry.
    ''' </summary>
    Private Function AddToListOfMessagesLeftOnServer() As Boolean
        Try
            Dim oCurrentMessage As New clsDataForAMessageLeftOnServer
            oCurrentMessage.sMessageSubject = Evvelio.Util.Tools.DecodeText(oPop.MessageSubject).Trim
            oCurrentMessage.sMessageDate = oPop.MessageDate.ToString
            oCurrentMessage.sMessageUID = oPop.MessageUID

            oHandlerMessagesLeftOnServer.CurrentMessagesList.Add(oCurrentMessage)
            Return True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fetches headers first to get the UID for the file name and the duplicate check, then writes
    ''' headers and, unless the size check fails, the body to the .eml file. bAlreadyReceived is set
    ''' only when the message is skipped as a duplicate.
    ''' </summary>
    Private Function ReceiveMessage(ByVal iMessageNumber As Integer, ByRef bAlreadyReceived As Boolean, ByVal bLineByLineMode As Boolean) As util.eMailClientErrors
        Dim sDownloadedFileName As String = ""
        Dim sDownloadedFilePath As String = ""
        bLineByLine = bLineByLineMode
        Me.bHasAttachments = False
        Dim errorType As util.eMailClientErrors = util.eMailClientErrors.NoError
        Dim bAddedToList As Boolean = False

        Try
            oPop.MaxLines = 0
            oPop.MessageNumber = iMessageNumber

            oPop.LocalFile = ""
            oPop.RetrieveHeaders()

            ' A UID that converts to nothing gives just ".eml", which the next check rejects.
            sDownloadedFileName = util.ConvertStringToValidFileName(oPop.MessageUID) & ".eml"

            If sDownloadedFileName = ".eml" OrElse String.IsNullOrEmpty(oPop.MessageUID) = True Then
                Return util.eMailClientErrors.ReceiveMessageError
            End If

            sDownloadedFilePath = DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath & "Inbox\" & sDownloadedFileName

            If oAcc.oPOPSettings.bLeaveReceivedMessagesOnTheServer = True Then
                ' The duplicate check is bypassed in line-by-line mode, which only retries a message
                ' that the in-memory attempt found not yet received.
                If CheckEmailAlreadyReceived() = True AndAlso bLineByLineMode = False Then
                    bAlreadyReceived = True
                    Return util.eMailClientErrors.NoError
                Else
                    bAddedToList = AddToListOfMessagesLeftOnServer()
                    If bAddedToList = False Then
                        errorType = util.eMailClientErrors.ErrorAddingEMessageOnListOfMsgsLeftOnServer
                    End If
                End If
            Else
                ' When messages are not left on the server, the list is cleared for every message.
                oHandlerMessagesLeftOnServer.CurrentMessagesList.Clear()
            End If

            ' When the size check fails, only the headers are stored and the message stays on the
            ' server.
            Me.bHeadersOnly = Not util.IsMessageDownloadableOrSendable(oPop.MessageSize, EmailClientAppSettings.Instance.RootDirectoryPath)

            ' Overwrites any existing file of the same name.
            stream = New IO.StreamWriter(sDownloadedFilePath, False, System.Text.Encoding.Default)

            ' The blank line after the headers separates them from the body, as the message format
            ' requires.
            stream.Write(oPop.MessageHeaders)
            stream.WriteLine()
            stream.Flush()

            If Me.bHeadersOnly = False Then
                oPop.LocalFile = ""

                oPop.Retrieve()
                ' In-memory mode writes the whole text at once; in line-by-line mode
                ' oPop_OnTransfer has already written each line during Retrieve.
                If bLineByLineMode = False Then stream.Write(oPop.MessageText) : stream.Flush()

            End If

            stream.Flush()
            stream.Close()
            stream.Dispose()

            If bLineByLineMode = True Then
                ' Headers are fetched again before SendMessageInfo reads subject, date and
                ' addresses from the component. In this mode attachments were detected by
                ' oPop_OnTransfer rather than by the text search below.
                oPop.RetrieveHeaders()
            Else
                If String.IsNullOrEmpty(oPop.MessageText) = False AndAlso oPop.MessageText.Contains("Content-Disposition: attachment;") = True Then
                    Me.bHasAttachments = True
                End If
            End If

            ' On this return the .eml file stays and the message is not deleted from the server.
            If SendMessageInfo(sDownloadedFileName, Me.bHeadersOnly, Me.bHasAttachments) = False Then
                Return util.eMailClientErrors.ErrorSendingMessageInfo
            End If


            ' Deletes only fully downloaded messages; header-only messages remain for a later run.
            If Me.bHeadersOnly = False AndAlso oAcc.oPOPSettings.bLeaveReceivedMessagesOnTheServer = False Then
                oPop.Delete()
            End If

            oEmailMessage = Nothing

            Return errorType

        Catch ex As OutOfMemoryException
            LogEC.LogIt(ex.ToString)
            ' This code is what makes ReceiveMessages retry the message in line-by-line mode.
            errorType = util.eMailClientErrors.MsgTooBigLineByLineModeSuggested
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            errorType = util.eMailClientErrors.ReceiveMessageError
        Finally
            ' Finally runs on every path, including the returns inside the Try.
            If Not stream Is Nothing Then stream.Close() : stream.Dispose()
        End Try

        ' Reached only after an exception, because every other path returns inside the Try. It
        ' deletes the partly written .eml so no broken message stays in the Inbox, and takes the
        ' message off the list again so a later run receives it.
        Try
            If bAddedToList Then oHandlerMessagesLeftOnServer.CurrentMessagesList.RemoveAt(oHandlerMessagesLeftOnServer.CurrentMessagesList.Count - 1)
            If String.IsNullOrEmpty(sDownloadedFilePath) = False Then
                If IO.File.Exists(sDownloadedFilePath) = True Then
                    IO.File.Delete(sDownloadedFilePath)
                End If
            End If
        Catch
        End Try

        Return errorType
    End Function

    ''' <summary>
    ''' Decodes subject, recipients and sender for display, keeps replyTo and sender raw, serializes
    ''' the record to XML, converts it to UTF-8 bytes and sends it to the queue. Returns False on a
    ''' non-success send result or on any exception.
    ''' </summary>
    Private Function SendMessageInfo(ByVal msgFileName As String, ByVal headerOnly As Boolean, ByVal hasAttachments As Boolean) As Boolean
        Try
            Dim oMailMsg As New DirectMailClient.MailMessage
            With oMailMsg
                .subject = Evvelio.Util.Tools.DecodeText(oPop.MessageSubject)
                .dateMsg = ParseEmailDateString(oPop.MessageDate)
                .sizeInBytes = oPop.MessageSize
                .toField = Evvelio.Util.Tools.DecodeText(oPop.MessageTo)
                .from = Evvelio.Util.Tools.DecodeText(oPop.MessageFrom)
                If String.IsNullOrEmpty(oPop.MessageCc) = False Then
                    .cc = Evvelio.Util.Tools.DecodeText(oPop.MessageCc)
                End If
                .hasAttachments = hasAttachments
                .replyTo = oPop.MessageReplyTo
                .sender = oPop.MessageFrom
                .messageID = oPop.MessageUID
                .headersOnly = headerOnly
                .sCurrentAccountMailAddress = oAcc.sEmailAddress
            End With


            Dim serializerTemp As New Xml.Serialization.XmlSerializer(GetType(DirectMailClient.MailMessage))
            Dim sTemp As New IO.StringWriter
            serializerTemp.Serialize(sTemp, oMailMsg)

            Dim sBodyContent As Byte() = System.Text.Encoding.UTF8.GetBytes(sTemp.ToString)
            sTemp.Close()

            Dim oP2pQueueMessage As New OpenNETCF.WindowsCE.Messaging.Message(sBodyContent)

            If omaP2PQueue.Send(oP2pQueueMessage) <> OpenNETCF.WindowsCE.Messaging.ReadWriteResult.Success Then
                Return False
            End If
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Acts only while a full body is retrieved in line-by-line mode. Each chunk goes straight to
    ''' the open stream, with a line break only when the chunk ends a line.
    ''' </summary>
    Private Sub oPop_OnTransfer(ByVal sender As Object, ByVal e As nsoftware.IPWorks.PopTransferEventArgs) Handles oPop.OnTransfer
        If Me.bHeadersOnly = False AndAlso bLineByLine = True Then
            Dim sDispositionField As String = "Content-Disposition:"
            ' Matches the attachment disposition with or without a space after the colon.
            If e.Text.Contains(sDispositionField & " attachment") Or e.Text.Contains(sDispositionField & "attachment") Then Me.bHasAttachments = True

            If e.EOL = True Then
                stream.WriteLine(e.Text)
            Else
                stream.Write(e.Text)
            End If
        End If
    End Sub

End Class
