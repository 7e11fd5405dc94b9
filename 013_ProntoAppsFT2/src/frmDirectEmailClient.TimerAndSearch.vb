' Partial form code that runs the periodic timer and routes events from the mail client and child
' forms to the user interface. On each tick it keeps the application's active status in step with
' focus. While the application is active, every 200th tick counts toward each account's new-mail
' interval and queues a check when that interval is reached. The tick also starts or stops the
' busy beep while an operation is running, and starts the next queued operation when none is.
' Other handlers cover IMAP folder setup, conversion progress messages, attachment saving, search
' filtering of the selected folder, and reply and forward commands.
#Region " Imports "

Imports DirectMailClient
Imports DirectMailClient.util
Imports DirectMailClient.Email.Tools

Imports System
Imports System.XML
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

Imports Microsoft.VisualBasic

Imports Pronto.Strings
Imports Pronto.Controls
Imports Pronto.Package.PFSM
Imports Pronto.Audio
Imports Pronto.StandardDialogs.MsgBox
Imports Pronto.Controls.Interfaces

#End Region

Partial Public Class frmDirectEmailClient
  Inherits System.Windows.Forms.Form

#Region " Attributes "

  ''' <summary>
  ''' Marks where focus sits: nowhere, in the folder list, or in a message.
  ''' </summary>
  Private Enum FocusedContext As Integer
    None = 0
    FoldersList = 1
    EmailMessage = 2
  End Enum

#End Region

#Region " Private Functions "

  ''' <summary>
  ''' Gives up quietly for a missing or non-IMAP account. If the server folder list is empty, the
  ''' user gets an error. With fewer than four server folders, default mailboxes are created instead
  ''' of opening the dialog. Otherwise the advanced IMAP dialog is filled with the server and local
  ''' folders.
  ''' </summary>
  Private Sub SetFoldersFoldersForDraftsSentDeleletedMessages(ByVal oAccount As Account, ByVal bFirstTimeConfigured As Boolean)
    If oAccount Is Nothing Then
      Exit Sub 'just in case of a call from an uncatched error
    End If

    If oAccount.oIMAPSettings.bActive = False Then
      Exit Sub
    End If

    Dim l As List(Of MailFolder) = Nothing
    ' TryGetValue leaves l as Nothing when the account UID is absent, so the next check covers
    ' both a missing entry and an empty list.
    oMailClient.folders.ImapFoldersDictionary.TryGetValue(oAccount.sAccountUID, l)

    If (l Is Nothing) OrElse (l.Count = 0) Then
      Dim sMsg As String = String.Format("{0} {1}: {2} {3}", oAccount.sAccountName, _
                                                             localization.msg_Account.Trim, _
                                                             localization.msg_OperationNotPermitted.Trim, _
                                                             localization.msg_NoIMAPFoldersAvailableForThisAccount.Trim)
      Pronto.StandardDialogs.MsgBox.Show(sMsg, sMsg, Pronto.StandardDialogs.MsgBox.enButtons.PositiveNegative, _
                                         Pronto.StandardDialogs.MsgBox.enDefaultBt.Negative, Nothing)
      Exit Sub
    End If

    ' For example, three server folders lead to CreateDefaultMailboxes, while four or more open
    ' the folder-assignment dialog.
    If l.Count < 4 Then
      oMailClient.CreateDefaultMailboxes(oAccount)
    Else
      formAdvIMAPSettings.FillFoldersList(l, PECDBHandler.Instance.GetLocalFoldersList, oAccount, bFirstTimeConfigured)
      ' When the application is inactive, the dialog is not shown now; its name is recorded in the
      ' open-forms list instead.
      If IsApplicationActive() Then
        formAdvIMAPSettings.lstFoldersForInbox.Focus()
        formAdvIMAPSettings.ShowMe()
      Else
        AddFormToTheOpenFormsList(formAdvIMAPSettings.Name)
      End If

      ' Only a first-time configuration adds the prompt asking the user to choose the Sent, Draft
      ' and Deleted folders.
      If bFirstTimeConfigured = True Then
        ShowMessageIfAppIsActive(oAccount.sAccountName & " " & localization.msg_Account & ": " & localization.msg_PleaseSetTheIMAPFoldersWhereToSaveTheSentDraftAndDeletedMessages, _
                                 oAccount.sAccountName & " " & localization.msg_Account & ": " & localization.msg_PleaseSetTheIMAPFoldersWhereToSaveTheSentDraftAndDeletedMessages, False)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Saves the settings file only when the dialog was not discarded. In both cases it then switches
  ''' to the default account's Inbox.
  ''' </summary>
  Private Sub formAdvIMAPSettings_FoldersSet(ByVal oAccount As Account, ByVal bDiscard As Boolean) Handles formAdvIMAPSettings.FoldersSet
    With oMailClient
      If bDiscard = False Then
        Call .Settings.Save(Pronto.Strings.Pathes.User & "\EmailAccountsDataAndSettings.xml")
      End If
      SwitchToFolder(.folders.Inbox(oMailClient.accounts.DefaultAccount))
    End With
  End Sub

  ''' <summary>
  ''' When the accounts form closes with no active POP3 or IMAP account left, the message box offers
  ''' ConfigureAccountsCallback as its callback.
  ''' </summary>
  Private Sub formAccounts_OnAccountsFormHide() Handles formAccounts.OnAccountsFormHide
    If (oMailClient.accounts.IsThereAtLeastOneActiveIMAPAccount = False) AndAlso _
       (oMailClient.accounts.IsThereAtLeastOneActivePopAccount = False) Then
      Pronto.StandardDialogs.MsgBox.Show(localization.msg_NoPOP3OrIMAPAccountsDefinedOrEnabled, _
                  localization.msg_NoPOP3OrIMAPAccountsDefinedOrEnabled, _
                  Pronto.StandardDialogs.MsgBox.enButtons.PositiveNegative, Pronto.StandardDialogs.MsgBox.enDefaultBt.Negative, AddressOf ConfigureAccountsCallback)
    End If
  End Sub

  Private Sub formAccounts_ShowAdvancedIMAPSettings(ByVal oAccount As Account) Handles formAccounts.ShowAdvancedIMAPSettings
    SetFoldersFoldersForDraftsSentDeleletedMessages(oAccount, False)
  End Sub

  ''' <summary>
  ''' Called from the timer on every 200th active tick, so an account's iTickCount counts those
  ''' calls rather than ticks. With an interval of 3, the third call resets the counter to 0 and
  ''' queues one check.
  ''' </summary>
  Private Sub VerifyAccountsForAutomaticUpdate()
    Dim oAccount As Account
    With oMailClient
      For Each oAccount In .accounts.Items
        ' An interval of 0 or less, or a false bCheckForNewMessages, keeps the account's counter
        ' from advancing at all.
        If (oAccount.oIMAPSettings.bActive Or oAccount.oPOPSettings.bActive) AndAlso _
           oAccount.bCheckForNewMessages AndAlso (oAccount.iCheckForNewMessagesMinutesInterval > 0) Then
          oAccount.iTickCount += 1
          ' The <= comparison also fires on the next call if the interval was lowered below a
          ' counter that had already passed it.
          If oAccount.iCheckForNewMessagesMinutesInterval <= oAccount.iTickCount Then
            oAccount.iTickCount = 0
            ' When both IMAP and POP are active, only the IMAP check is queued.
            If oAccount.oIMAPSettings.bActive = True Then
              .emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.CheckForNewMessage, oAccount.sEmailAddress, Nothing, Nothing, Nothing, True), oMailClient)
            Else
              .emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.POP, Nothing, oAccount.sEmailAddress, Nothing, Nothing, Nothing, True), oMailClient)
            End If
          End If
        End If
      Next
    End With
  End Sub

