Partial Public Class DeleteElementOrSeries
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents BT_WholeSeries As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents BT_ThisElement As System.Windows.Forms.Button

    'Required by the Windows Form Designer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.BT_WholeSeries = New System.Windows.Forms.Button
        Me.BT_ThisElement = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'BT_WholeSeries
        '
        Me.BT_WholeSeries.Location = New System.Drawing.Point(48, 69)
        Me.BT_WholeSeries.Name = "BT_WholeSeries"
        Me.BT_WholeSeries.Size = New System.Drawing.Size(202, 20)
        Me.BT_WholeSeries.TabIndex = 6
        Me.BT_WholeSeries.Text = "delete whole series"
        '
        'BT_ThisElement
        '
        Me.BT_ThisElement.Location = New System.Drawing.Point(48, 29)
        Me.BT_ThisElement.Name = "BT_ThisElement"
        Me.BT_ThisElement.Size = New System.Drawing.Size(202, 20)
        Me.BT_ThisElement.TabIndex = 1
        Me.BT_ThisElement.Text = "delete this element"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(114, 134)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(72, 20)
        Me.BT_Cancel.TabIndex = 7
        Me.BT_Cancel.Text = "cancel"
        '
        'DeleteElementOrSeries
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_ThisElement)
        Me.Controls.Add(Me.BT_WholeSeries)
        Me.Name = "DeleteElementOrSeries"
        Me.Text = "Delete element or series?"
        Me.ResumeLayout(False)

    End Sub

End Class
