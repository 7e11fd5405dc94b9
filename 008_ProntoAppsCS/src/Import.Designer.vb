Partial Class Import
    Inherits System.Windows.Forms.Form

    'Form-Überschreibungen bereinigen Komponenten.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents TB_File As Pronto.Controls.TextBox
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_File As System.Windows.Forms.Label
    Friend WithEvents CB_Delete As System.Windows.Forms.CheckBox
    Friend WithEvents BT_Browse As System.Windows.Forms.Button

    'Wird vom Windows Form-Designer benötigt.
    Friend WithEvents BT_OK As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BT_Cancel = New System.Windows.Forms.Button()
        Me.L_File = New System.Windows.Forms.Label()
        Me.TB_File = New Pronto.Controls.TextBox()
        Me.CB_Delete = New System.Windows.Forms.CheckBox()
        Me.BT_OK = New System.Windows.Forms.Button()
        Me.BT_Browse = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(184, 152)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(72, 20)
        Me.BT_Cancel.TabIndex = 6
        Me.BT_Cancel.Text = "cancel"
        '
        'L_File
        '
        Me.L_File.Location = New System.Drawing.Point(13, 66)
        Me.L_File.Name = "L_File"
        Me.L_File.Size = New System.Drawing.Size(291, 20)
        Me.L_File.Text = "import from file:"
        '
        'TB_File
        '
        Me.TB_File.Location = New System.Drawing.Point(13, 89)
        Me.TB_File.Name = "TB_File"
        Me.TB_File.NonLiteraryContext = True
        Me.TB_File.ReadOnly = True
        Me.TB_File.Size = New System.Drawing.Size(291, 23)
        Me.TB_File.TabIndex = 4
        '
        'CB_Delete
        '
        Me.CB_Delete.Location = New System.Drawing.Point(13, 17)
        Me.CB_Delete.Name = "CB_Delete"
        Me.CB_Delete.Size = New System.Drawing.Size(298, 20)
        Me.CB_Delete.TabIndex = 3
        Me.CB_Delete.Text = "delete actual appointments before importing"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(64, 152)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 1
        Me.BT_OK.Text = "OK"
        '
        'BT_Browse
        '
        Me.BT_Browse.Location = New System.Drawing.Point(13, 119)
        Me.BT_Browse.Name = "BT_Browse"
        Me.BT_Browse.Size = New System.Drawing.Size(72, 20)
        Me.BT_Browse.TabIndex = 7
        Me.BT_Browse.Text = "browse"
        '
        'Import
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.BT_Browse)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.CB_Delete)
        Me.Controls.Add(Me.TB_File)
        Me.Controls.Add(Me.L_File)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Name = "Import"
        Me.Text = "Import Appointments"
        Me.ResumeLayout(False)

    End Sub

End Class