#End Region

#Region " oMailClient Events"

  Private Sub oMailClient_LOCALConversionError() Handles oMailClient.LOCALConversionError
    ShowMessageIfAppIsActive(localization.msg_OperationFailed, localization.msg_OperationFailed, False)
  End Sub

  Private Sub oMailClient_LOCALConversionProgress(ByVal messageNo As Integer, ByVal messageCount As Integer) Handles oMailClient.LOCALConversionProgress
    ' Produces text in the order "n of m converting", for example "3 of 10 converting".
    Dim sMsg As String = String.Format("{0} {1} {2} {3}", messageNo, localization.msg_Of, messageCount, localization.msg_Converting)
    ShowMessageIfAppIsActive(sMsg, "", True)
  End Sub

  Private Sub oMailClient_LOCALConversionStarted() Handles oMailClient.LOCALConversionStarted
    ShowMessageIfAppIsActive(localization.msg_Converting, "", True)
  End Sub

  ''' <summary>
  ''' The local folders are reloaded and listed again before the summary is shown, so the list
  ''' already includes the converted messages. The corrupted-message count is appended only when it
  ''' is above zero.
  ''' </summary>
  Private Sub oMailClient_LOCALConversionComplete(totalConvertedMessages As Integer, numberOfInvalidMessages As Integer) Handles oMailClient.LOCALConversionComplete
    Dim sMsg As String = String.Format("{0} {1} {2}", localization.msg_OperationCompleted, totalConvertedMessages, localization.msg_Converted)
    If (0 < numberOfInvalidMessages) Then
      sMsg &= ", " & numberOfInvalidMessages & " " & localization.msg_NCorruptedMessagesWereFoundAndWereDeleted
    End If
    oMailClient.folders.LoadLocalFolders()
    ListLocalEmailFolders()
    ShowMessageIfAppIsActive(sMsg, sMsg, False)
  End Sub

  ''' <summary>
  ''' Shown directly through formMyMessageBox rather than through ShowMessageIfAppIsActive, so it
  ''' does not depend on the application being active.
  ''' </summary>
  Private Sub ShowOutOfMemoryError()
    Dim sMsg As New StringBuilder()
    sMsg.Append(localization.msg_OperationFailed)
    sMsg.Append(" ")
    sMsg.Append(localization.msg_NotEnoughAvailableMemory)
    formMyMessageBox.ShowText(sMsg.ToString(), sMsg.ToString(), False)
  End Sub

  Private Sub oMailClient_OutOfMemoryException() Handles oMailClient.OnOutOfMemoryException
    ShowOutOfMemoryError()
  End Sub

#End Region

#Region " Timer "

  ''' <summary>
  ''' Checks only the control itself and its immediate children; controls nested deeper are not
  ''' examined.
  ''' </summary>
  Private Function IsFocused(ByVal lookAtMe As Control) As Boolean
    If lookAtMe.Focused Then
      Return True
    End If

    For Each mycontrol As Control In lookAtMe.Controls
      If mycontrol.Focused Then
        Return True
      End If
    Next

    Return False
  End Function

  Private Sub StartBeeping()
    BusyBeep_Start(ThreadPriority.Highest, "Progress.wav", False)
  End Sub

  Private Sub StopBeeping()
    BusyBeep_Stop(False)
  End Sub

  ''' <summary>
  ''' Order matters here. First the active status is synced with focus, then the periodic account
  ''' check counts a tick, then a running operation controls the beep. Only when no operation is
  ''' running can the queue be advanced.
  ''' </summary>
  Private Sub tOperation_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tOperation.Tick
    If oMailClient Is Nothing Then Exit Sub

    ' SetApplicationStatus is called only when focus disagrees with bMainFormIsActive, so it runs
    ' once per change rather than on every tick.
    If IsFocused(Me) Then
      If Not bMainFormIsActive Then
        SetApplicationStatus(True)
      End If
    Else
      If bMainFormIsActive Then
        SetApplicationStatus(False)
      End If
    End If

    If IsApplicationActive() Then
      ' iMinCnt advances only while the application is active, so time spent inactive does not
      ' bring the next account check closer.
      iMinCnt += 1
      If iMinCnt = 200 Then
        VerifyAccountsForAutomaticUpdate()
        iMinCnt = 0
      End If
    End If

    If oMailClient.currentOperation IsNot Nothing Then
      If IsApplicationActive() Then
        ' The beep plays only while active, for an operation that is not silent and has
        ' bProcessingInMA set; any other running operation stops it.
        If (oMailClient.currentOperation.bSilentOperation = True) Or _
            oMailClient.currentOperation.bProcessingInMA = False Then
          StopBeeping()
        Else
          StartBeeping()
        End If
      Else
        StopBeeping()
      End If
      ' Returning here means no queued operation starts while another is running.
      Exit Sub
    Else
      ' At most one queued operation is started per tick, and only when oDirectMUA is Nothing.
      If oMailClient.oDirectMUA Is Nothing Then
        oMailClient.emailOperationsQueue.RunNextOperation(oMailClient)
      Else
        Exit Sub
      End If
    End If

  End Sub

  Private Sub miInbox_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miInbox.Click
    If oMailClient Is Nothing Then Exit Sub
    If oMailClient.folders Is Nothing Then Exit Sub

    SwitchToFolder(oMailClient.folders.Inbox)
  End Sub

  Private Sub miOutbox_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miOutbox.Click
    If oMailClient Is Nothing Then Exit Sub
    If oMailClient.folders Is Nothing Then Exit Sub

    SwitchToFolder(oMailClient.folders.Outbox)
  End Sub

