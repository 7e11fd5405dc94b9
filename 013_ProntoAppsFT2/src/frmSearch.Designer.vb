<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<CLSCompliant(False)> _
Partial Class frmSearch
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lstSearchCriteria = New System.Windows.Forms.ListBox
        Me.lblSearchBy = New System.Windows.Forms.Label
        Me.lblSearchFor = New System.Windows.Forms.Label
        Me.txtSearchText = New System.Windows.Forms.TextBox
        Me.btnSearch = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.chkOnlyUnread = New System.Windows.Forms.CheckBox
        Me.chkOnlyAnswered = New System.Windows.Forms.CheckBox
        Me.chkOnlyForwarded = New System.Windows.Forms.CheckBox
        Me.btnShowAllMessages = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lstSearchCriteria
        '
        Me.lstSearchCriteria.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lstSearchCriteria.Location = New System.Drawing.Point(16, 39)
        Me.lstSearchCriteria.Name = "lstSearchCriteria"
        Me.lstSearchCriteria.Size = New System.Drawing.Size(120, 24)
        Me.lstSearchCriteria.TabIndex = 3
        '
        'lblSearchBy
        '
        Me.lblSearchBy.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSearchBy.Location = New System.Drawing.Point(0, 25)
        Me.lblSearchBy.Name = "lblSearchBy"
        Me.lblSearchBy.Size = New System.Drawing.Size(82, 14)
        Me.lblSearchBy.Text = "Search by:"
        '
        'lblSearchFor
        '
        Me.lblSearchFor.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSearchFor.Location = New System.Drawing.Point(142, 42)
        Me.lblSearchFor.Name = "lblSearchFor"
        Me.lblSearchFor.Size = New System.Drawing.Size(82, 13)
        Me.lblSearchFor.Text = "Search for:"
        '
        'txtSearchText
        '
        Me.txtSearchText.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtSearchText.Location = New System.Drawing.Point(153, 52)
        Me.txtSearchText.Name = "txtSearchText"
        Me.txtSearchText.Size = New System.Drawing.Size(158, 18)
        Me.txtSearchText.TabIndex = 8
        '
        'btnSearch
        '
        Me.btnSearch.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnSearch.Location = New System.Drawing.Point(17, 100)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(65, 14)
        Me.btnSearch.TabIndex = 9
        Me.btnSearch.Text = "Search"
        '
        'btnClose
        '
        Me.btnClose.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnClose.Location = New System.Drawing.Point(208, 100)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(65, 14)
        Me.btnClose.TabIndex = 10
        Me.btnClose.Text = "Close"
        '
        'chkOnlyUnread
        '
        Me.chkOnlyUnread.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkOnlyUnread.Location = New System.Drawing.Point(3, 74)
        Me.chkOnlyUnread.Name = "chkOnlyUnread"
        Me.chkOnlyUnread.Size = New System.Drawing.Size(78, 18)
        Me.chkOnlyUnread.TabIndex = 14
        Me.chkOnlyUnread.Text = "Only unread"
        '
        'chkOnlyAnswered
        '
        Me.chkOnlyAnswered.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkOnlyAnswered.Location = New System.Drawing.Point(81, 74)
        Me.chkOnlyAnswered.Name = "chkOnlyAnswered"
        Me.chkOnlyAnswered.Size = New System.Drawing.Size(93, 20)
        Me.chkOnlyAnswered.TabIndex = 15
        Me.chkOnlyAnswered.Text = "Only answered"
        '
        'chkOnlyForwarded
        '
        Me.chkOnlyForwarded.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkOnlyForwarded.Location = New System.Drawing.Point(168, 74)
        Me.chkOnlyForwarded.Name = "chkOnlyForwarded"
        Me.chkOnlyForwarded.Size = New System.Drawing.Size(93, 20)
        Me.chkOnlyForwarded.TabIndex = 16
        Me.chkOnlyForwarded.Text = "Only forwarded"
        '
        'btnShowAllMessages
        '
        Me.btnShowAllMessages.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnShowAllMessages.Location = New System.Drawing.Point(100, 100)
        Me.btnShowAllMessages.Name = "btnShowAllMessages"
        Me.btnShowAllMessages.Size = New System.Drawing.Size(90, 14)
        Me.btnShowAllMessages.TabIndex = 19
        Me.btnShowAllMessages.Text = "Show all messages"
        '
        'frmSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(318, 121)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnShowAllMessages)
        Me.Controls.Add(Me.chkOnlyForwarded)
        Me.Controls.Add(Me.chkOnlyAnswered)
        Me.Controls.Add(Me.chkOnlyUnread)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.txtSearchText)
        Me.Controls.Add(Me.lblSearchFor)
        Me.Controls.Add(Me.lblSearchBy)
        Me.Controls.Add(Me.lstSearchCriteria)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSearch"
        Me.Text = "Search"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lstSearchCriteria As System.Windows.Forms.ListBox
    Friend WithEvents lblSearchBy As System.Windows.Forms.Label
    Friend WithEvents lblSearchFor As System.Windows.Forms.Label
    Friend WithEvents txtSearchText As System.Windows.Forms.TextBox
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents chkOnlyUnread As System.Windows.Forms.CheckBox
    Friend WithEvents chkOnlyAnswered As System.Windows.Forms.CheckBox
    Friend WithEvents chkOnlyForwarded As System.Windows.Forms.CheckBox
    Friend WithEvents btnShowAllMessages As System.Windows.Forms.Button
End Class
