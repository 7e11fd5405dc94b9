' Works on a separate MailAttachments collection filled from the open message, so Add and Remove
' do not change the message until OK hands the collection back. Files are never written here:
' saving leaves the form only as events carrying the message, a list index and the path chosen in
' the asynchronous save dialog. Show must run first, because it sets oOpenEmail and the collection
' that every button uses. ShowMe and HideMe keep this form's name in the main form's list of shown
' forms.
Imports DirectMailClient
Imports Pronto.StandardDialogs

''' <summary>
''' The attachments of an open e-mail. A new e-mail's list is edited (Add, Remove) and handed back on
''' OK; a received e-mail's attachments are saved, one or all of them, into a chosen place.
''' </summary>
Public Class frmAttachments

    Public Event UpdatedAttachmentsList(ByVal attachmentsList As MailAttachments)
    Public Event SaveAttachment(ByVal msg As MailMessage, ByVal attachmentNumber As Integer, ByVal destinationFileNameAndPath As String)
    Public Event SaveAllAttachments(ByVal msg As MailMessage, ByVal destinationPath As String)

    Public bFormActive As Boolean = False
    Public oOpenEmail As util.OpenEmailInfo
    Private oAttachments As MailAttachments
    Private WithEvents oFR As Pronto.FormReader
    Private WithEvents oOpenFileDlg As OpenFileDlg
    Private WithEvents oSaveDlg As SaveAsDlg
    ''' <summary>
    ''' Tells the shared save dialog's done handler whether Save or Save all opened it, and so
    ''' whether it gets back a file or a folder.
    ''' </summary>
    Private bSaveAll As Boolean

    Public Sub New()
        InitializeComponent()
        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(btnOK)
        oFR.SetCancelButton(btnOK)
        oFR.LocalizeControls("EmailClientLoc.xml", Nothing)
    End Sub

    Public Overloads Sub Show(ByVal openEmail As util.OpenEmailInfo, ByVal oStrings As clsEmailClientStrings)
        oOpenEmail = openEmail
        ' A new collection, so RemoveAt below leaves the message's own attachment list untouched.
        oAttachments = New MailAttachments
        oAttachments.AddRange(openEmail.openEmailMessage.attachmentsList)
        ' Only a new e-mail can be edited and only a received one can be saved, so each button
        ' pair is the opposite of the other.
        btnAdd.Enabled = openEmail.isNewEmail
        btnRemove.Enabled = openEmail.isNewEmail
        btnSave.Enabled = Not openEmail.isNewEmail
        btnSaveAll.Enabled = Not openEmail.isNewEmail
        FillList()
        lstAttachments.Focus()
        ShowMe()
    End Sub

    Private Sub FillList()
        lstAttachments.Items.Clear()
        For Each a As MailAttachment In oAttachments
            lstAttachments.Items.Add(a.FileName)
        Next
        ' The first entry is selected so that Save and Remove have a target right away.
        If lstAttachments.Items.Count > 0 Then lstAttachments.SelectedIndex = 0
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        If oOpenFileDlg Is Nothing Then
            oOpenFileDlg = New OpenFileDlg()
            oOpenFileDlg.Directory = Pronto.Strings.Pathes.StorageCard
        End If
        oOpenFileDlg.Show()
    End Sub

    Private Sub oOpenFileDlg_done(ByVal result As OpenFileDlg.enButton, ByVal fullname As String) Handles oOpenFileDlg.done
        ' A cancelled dialog or a path that no longer exists adds nothing.
        If result <> OpenFileDlg.enButton.OK OrElse Not IO.File.Exists(fullname) Then Return
        Dim oAttachment As New MailAttachment
        oAttachment.FileName = IO.Path.GetFileName(fullname)
        oAttachment.FilePath = IO.Path.GetDirectoryName(fullname)
        oAttachment.SizeInKBytes = New IO.FileInfo(fullname).Length.ToString
        oAttachments.Add(oAttachment)
        FillList()
        ' FillList selects the first entry, so this moves the selection onto the file just added.
        lstAttachments.SelectedIndex = lstAttachments.Items.Count - 1
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
        If lstAttachments.SelectedIndex < 0 Then Return
        ' List positions match collection positions because FillList adds the entries in
        ' collection order.
        oAttachments.RemoveAt(lstAttachments.SelectedIndex)
        FillList()
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        If lstAttachments.SelectedIndex < 0 Then Return
        bSaveAll = False
        ' The attachment's own name is offered as the default file name.
        ShowSaveDialog(oAttachments(lstAttachments.SelectedIndex).FileName)
    End Sub

    Private Sub btnSaveAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveAll.Click
        If oAttachments.Count = 0 Then Return
        bSaveAll = True
        ShowSaveDialog("")
    End Sub

    Private Sub ShowSaveDialog(ByVal sFileName As String)
        If oSaveDlg Is Nothing Then
            oSaveDlg = New SaveAsDlg()
            oSaveDlg.Directory = Pronto.Strings.Pathes.StorageCard
        End If
        ' Set on every call because one dialog serves both buttons: Save all picks a folder, Save
        ' picks a file.
        oSaveDlg.FileFilter.ShowFoldersOnly = bSaveAll
        oSaveDlg.Show(sFileName)
    End Sub

    ''' <summary>Save all takes the chosen folder, Save the chosen file.</summary>
    Private Sub oSaveDlg_done(ByVal result As SaveAsDlg.enButton, ByVal fullname As String) Handles oSaveDlg.done
        If result <> SaveAsDlg.enButton.OK Then Return
        If bSaveAll Then
            RaiseEvent SaveAllAttachments(oOpenEmail.openEmailMessage, fullname)
        ElseIf lstAttachments.SelectedIndex >= 0 Then
            ' The index is the list position. For a received e-mail Remove is disabled, so it
            ' still matches the message's attachment order.
            RaiseEvent SaveAttachment(oOpenEmail.openEmailMessage, lstAttachments.SelectedIndex, fullname)
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        HideMe()
        ' Hidden first. The edited list is sent back only for a new e-mail, because a received
        ' e-mail's list cannot change.
        If oOpenEmail IsNot Nothing AndAlso oOpenEmail.isNewEmail Then RaiseEvent UpdatedAttachmentsList(oAttachments)
    End Sub

    Public Sub ShowMe()
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            ' Every earlier entry for this name is removed, so the name ends up in the list once,
            ' at its end.
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        frmDirectEmailClient.listofShownForms.Add(Me.Name)
        Me.Show()
    End Sub

    Public Sub HideMe()
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    Private Sub frmAttachments_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        bFormActive = True
    End Sub

    Private Sub frmAttachments_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Deactivate
        bFormActive = False
    End Sub

End Class