#End Region

  Private Sub oMailClient_NoInternetConnection() Handles oMailClient.NoInternetConnection
    ShowMessageIfAppIsActive(localization.msg_OperationFailed.TrimEnd & " " & _
                              localization.msg_NoInternetConnectionAvailable, _
                             localization.msg_OperationFailed.TrimEnd & " " & _
                              localization.msg_NoInternetConnectionAvailable, False)
  End Sub

  Private Sub oMailClient_MessageSavedToLocalDraft() Handles oMailClient.LOCALMessageSavedToLocalDraft
    ' The beep is stopped before the combined failure and saved-to-drafts message is shown.
    StopBeeping()
    Dim sMsg As String = localization.msg_OperationFailed.TrimEnd & " " & _
                              localization.msg_NoInternetConnectionAvailable & " " & _
                              localization.msg_MessageWasSavedInTheLocalDraftsFolder
    ShowMessageIfAppIsActive(sMsg, sMsg, False)
  End Sub

  Private Sub oMailClient_StartBeep() Handles oMailClient.StartBeep
    StartBeeping()
  End Sub

  Private Sub oMailClient_StopBeep() Handles oMailClient.StopBeep
    StopBeeping()
  End Sub

  Private Sub oMailClient_LOCALOperationStarted(ByVal localOperation As eLOCALOperations) Handles oMailClient.LOCALOperationStarted
    ShowMessageIfAppIsActive(localization.msg_PleaseWait, "", True)
  End Sub

  ''' <summary>
  ''' Both attachment handlers pass the form's request straight to the mail client, which does the
  ''' saving.
  ''' </summary>
  Private Sub formAttachments_SaveAllAttachments(ByVal msg As MailMessage, ByVal destinationPath As String) Handles formAttachments.SaveAllAttachments
    oMailClient.SaveAllAttachments(msg, destinationPath)
  End Sub

  Private Sub formAttachments_SaveAttachment(ByVal msg As MailMessage, ByVal attachmentNumber As Integer, ByVal destinationFileNameAndPath As String) Handles formAttachments.SaveAttachment
    oMailClient.SaveAttachment(msg, attachmentNumber, destinationFileNameAndPath)
  End Sub

  Private Sub formNewEmail_OnShowMessageBox(ByVal sMessageForBraille As String, ByVal sMessageForSpeech As String) Handles formNewEmail.OnShowMessageBox
    formMyMessageBox.ShowText(sMessageForBraille, sMessageForSpeech, False)

  End Sub

  Private Sub oMailClient_ShowPleaseWaitMessage() Handles oMailClient.ShowPleaseWaitMessage
    Dim sMsg As String = localization.msg_PleaseWait.Trim & " " & localization.msg_OperationInProgress
    ShowMessageIfAppIsActive(sMsg, sMsg, False)
  End Sub

