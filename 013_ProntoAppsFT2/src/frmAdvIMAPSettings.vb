' Lets the user choose which IMAP folders of an account serve as inbox, drafts, sent and trash.
' FillFoldersList loads the account and the server's folder list into four list boxes and
' preselects each role. OK checks that every role has a distinct folder, writes the names into the
' account's IMAP settings and raises FoldersSet with bDiscard False. Cancel raises FoldersSet with
' bDiscard True. ShowMe and HideMe keep this form's name in the shared listofShownForms on
' frmDirectEmailClient, so FillFoldersList must run before the buttons are used, because it
' supplies oAccount.
Imports Pronto.StandardDialogs
Imports DirectMailClient
Imports DirectMailClient.Email.Tools

<CLSCompliant(False)> Public Class frmAdvIMAPSettings
    Private WithEvents oFR As Pronto.FormReader
    Private oEmailClientStrings As clsEmailClientStrings

    ''' <summary>
    ''' Set only by FillFoldersList. The OK handler edits this account's oIMAPSettings in place, and
    ''' both buttons hand the same object out through FoldersSet.
    ''' </summary>
    Private oAccount As DirectMailClient.Email.Tools.Account

    ''' <summary>
    ''' Kept in step with the Activated and Deactivate events below, so other code can tell whether
    ''' this dialog currently has focus.
    ''' </summary>
    Public bFormActive As Boolean = False

    ''' <summary>
    ''' bDiscard is True when the user cancelled. When it is False, four distinct folder names were
    ''' written into oAccount.oIMAPSettings.
    ''' </summary>
    Public Event FoldersSet(ByVal oAccount As DirectMailClient.Email.Tools.Account, ByVal bDiscard As Boolean)

    Public Sub New(ByVal oMailClientStrings As clsEmailClientStrings)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Localization runs before oEmailClientStrings is assigned, so it does not depend on those
        ' strings.
        MyNew("EmailClientLoc.xml")
        oEmailClientStrings = oMailClientStrings
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MyNew(ByVal sLocFile As String)
        'USED TO LOCALIZE
        Me.oFR = New Pronto.FormReader(Me, False)

        '-------- DEFAULT BUTTONS -----------
        Me.oFR.SetDefaultButton(Me.btnOK)
        Me.oFR.SetCancelButton(Me.btnCancel)

        Me.oFR.LocalizeControls(sLocFile, Nothing)
        'END LOCALIZATION ===========================
    End Sub

    ''' <summary>
    ''' The same MailFolder objects are added to all four lists, so selecting an item by reference
    ''' works in every list. When bFirstTimeConfigured is True, Cancel is disabled and the user must
    ''' confirm a folder for each role.
    ''' </summary>
    Public Sub FillFoldersList(ByVal listOfImapFolders As List(Of MailFolder), ByVal ListOfLocalFolders As List(Of MailFolder), ByVal oAcc As Account, ByVal bFirstTimeConfigured As Boolean)
        'Clear out the listboxes
        lstFoldersForInbox.Items.Clear()
        lstFoldersForDraft.Items.Clear()
        lstFoldersForSent.Items.Clear()
        lstFoldersForTrash.Items.Clear()
        oAccount = oAcc
        btnCancel.Enabled = Not bFirstTimeConfigured
        'Fill Imap folders on the lists.
        'First make a search with what is already saved
        For Each oFolder As MailFolder In listOfImapFolders
            lstFoldersForInbox.Items.Add(oFolder)
            lstFoldersForDraft.Items.Add(oFolder)
            lstFoldersForSent.Items.Add(oFolder)
            lstFoldersForTrash.Items.Add(oFolder)
            ' The first pass restores the names already saved for the account. If two folders
            ' share a saved name, the later one ends up selected, because each match reassigns
            ' SelectedItem.
            If oFolder.name = oAcc.oIMAPSettings.sUserSelectedInboxFolder Then
                lstFoldersForInbox.SelectedItem = oFolder
            End If
            If oFolder.name = oAcc.oIMAPSettings.sUserSelectedDraftsFolder Then
                lstFoldersForDraft.SelectedItem = oFolder
            End If
            If oFolder.name = oAcc.oIMAPSettings.sUserSelectedSentFolder Then
                lstFoldersForSent.SelectedItem = oFolder
            End If
            If oFolder.name = oAcc.oIMAPSettings.sUserSelectedTrashFolder Then
                lstFoldersForTrash.SelectedItem = oFolder
            End If
        Next
        'Se a predefinição for no inbox
        For Each oFolder As MailFolder In listOfImapFolders
            ' The second pass applies only to lists that still have no selection. It matches
            ' folder names against the localized default names, ignoring case. For example, a
            ' server folder "INBOX" with no saved inbox matches msg_Inbox "Inbox". Once a list has
            ' a selection, later folders are skipped, so here the first match wins.
            If Me.lstFoldersForInbox.SelectedIndex = -1 Then
                If String.Compare(oFolder.name, oEmailClientStrings.msg_Inbox, True) = 0 Then
                    Me.lstFoldersForInbox.SelectedItem = oFolder
                End If
            End If
            If Me.lstFoldersForDraft.SelectedIndex = -1 Then
                If String.Compare(oFolder.name, oEmailClientStrings.msg_Drafts, True) = 0 Then
                    Me.lstFoldersForDraft.SelectedItem = oFolder
                End If
            End If
            If Me.lstFoldersForSent.SelectedIndex = -1 Then
                If String.Compare(oFolder.name, oEmailClientStrings.msg_SentItems, True) = 0 Then
                    Me.lstFoldersForSent.SelectedItem = oFolder
                End If
            End If
            If Me.lstFoldersForTrash.SelectedIndex = -1 Then
                If String.Compare(oFolder.name, oEmailClientStrings.msg_Trash, True) = 0 Then
                    Me.lstFoldersForTrash.SelectedItem = oFolder
                End If
            End If
        Next

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Each role needs a selection. Otherwise focus moves to the first empty list and nothing
        ' in the account changes.
        If lstFoldersForInbox.SelectedIndex = -1 Then lstFoldersForInbox.Focus() : Exit Sub
        If lstFoldersForDraft.SelectedIndex = -1 Then lstFoldersForDraft.Focus() : Exit Sub
        If lstFoldersForSent.SelectedIndex = -1 Then lstFoldersForSent.Focus() : Exit Sub
        If lstFoldersForTrash.SelectedIndex = -1 Then lstFoldersForTrash.Focus() : Exit Sub

        Dim oSelectedFolder As MailFolder = Nothing
        ' All four roles are blanked first so that IsFolderAlreadyUsed compares only against the
        ' roles assigned earlier in this click, not against previously saved names. The order
        ' matters: inbox is taken unchecked, drafts is checked against inbox, sent against inbox
        ' and drafts, and trash against the other three. A clash puts the settings as they were
        ' before this click back into the account.
        Dim oOldSettings As New IMAPSettings(oAccount.oIMAPSettings)
        oAccount.oIMAPSettings.sUserSelectedInboxFolder = ""
        oAccount.oIMAPSettings.sUserSelectedDraftsFolder = ""
        oAccount.oIMAPSettings.sUserSelectedSentFolder = ""
        oAccount.oIMAPSettings.sUserSelectedTrashFolder = ""

        oSelectedFolder = TryCast(lstFoldersForInbox.SelectedItem, MailFolder)
        If oSelectedFolder IsNot Nothing Then
            oAccount.oIMAPSettings.sUserSelectedInboxFolder = oSelectedFolder.name
        End If

        oSelectedFolder = TryCast(lstFoldersForDraft.SelectedItem, MailFolder)
        If oSelectedFolder IsNot Nothing Then
            ' If drafts picks the same folder name as inbox, IsFolderAlreadyUsed returns True. The
            ' earlier settings go back into the account and the user is told, and the dialog stays
            ' open.
            If Not IsFolderAlreadyUsed(oSelectedFolder.name) Then
                oAccount.oIMAPSettings.sUserSelectedDraftsFolder = oSelectedFolder.name
            Else
                oAccount.oIMAPSettings = oOldSettings
                lstFoldersForDraft.Focus()
                MsgBox.Show(oEmailClientStrings.msg_YouCannotAsignTheSameFolderForTwoLocations, _
                            oEmailClientStrings.msg_YouCannotAsignTheSameFolderForTwoLocations)
                Return
            End If
        End If

        oSelectedFolder = TryCast(lstFoldersForSent.SelectedItem, MailFolder)
        If oSelectedFolder IsNot Nothing Then
            If Not IsFolderAlreadyUsed(oSelectedFolder.name) Then
                oAccount.oIMAPSettings.sUserSelectedSentFolder = oSelectedFolder.name
            Else
                oAccount.oIMAPSettings = oOldSettings
                lstFoldersForSent.Focus()
                MsgBox.Show(oEmailClientStrings.msg_YouCannotAsignTheSameFolderForTwoLocations, _
                            oEmailClientStrings.msg_YouCannotAsignTheSameFolderForTwoLocations)
                Return
            End If
        End If

        oSelectedFolder = TryCast(lstFoldersForTrash.SelectedItem, MailFolder)
        If oSelectedFolder IsNot Nothing Then
            If Not IsFolderAlreadyUsed(oSelectedFolder.name) Then
                oAccount.oIMAPSettings.sUserSelectedTrashFolder = oSelectedFolder.name
            Else
                oAccount.oIMAPSettings = oOldSettings
                lstFoldersForTrash.Focus()
                MsgBox.Show(oEmailClientStrings.msg_YouCannotAsignTheSameFolderForTwoLocations, _
                            oEmailClientStrings.msg_YouCannotAsignTheSameFolderForTwoLocations)
                Return
            End If
        End If

        'Close form now
        HideMe()

        RaiseEvent FoldersSet(oAccount, False)
    End Sub

    ''' <summary>
    ''' Checks a name against the four roles as they currently stand in oAccount.oIMAPSettings. A
    ''' null or empty name counts as already used, so such a folder is rejected for drafts, sent and
    ''' trash. The inbox is assigned without this check.
    ''' </summary>
    Private Function IsFolderAlreadyUsed(ByVal folderName As String) As Boolean
        If String.IsNullOrEmpty(folderName) Then Return True
        If oAccount.oIMAPSettings.sUserSelectedInboxFolder = folderName Then Return True
        If oAccount.oIMAPSettings.sUserSelectedDraftsFolder = folderName Then Return True
        If oAccount.oIMAPSettings.sUserSelectedSentFolder = folderName Then Return True
        If oAccount.oIMAPSettings.sUserSelectedTrashFolder = folderName Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Leaves oAccount.oIMAPSettings as it was and reports the discard to listeners.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        'Close form now
        HideMe()

        RaiseEvent FoldersSet(Me.oAccount, True)
    End Sub

    'Current Form stuff =========================================
    Public Sub ShowMe()
        ' Any earlier entry for this form's name is removed before the name is added, so the list
        ' holds it at most once, at the end.
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(ByVal item As String) item.CompareTo(Me.Name) = 0)
        End If
        frmDirectEmailClient.listofShownForms.Add(Me.Name)
        Me.Show()
    End Sub

    Public Sub HideMe()
        ' Removes every entry equal to this form's name. The Count check only skips RemoveAll on
        ' an empty list.
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(ByVal item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Set here and cleared in Deactivate, so bFormActive reflects the form's activation state.
    ''' </summary>
    Private Sub frmAdvIMAPSettings_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        bFormActive = True
    End Sub

    Private Sub frmAdvIMAPSettings_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        bFormActive = False
    End Sub

End Class
