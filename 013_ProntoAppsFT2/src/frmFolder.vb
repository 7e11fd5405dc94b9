' Collects a folder name from the user for creating or renaming a mail folder, and reports it
' through the PerformAFolderOperation event. A caller first calls RequestInputToFolderOperation.
' It resets the form, then either fills the parent list for IMAP creation or prefills the last
' path segment for renaming, and shows the form. On OK the name is validated and the form hides.
' ReturnNewFolderName then joins the typed name with the chosen parent or the stored parentPath,
' and the event fires. ShowMe and HideMe keep this form's name in the shared listofShownForms of
' frmDirectEmailClient.
Imports DirectMailClient

Public Class frmFolder
    Private oFolderInfo As FolderNameInfo 'original or reference (parent) folder info
    Private sAccountID As String 'account uid
    ''' <summary>
    ''' Prefix up to and including the last separator, taken from the folder being renamed by
    ''' ReturnFolderName. It is reset to empty for each request, so new folders without a selected
    ''' parent get no prefix.
    ''' </summary>
    Private parentPath As String
    Private oECTranslation As clsEmailClientStrings
    Public bFormActive As Boolean = False
    Public Event PerformAFolderOperation(ByVal folderOperation As eFolderOperationType, ByVal folderName As String, ByVal originalOrReferenceFolder As FolderNameInfo)
    ''' <summary>
    ''' Set for each request and passed back unchanged in the event, so the handler knows whether
    ''' the name is for a new or a renamed folder.
    ''' </summary>
    Public folderOperationType As eFolderOperationType = eFolderOperationType.None
    Private WithEvents oFR As Pronto.FormReader

    Public Enum eFolderOperationType
        None = 0
        NewFolder = 1
        RenameFolder = 2
    End Enum

    Public Sub New(ByVal oMailClientStrings As clsEmailClientStrings)
        MyBase.New()
        InitializeComponent()
        MyNew("EmailClientLoc.xml")
        oECTranslation = oMailClientStrings
    End Sub

    Public Sub MyNew(ByVal sLocFile As String)
        Me.txtFolderName.NonLiteraryContext = True
        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(btnOK)
        oFR.SetCancelButton(btnCancel)
        oFR.LocalizeControls(sLocFile, Nothing)
    End Sub

    ' This sub gets the account uid, where the folder needs to be created into or renamed.
    Public Sub RequestInputToFolderOperation(ByVal folderOperation As eFolderOperationType, ByVal originalOrReferenceFolderInfo As FolderNameInfo, ByVal oMailClient As MailClient)
        Dim folderList As New List(Of MailFolder)
        Dim typeImapMailFolder As ImapMailFolder
        ' Both arguments are required; if either is missing, the form is neither reset nor shown.
        If originalOrReferenceFolderInfo Is Nothing OrElse oMailClient Is Nothing Then Exit Sub
        folderOperationType = folderOperation
        ' Clears everything left from the previous request, since the same form instance is reused
        ' and shown again.
        Me.txtFolderName.Text = ""
        Me.parentPath = ""
        Me.lstFolders.Items.Clear()
        Me.lstFolders.Enabled = False
        Me.lblSubFolderOf.Enabled = False
        oFolderInfo = originalOrReferenceFolderInfo
        Select Case folderOperation
            'We allow folder creation only at root level for pop accounts.
            Case eFolderOperationType.NewFolder
                If originalOrReferenceFolderInfo IsNot Nothing AndAlso originalOrReferenceFolderInfo.Type = DirectMailClient.util.FolderType.Imap Then
                    lblSubFolderOf.Enabled = True
                    Me.lstFolders.Enabled = True
                    ' A plain string entry, not a FolderNameInfo. Choosing it makes
                    ' ReturnNewFolderName use the typed text alone, which creates the folder at
                    ' the root.
                    Me.lstFolders.Items.Add("None")
                    ' Only the IMAP folders of the reference folder's account are offered as
                    ' parents. If the account has no entry, the list holds just None.
                    If oMailClient.folders.ImapFoldersDictionary.TryGetValue(oFolderInfo.AccountUID, folderList) Then
                        For Each typeImapMailFolder In folderList
                            Me.lstFolders.Items.Add(New FolderNameInfo(typeImapMailFolder.name, typeImapMailFolder.aliasName, typeImapMailFolder.hierarchySeparator, typeImapMailFolder.type, typeImapMailFolder.accountUID, typeImapMailFolder.accountName))
                        Next
                    End If
                End If
            'Pop accounts do not have hierarchy, so new folder names can never break any hierarchy.
            Case eFolderOperationType.RenameFolder
                ' Also sets parentPath. For example, alias a/b/c with separator / shows c and
                ' stores a/b/, so renaming to d yields a/b/d.
                Me.txtFolderName.Text = ReturnFolderName(oFolderInfo.AliasName, oFolderInfo.HierarchySeparator)
        End Select
        Me.txtFolderName.Focus()
        ShowMe()
    End Sub

    ' in case you have a/b/c/d, it returns d.
    Private Function ReturnFolderName(ByVal fullPath As String, ByVal separator As String) As String
        ' With no separator (a local folder has none), the whole path is the name.
        If String.IsNullOrEmpty(separator) OrElse fullPath.LastIndexOf(separator) < 0 Then
            Return fullPath
        End If
        Try
            ' Takes the text after the last separator, and as a side effect stores the prefix up
            ' to and including it in parentPath. Any exception yields an empty name.
            Dim newFName As String = fullPath.Substring(fullPath.LastIndexOf(separator) + 1)
            parentPath = fullPath.Substring(0, fullPath.LastIndexOf(separator) + 1)
            Return newFName
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Function ReturnNewFolderName() As String
        Dim newFolderName As String = ""
        Dim separator As Char = "/"
        'IMAP does not allow subfolders of none.
        If Me.lstFolders.Items.Count > 0 AndAlso Me.lstFolders.SelectedIndex >= 0 Then
            Dim selectedFolderInfo As FolderNameInfo = TryCast(Me.lstFolders.SelectedItem, FolderNameInfo)
            If selectedFolderInfo IsNot Nothing Then
                separator = selectedFolderInfo.HierarchySeparator
                newFolderName = selectedFolderInfo.AliasName & selectedFolderInfo.HierarchySeparator
                ' Separator characters are removed from the typed text so the new folder stays
                ' exactly one level below the parent. For example, parent Inbox with separator .
                ' and text a.b gives Inbox.ab.
                newFolderName &= Me.txtFolderName.Text.Replace(separator, "")
            Else
                newFolderName = Me.txtFolderName.Text
            End If
        Else
            newFolderName = Me.parentPath & Me.txtFolderName.Text
        End If
        Return newFolderName
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Trimming first makes whitespace-only input count as empty.
        Me.txtFolderName.Text = Me.txtFolderName.Text.Trim()
        Dim sTmp, sMsg As String
        If String.IsNullOrEmpty(Me.txtFolderName.Text) Then
            ' The label's & mnemonic marker is removed so the warning quotes the visible label
            ' text.
            sTmp = oECTranslation.msg_PleaseEnterSomeText.Trim() + " " + oECTranslation.msg_In.Trim() + " " + Me.lblNewFolder.Text.Replace("&", "").Trim() + " " + oECTranslation.msg_TextField.Trim()
            Me.txtFolderName.Focus()
            Pronto.StandardDialogs.MsgBox.ShowMessage(sTmp, sTmp, Pronto.StandardDialogs.MsgBox.enMessageType.XWarning)
        ElseIf Not DirectMailClient.util.IsValidFolderName(Me.txtFolderName.Text) Then
            sMsg = oECTranslation.msg_Error_NotAValidFolderName
            Me.txtFolderName.Focus()
            Pronto.StandardDialogs.MsgBox.ShowMessage(sMsg, sMsg, Pronto.StandardDialogs.MsgBox.enMessageType.XWarning)
        Else
            ' The form is hidden before the event is raised, so handlers run after it has already
            ' left listofShownForms.
            Me.HideMe()
            'If you need to ask for additional params in the future, add it to FolderNameInfo class as a property
            RaiseEvent PerformAFolderOperation(folderOperationType, ReturnNewFolderName(), oFolderInfo)
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HideMe()
    End Sub

    Public Sub ShowMe()
        Me.txtFolderName.Focus()
        ' Removing any existing entry before adding keeps this form's name listed once, however
        ' often ShowMe is called.
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(ByVal item As String) item.CompareTo(Me.Name) = 0)
        End If
        frmDirectEmailClient.listofShownForms.Add(Me.Name)
        Me.Show()
    End Sub

    Public Sub HideMe()
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            ' Removes every entry with this form's name, so a hidden form is never listed as
            ' shown.
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(ByVal item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    Private Sub frmFolder_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Public flag other code can read to learn whether this form currently has activation.
        Me.bFormActive = True
    End Sub

    Private Sub frmFolder_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        Me.bFormActive = False
    End Sub
End Class