#Region " Search "

  ''' <summary>
  ''' The search form opens only for a folder that has messages; an empty folder gets a message
  ''' naming it instead.
  ''' </summary>
  Private Sub miSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miSearch.Click
    If SelectedMailFolder() Is Nothing Then Exit Sub

    If SelectedMailFolder.allMessages.Count > 0 Then
      formSearch.ShowMe(SelectedMailFolder, oMailClient)
    Else
      Dim sMsg As String = localization.msg_NoMessagesIn & SelectedMailFolder.ToString & " " & localization.msg_Folder
      ShowMessageIfAppIsActive(sMsg, sMsg, False)
    End If
  End Sub

  Private Sub formSearch_Search(ByVal scc As SearchCriteriaList) Handles formSearch.Search
    Dim iFoundMessages As Integer = 0

    ' SelectedMailFolder is evaluated again on each use, so it is checked again after LocalSearch
    ' before sorting.
    If SelectedMailFolder() Is Nothing Then Exit Sub

    StartBeeping()
    SelectedMailFolder.LocalSearch(scc, oMailClient)

    If SelectedMailFolder() Is Nothing Then Exit Sub
    ' Both the full and filtered lists are sorted by date before GetFirstMessage picks the message
    ' to show.
    SelectedMailFolder.SortAllEmailsByDate()
    SelectedMailFolder.SortFilteredEmailsByDate()

    StopBeeping()
    iFoundMessages = SelectedMailFolder.filteredMessages.Count
    ' With no matches, filterMode and the current message keep their previous values, yet the
    ' count 0 is still reported.
    If iFoundMessages > 0 Then
      SelectedMailFolder.filterMode = True
      SelectedMailFolder.CurrentMailMessage = SelectedMailFolder.GetFirstMessage
    End If

    ' The count is passed as the first format argument and the folder name as the second.
    Dim sMsg As String = String.Format(localization.msg_NMessagesFound, iFoundMessages, SelectedMailFolder.name)

    DisplayCurrentMessageInfo()
    txtEmailMessages.Focus()
    ShowMessageIfAppIsActive(sMsg, sMsg, False)
  End Sub

  ''' <summary>
  ''' Leaves filter mode and empties the filtered list, then refreshes the display even when no
  ''' folder is selected.
  ''' </summary>
  Private Sub formSearch_ShowAllMessages() Handles formSearch.ShowAllMessages
    If SelectedMailFolder() IsNot Nothing Then
      SelectedMailFolder.filterMode = False
      SelectedMailFolder.filteredMessages.Clear()
    End If
    DisplayCurrentMessageInfo()
  End Sub

  ''' <summary>
  ''' Sets the operation kind before StartUserOperation receives the folder's current message; the
  ''' next three handlers do the same and differ only in that kind.
  ''' </summary>
  Private Sub miReply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miReply.Click
    If SelectedMailFolder() IsNot Nothing Then
      currentUserOperation = eUSEROperations.Reply
      StartUserOperation(SelectedMailFolder().CurrentMailMessage, SelectedMailFolder())
    End If
  End Sub

  Private Sub miReplyToAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miReplyToAll.Click
    If SelectedMailFolder() IsNot Nothing Then
      currentUserOperation = eUSEROperations.ReplyToAll
      StartUserOperation(SelectedMailFolder().CurrentMailMessage, SelectedMailFolder())
    End If
  End Sub

  Private Sub miReplyOnlyToSender_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miReplyOnlyToSender.Click
    If SelectedMailFolder() IsNot Nothing Then
      currentUserOperation = eUSEROperations.ReplyToSender
      StartUserOperation(SelectedMailFolder().CurrentMailMessage, SelectedMailFolder())
    End If
  End Sub

  Private Sub miForward_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miForward.Click
    If SelectedMailFolder() IsNot Nothing Then
      currentUserOperation = eUSEROperations.Forward
      StartUserOperation(SelectedMailFolder().CurrentMailMessage, SelectedMailFolder())
    End If
  End Sub

#End Region

End Class
