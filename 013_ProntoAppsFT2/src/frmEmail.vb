' Shows the header fields of an opened received e-mail and lets the user switch to its body, open
' the attachments form, save the selected attachment or close the message. Show copies the message
' fields into the controls and keeps the OpenEmailInfo for the buttons to use. Saving goes through
' a save dialog whose done event raises OnSaveAttachment with the attachment at the list's
' selected index. ShowMe and HideMe keep this form's name in the shared shown-forms list on
' frmDirectEmailClient.
Imports DirectMailClient
Imports Pronto.StandardDialogs

''' <summary>
''' The header of a received e-mail whose text is open in the editor: sender, recipients, subject,
''' date and attachments. Body goes to the text, Attachments to the attachments form, Close closes
''' the e-mail.
''' </summary>
Public Class frmEmail

    ''' <summary>
    ''' Raised after the form is already hidden, carrying the data stored by Show.
    ''' </summary>
    Public Event OnEmailClose(ByVal oOpenEmailData As util.OpenEmailInfo)
    Public Event OnSaveAttachment(ByVal oAttachment As MailAttachment, ByVal sFileWithPath As String)

    ''' <summary>
    ''' Set by Activated and cleared by Deactivate.
    ''' </summary>
    Public bFormActive As Boolean = False
    Public openEmailData As util.OpenEmailInfo
    Private oEmailClientStrings As clsEmailClientStrings
    Private fAttachments As frmAttachments
    Private WithEvents oFR As Pronto.FormReader
    Private WithEvents oSaveDlg As SaveAsDlg

    Public Sub New(ByVal formAttachments As frmAttachments)
        InitializeComponent()
        fAttachments = formAttachments
        oFR = New Pronto.FormReader(Me, False)
        oFR.SetCancelButton(btnClose)
        oFR.LocalizeControls("EmailClientLoc.xml", Nothing)
    End Sub

    Public Overloads Sub Show(ByVal openEmail As util.OpenEmailInfo, ByVal bSetFocusToSubject As Boolean, ByVal oStrings As clsEmailClientStrings, Optional ByVal bForceFocusOnSubject As Boolean = False)
        openEmailData = openEmail
        oEmailClientStrings = oStrings
        With openEmail.openEmailMessage
            txtFrom.Text = .from
            txtTo.Text = .toField
            txtCc.Text = .cc
            txtSubject.Text = .subject
            ' Date and time both come from dateMsg, joined by one space.
            txtDate.Text = Pronto.DateTime.Date2Str(.dateMsg) & " " & Pronto.DateTime.Time2HMSStr(.dateMsg)
            lstAttachments.Items.Clear()
            ' Items are added in attachmentsList order, so a list index is also an index into
            ' attachmentsList, which oSaveDlg_done relies on.
            For Each a As MailAttachment In .attachmentsList
                lstAttachments.Items.Add(a.FileName)
            Next
            ' With no attachments SelectedIndex stays -1, and saving then does nothing.
            If lstAttachments.Items.Count > 0 Then lstAttachments.SelectedIndex = 0
        End With
        ' Either flag puts focus on the subject; otherwise focus goes to the sender.
        If bSetFocusToSubject OrElse bForceFocusOnSubject Then
            Me.ActiveControl = txtSubject
        Else
            Me.ActiveControl = txtFrom
        End If
        ShowMe()
    End Sub

    Private Sub btnBody_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBody.Click
        HideMe()
        openEmailData.Editor_OpenMailParams.Show()
    End Sub

    Private Sub btnAttachments_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAttachments.Click
        fAttachments.Show(openEmailData, oEmailClientStrings)
    End Sub

    Private Sub btnSaveAttachment_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveAttachment.Click
        If lstAttachments.SelectedIndex < 0 Then Return
        ' The dialog is created once and reused, and its directory is set only at creation.
        If oSaveDlg Is Nothing Then
            oSaveDlg = New SaveAsDlg()
            oSaveDlg.Directory = Pronto.Strings.Pathes.StorageCard
        End If
        oSaveDlg.Show(lstAttachments.SelectedItem.ToString())
    End Sub

    Private Sub oSaveDlg_done(ByVal result As SaveAsDlg.enButton, ByVal fullname As String) Handles oSaveDlg.done
        ' The selection is read when the dialog finishes, so the attachment raised is whichever
        ' one is selected at that moment.
        If result <> SaveAsDlg.enButton.OK OrElse lstAttachments.SelectedIndex < 0 Then Return
        RaiseEvent OnSaveAttachment(openEmailData.openEmailMessage.attachmentsList(lstAttachments.SelectedIndex), fullname)
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        HideMe()
        RaiseEvent OnEmailClose(openEmailData)
    End Sub

    Public Sub ShowMe()
        ' Removing every entry with this name before adding it leaves exactly one entry after
        ' ShowMe.
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        frmDirectEmailClient.listofShownForms.Add(Me.Name)
        Me.Show()
        Me.BringToFront()
    End Sub

    Public Sub HideMe()
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    Private Sub frmEmail_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        bFormActive = True
    End Sub

    Private Sub frmEmail_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Deactivate
        bFormActive = False
    End Sub

End Class
