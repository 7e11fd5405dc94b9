Partial Class JumpToDate
    Inherits System.Windows.Forms.Form

    'Form-Überschreibungen bereinigen Komponenten.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents TB_Date As Pronto.Controls.TextBox
    Friend WithEvents L_Date As System.Windows.Forms.Label

    'Wird vom Windows Form-Designer benötigt.
    Friend WithEvents BT_OK As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BT_Cancel = New System.Windows.Forms.Button()
        Me.TB_Date = New Pronto.Controls.TextBox()
        Me.L_Date = New System.Windows.Forms.Label()
        Me.BT_OK = New System.Windows.Forms.Button()
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(184, 88)
        Me.BT_Cancel.Text = "cancel"

        '
        'TB_Date
        '
        Me.TB_Date.Location = New System.Drawing.Point(176, 32)
        Me.TB_Date.Size = New System.Drawing.Size(128, 20)
        Me.TB_Date.Text = ""
        '
        'L_Date
        '
        Me.L_Date.Location = New System.Drawing.Point(8, 32)
        Me.L_Date.Size = New System.Drawing.Size(160, 20)
        Me.L_Date.Text = "date:"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(40, 88)
        Me.BT_OK.Text = "OK"
        '
        'JumpToDate
        '
        Me.ClientSize = New System.Drawing.Size(314, 128)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.L_Date)
        Me.Controls.Add(Me.TB_Date)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Text = "jump to:"

    End Sub
End Class
