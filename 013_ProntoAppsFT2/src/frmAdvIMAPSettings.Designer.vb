<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdvIMAPSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lstFoldersForDraft = New System.Windows.Forms.ListBox
        Me.lstFoldersForSent = New System.Windows.Forms.ListBox
        Me.lstFoldersForTrash = New System.Windows.Forms.ListBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblSelectDraftsFolder = New System.Windows.Forms.Label
        Me.lblSelectSentFolder = New System.Windows.Forms.Label
        Me.lblSelectTrashFolder = New System.Windows.Forms.Label
        Me.lblSelectInboxFolder = New System.Windows.Forms.Label
        Me.lstFoldersForInbox = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'lstFoldersForDraft
        '
        Me.lstFoldersForDraft.Location = New System.Drawing.Point(14, 58)
        Me.lstFoldersForDraft.Name = "lstFoldersForDraft"
        Me.lstFoldersForDraft.Size = New System.Drawing.Size(231, 18)
        Me.lstFoldersForDraft.TabIndex = 1
        '
        'lstFoldersForSent
        '
        Me.lstFoldersForSent.Location = New System.Drawing.Point(14, 100)
        Me.lstFoldersForSent.Name = "lstFoldersForSent"
        Me.lstFoldersForSent.Size = New System.Drawing.Size(231, 18)
        Me.lstFoldersForSent.TabIndex = 2
        '
        'lstFoldersForTrash
        '
        Me.lstFoldersForTrash.Location = New System.Drawing.Point(14, 141)
        Me.lstFoldersForTrash.Name = "lstFoldersForTrash"
        Me.lstFoldersForTrash.Size = New System.Drawing.Size(231, 18)
        Me.lstFoldersForTrash.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(49, 165)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(40, 17)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(159, 165)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(51, 17)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        '
        'lblSelectDraftsFolder
        '
        Me.lblSelectDraftsFolder.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSelectDraftsFolder.Location = New System.Drawing.Point(3, 43)
        Me.lblSelectDraftsFolder.Name = "lblSelectDraftsFolder"
        Me.lblSelectDraftsFolder.Size = New System.Drawing.Size(114, 12)
        Me.lblSelectDraftsFolder.Text = "Select the folder for draft messages:"
        '
        'lblSelectSentFolder
        '
        Me.lblSelectSentFolder.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSelectSentFolder.Location = New System.Drawing.Point(0, 85)
        Me.lblSelectSentFolder.Name = "lblSelectSentFolder"
        Me.lblSelectSentFolder.Size = New System.Drawing.Size(159, 12)
        Me.lblSelectSentFolder.Text = "Select the folder for sent messages:"
        '
        'lblSelectTrashFolder
        '
        Me.lblSelectTrashFolder.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSelectTrashFolder.Location = New System.Drawing.Point(0, 128)
        Me.lblSelectTrashFolder.Name = "lblSelectTrashFolder"
        Me.lblSelectTrashFolder.Size = New System.Drawing.Size(142, 10)
        Me.lblSelectTrashFolder.Text = "Select the folder for deleted messages:"
        '
        'lblSelectInboxFolder
        '
        Me.lblSelectInboxFolder.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSelectInboxFolder.Location = New System.Drawing.Point(3, 5)
        Me.lblSelectInboxFolder.Name = "lblSelectInboxFolder"
        Me.lblSelectInboxFolder.Size = New System.Drawing.Size(114, 12)
        Me.lblSelectInboxFolder.Text = "Select the inbox folder"
        '
        'lstFoldersForInbox
        '
        Me.lstFoldersForInbox.Location = New System.Drawing.Point(14, 20)
        Me.lstFoldersForInbox.Name = "lstFoldersForInbox"
        Me.lstFoldersForInbox.Size = New System.Drawing.Size(231, 18)
        Me.lstFoldersForInbox.TabIndex = 0
        '
        'frmAdvIMAPSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(253, 186)
        Me.Controls.Add(Me.lblSelectInboxFolder)
        Me.Controls.Add(Me.lstFoldersForInbox)
        Me.Controls.Add(Me.lblSelectTrashFolder)
        Me.Controls.Add(Me.lblSelectSentFolder)
        Me.Controls.Add(Me.lblSelectDraftsFolder)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lstFoldersForTrash)
        Me.Controls.Add(Me.lstFoldersForSent)
        Me.Controls.Add(Me.lstFoldersForDraft)
        Me.Name = "frmAdvIMAPSettings"
        Me.Text = "Advanced IMAP settings"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstFoldersForDraft As System.Windows.Forms.ListBox
    Friend WithEvents lstFoldersForSent As System.Windows.Forms.ListBox
    Friend WithEvents lstFoldersForTrash As System.Windows.Forms.ListBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblSelectDraftsFolder As System.Windows.Forms.Label
    Friend WithEvents lblSelectSentFolder As System.Windows.Forms.Label
    Friend WithEvents lblSelectTrashFolder As System.Windows.Forms.Label
    Friend WithEvents lblSelectInboxFolder As System.Windows.Forms.Label
    Friend WithEvents lstFoldersForInbox As System.Windows.Forms.ListBox
End Class
