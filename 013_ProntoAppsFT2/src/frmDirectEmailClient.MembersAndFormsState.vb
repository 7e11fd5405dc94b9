' Keeps the main mail form's references to the mail client and its child forms, and adds helpers
' that map the folder list box selection to mail folders, select or remove folder entries, and
' bring child windows back. Folder helpers work on FolderNameInfo items in lstFolders: a
' MailFolder is turned into a FolderNameInfo and matched on alias and name, then on local type or
' account UID. SetApplicationStatus records whether the main form is active. On activation it
' shows any pending status message and then calls RestoreFormsState, which reshows each form named
' in listofShownForms in list order. IsApplicationActive combines the main form's flag with each
' listed form's bFormActive flag.
Imports Pronto
Imports System.Windows
Imports System.Collections.Generic
Imports DirectMailClient
Partial Public Class frmDirectEmailClient
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets methods of this partial class handle the mail client's events through
    ''' Handles clauses.
    ''' </summary>
    Private WithEvents oMailClient As DirectMailClient.MailClient

    Private WithEvents formAccounts As frmAccounts

    Private WithEvents formViewEmail As frmEmail
    Private WithEvents formNewEmail As frmNewEmail
    Private WithEvents formEmailFolder As frmFolder
    Private WithEvents formEmailFolders As frmFolders

    Private WithEvents formMyMessageBox As frmMyMsgBox
    Private WithEvents formAttachments As frmAttachments

    Private WithEvents formAdvIMAPSettings As frmAdvIMAPSettings
    Private WithEvents formSearch As frmSearch

    Private WithEvents oStorageMediaHandling As clsStorageMediaHandling = New clsStorageMediaHandling
    Dim currentUserOperation As DirectMailClient.util.eUSEROperations = DirectMailClient.util.eUSEROperations.None


    Private listOfCachedTextMessages As List(Of String) = New List(Of String)
    Private bSelectOrReverseSelectionCalled As Boolean = False


    ''' <summary>
    ''' Returns Nothing when the list is empty, nothing is selected, the client or its folders or
    ''' accounts are not loaded, or the selected item is not a FolderNameInfo. Otherwise it resolves
    ''' the entry against the client's folders and accounts.
    ''' </summary>
    Private Function SelectedMailFolder() As DirectMailClient.MailFolder
        If Me.lstFolders.Items.Count = 0 OrElse Me.lstFolders.SelectedIndex = -1 Then
            Return Nothing
        End If
        If Me.oMailClient Is Nothing OrElse Me.oMailClient.folders Is Nothing OrElse Me.oMailClient.accounts Is Nothing Then
            Return Nothing
        End If
        ' TryCast yields Nothing for an item of another type instead of throwing, which the check
        ' below relies on.
        Dim oFolderInfo As DirectMailClient.FolderNameInfo = TryCast(Me.lstFolders.SelectedItem, DirectMailClient.FolderNameInfo)

        If oFolderInfo Is Nothing Then
            Return Nothing
        Else
            Return Me.oMailClient.folders.ReturnFolderBasedOnFolderNameInfo(oFolderInfo, Me.oMailClient.accounts)
        End If
    End Function

    ''' <summary>
    ''' Uses the same list guards but does not need the mail client, so it can return the selected
    ''' entry before any folders are loaded.
    ''' </summary>
    Private Function SelectedMailFolderNameInfo() As DirectMailClient.FolderNameInfo
        If Me.lstFolders.Items.Count = 0 OrElse Me.lstFolders.SelectedIndex = -1 Then
            Return Nothing
        End If
        Return TryCast(Me.lstFolders.SelectedItem, DirectMailClient.FolderNameInfo)
    End Function

#Region "Handling particular folders in the folder code"
    ''' <summary>
    ''' Builds a FolderNameInfo from the folder's fields so both overloads share one matching rule.
    ''' </summary>
    Private Function SelectFolderFromList(ByVal oFolder As DirectMailClient.MailFolder) As Boolean
        If oFolder Is Nothing Then Return False
        With oFolder
            Return SelectFolderFromList(New DirectMailClient.FolderNameInfo(.name, .aliasName, .hierarchySeparator, .type, .accountUID, .accountName))
        End With
    End Function

    ''' <summary>
    ''' Alias and name must both match. For a local folder the list entry must also be local,
    ''' whatever its account. For any other type the account UIDs must match. For example, a search
    ''' for a non-local INBOX of account 2 skips an INBOX entry of account 1. Only the first match
    ''' is selected.
    ''' </summary>
    Private Function SelectFolderFromList(ByVal oFolderInfo As DirectMailClient.FolderNameInfo) As Boolean


        If oFolderInfo Is Nothing Then Return False
        If Me.lstFolders.Items.Count = 0 Then Return False

        ' For Each casts every item to FolderNameInfo, so lstFolders must hold only such items or
        ' the loop throws.
        For Each oFI As DirectMailClient.FolderNameInfo In Me.lstFolders.Items
            If oFI.AliasName = oFolderInfo.AliasName AndAlso _
                 oFI.Name = oFolderInfo.Name Then
                If oFolderInfo.Type = DirectMailClient.util.FolderType.iLocal Then
                    If oFI.Type = DirectMailClient.util.FolderType.iLocal Then
                        Me.lstFolders.SelectedItem = oFI
                        Return True
                    End If
                Else
                    If oFI.AccountUID = oFolderInfo.AccountUID Then
                        Me.lstFolders.SelectedItem = oFI
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    Private Function RemoveFolderFromList(ByVal oFolder As DirectMailClient.MailFolder) As Boolean
        If oFolder Is Nothing Then Return False
        With oFolder
            Return RemoveFolderFromList(New DirectMailClient.FolderNameInfo(.name, .aliasName, .hierarchySeparator, .type, .accountUID, .accountName))
        End With
    End Function

    ''' <summary>
    ''' Uses the same matching rule as SelectFolderFromList but removes the first matching entry
    ''' instead of selecting it.
    ''' </summary>
    Private Function RemoveFolderFromList(ByVal oFolderInfo As DirectMailClient.FolderNameInfo) As Boolean


        If oFolderInfo Is Nothing Then Return False
        If Me.lstFolders.Items.Count = 0 Then Return False

        For Each oFI As DirectMailClient.FolderNameInfo In Me.lstFolders.Items
            If oFI.AliasName = oFolderInfo.AliasName AndAlso _
                 oFI.Name = oFolderInfo.Name Then
                If oFolderInfo.Type = DirectMailClient.util.FolderType.iLocal Then
                    If oFI.Type = DirectMailClient.util.FolderType.iLocal Then
                        ' Returning right after Remove stops the For Each before it reads the
                        ' changed collection again, which would throw.
                        lstFolders.Items.Remove(oFI)
                        Return True
                    End If
                Else
                    If oFI.AccountUID = oFolderInfo.AccountUID Then
                        lstFolders.Items.Remove(oFI)
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function
#End Region

    ''' <summary>
    ''' InitializeComponent must run first so the designer controls exist before the app-specific
    ''' setup touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        InitializeProntoAppSpecific()
    End Sub

    ''' <summary>
    ''' Walks listofShownForms in order, showing each hidden form and raising it, so the last listed
    ''' form ends up on top. Names that match no case are skipped. Every form field compared here
    ''' must be set, or reading its Name throws.
    ''' </summary>
    Private Sub RestoreFormsState()
        If Me.listofShownForms.Count > 0 Then
            For Each formName As String In Me.listofShownForms
                Select Case formName
                    Case Me.formAccounts.Name
                        If Not Me.formAccounts.Visible Then Me.formAccounts.Show()
                        Me.formAccounts.BringToFront()
                    Case Me.formAccountSettings.Name
                        If Not Me.formAccountSettings.Visible Then Me.formAccountSettings.Show()
                        Me.formAccountSettings.BringToFront()
                    Case Me.formAdvIMAPSettings.Name
                        If Not Me.formAdvIMAPSettings.Visible Then Me.formAdvIMAPSettings.Show()
                        Me.formAdvIMAPSettings.BringToFront()
                    Case Me.formAttachments.Name
                        ' The attachments form is only reshown when it is not the first entry;
                        ' IndexOf returns its first position.
                        If Not Me.listofShownForms.IndexOf(formName) <= 0 Then
                            If Not Me.formAttachments.Visible Then Me.formAttachments.Show()
                            Me.formAttachments.BringToFront()
                        End If
                    Case Me.formViewEmail.Name
                        If Not Me.formViewEmail.Visible Then Me.formViewEmail.Show()
                        Me.formViewEmail.BringToFront()
                    Case Me.formNewEmail.Name
                        If Not Me.formNewEmail.Visible Then Me.formNewEmail.Show()
                        Me.formNewEmail.BringToFront()
                    Case Me.formEmailFolder.Name
                        ' 29.07.2009 bugfix
                        If Not Me.formEmailFolder.Visible Then
                            Me.formEmailFolder.Show()
                            Me.formEmailFolder.txtFolderName.Focus()
                        Else
                            Me.formEmailFolder.BringToFront()
                            Me.formEmailFolder.txtFolderName.Focus()
                        End If
                    Case Me.formEmailFolders.Name
                        If Not Me.formEmailFolders.Visible Then Me.formEmailFolders.Show()
                        Me.formEmailFolders.BringToFront()
                    Case Me.formMyMessageBox.Name
                        If Not Me.formMyMessageBox.Visible Then Me.formMyMessageBox.Show()
                        Me.formMyMessageBox.BringToFront()
                    Case Me.formSearch.Name
                        If Not Me.formSearch.Visible Then Me.formSearch.Show()
                        Me.formSearch.BringToFront()
                End Select
            Next
            ' When the attachments form heads the list, it was skipped in the loop and is
            ' explicitly hidden here.
            If Me.listofShownForms.IndexOf(Me.formAttachments.Name) = 0 Then
                Me.formAttachments.HideMe()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set by SetApplicationStatus and checked first by IsApplicationActive.
    ''' </summary>
    Private bMainFormIsActive As Boolean = False

    ''' <summary>
    ''' Returns True as soon as the main form or any listed form reports itself active. If the loop
    ''' ends, every flag it read was False, so the result is False, including when the list is
    ''' empty.
    ''' </summary>
    Private Function IsApplicationActive() As Boolean
        If Me.bMainFormIsActive Then Return True

        Dim bTempResult As Boolean = False
        If Me.listofShownForms.Count > 0 Then
            For Each formName As String In Me.listofShownForms
                Select Case formName
                    Case Me.formAccounts.Name
                        bTempResult = Me.formAccounts.bFormActive
                    Case Me.formAccountSettings.Name
                        bTempResult = Me.formAccountSettings.bFormActive
                    Case Me.formAdvIMAPSettings.Name
                        bTempResult = Me.formAdvIMAPSettings.bFormActive
                    Case Me.formAttachments.Name
                        bTempResult = Me.formAttachments.bFormActive
                    Case Me.formViewEmail.Name
                        bTempResult = Me.formViewEmail.bFormActive
                    Case Me.formNewEmail.Name
                        bTempResult = Me.formNewEmail.bFormActive
                    Case Me.formEmailFolder.Name
                        bTempResult = Me.formEmailFolder.bFormActive
                    Case Me.formEmailFolders.Name
                        bTempResult = Me.formEmailFolders.bFormActive
                    Case Me.formMyMessageBox.Name
                        bTempResult = Me.formMyMessageBox.bFormActive
                    Case Me.formSearch.Name
                        bTempResult = Me.formSearch.bFormActive
                End Select
                If bTempResult Then Return True
            Next
        End If
        Return bTempResult
    End Function

    ''' <summary>
    ''' A pending status message, consumed by SetApplicationStatus the next time the main form
    ''' becomes active.
    ''' </summary>
    Private isShowLastStatusMessage As Boolean = False
    Private lastStatusMessageBRL As String = ""
    Private lastStatusMessageSPC As String = ""
    Private bFirstConversionDone As Boolean = False
    Private bFirstStart As Boolean = True
    ''' <summary>
    ''' Deactivation only records the flag. Activation clears the pending flag even when the stored
    ''' text is empty, so an empty message is dropped, and it restores the child forms every time.
    ''' </summary>
    Private Sub SetApplicationStatus(ByVal bActive As Boolean)
        Me.bMainFormIsActive = bActive
        If Me.bMainFormIsActive Then
            If Me.isShowLastStatusMessage Then
                Me.isShowLastStatusMessage = False
                If Not String.IsNullOrEmpty(Me.lastStatusMessageBRL) Then
                    ' Both texts are cleared after showing, so the same message is not shown again
                    ' on a later activation.
                    Me.formMyMessageBox.ShowText(Me.lastStatusMessageBRL, Me.lastStatusMessageSPC, False)
                    Me.lastStatusMessageBRL = ""
                    Me.lastStatusMessageSPC = ""
                End If
            End If
            RestoreFormsState()
        End If
    End Sub

    Private crtFocusedContext As FocusedContext = FocusedContext.None

    Private bMailToAvailable As Boolean = False
    Private sMailToLine As String = ""

    Private bDeleteCompletely As Boolean = False
    Private iMinCnt As Integer = 0

    ''' <summary>
    ''' Takes the first path segment of the message store root as the media name. For example,
    ''' \Card\Mail gives \Card. A path that does not start with a backslash, or has no second
    ''' backslash such as \Mail, gives an empty string.
    ''' </summary>
    Private Function MailStorageMediaName() As String
        Dim sDefaultMessageStoreDir As String = DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath
        Dim sMediaName As String = ""
        ' The search starts at index 1 so the leading backslash is not counted as the end of the
        ' segment.
        If sDefaultMessageStoreDir.IndexOf("\"c) = 0 AndAlso sDefaultMessageStoreDir.IndexOf("\"c, 1) > -1 Then
            sMediaName = sDefaultMessageStoreDir.Substring(0, sDefaultMessageStoreDir.IndexOf("\"c, 1))
        End If
        Return sMediaName
    End Function
End Class
