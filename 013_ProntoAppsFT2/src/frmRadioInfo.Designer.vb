Partial Class frmRadioInfo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lstRadioInfo As System.Windows.Forms.ListBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lstRadioInfo = New System.Windows.Forms.ListBox
        Me.btnClose = New System.Windows.Forms.Button
        '
        'lstRadioInfo
        '
        Me.lstRadioInfo.Location = New System.Drawing.Point(4, 4)
        Me.lstRadioInfo.Size = New System.Drawing.Size(180, 100)
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(52, 108)
        Me.btnClose.Text = "Close"
        '
        'frmRadioInfo
        '
        Me.ClientSize = New System.Drawing.Size(194, 132)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lstRadioInfo)
        Me.Text = "Radio station info"
    End Sub

End Class
