<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Find_NW
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BT_cancel = New System.Windows.Forms.Button
        Me.BT_UseThis = New System.Windows.Forms.Button
        Me.LB_VisibleNW = New System.Windows.Forms.ListBox
        Me.L_VisibleNW = New System.Windows.Forms.Label
        Me.BT_Refresh = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'BT_cancel
        '
        Me.BT_cancel.Location = New System.Drawing.Point(203, 160)
        Me.BT_cancel.Name = "BT_cancel"
        Me.BT_cancel.Size = New System.Drawing.Size(72, 20)
        Me.BT_cancel.TabIndex = 11
        Me.BT_cancel.Text = "cancel"
        '
        'BT_UseThis
        '
        Me.BT_UseThis.Location = New System.Drawing.Point(16, 160)
        Me.BT_UseThis.Name = "BT_UseThis"
        Me.BT_UseThis.Size = New System.Drawing.Size(151, 20)
        Me.BT_UseThis.TabIndex = 10
        Me.BT_UseThis.Text = "use this network"
        '
        'LB_VisibleNW
        '
        Me.LB_VisibleNW.Location = New System.Drawing.Point(16, 31)
        Me.LB_VisibleNW.Name = "LB_VisibleNW"
        Me.LB_VisibleNW.Size = New System.Drawing.Size(274, 98)
        Me.LB_VisibleNW.TabIndex = 24
        '
        'L_VisibleNW
        '
        Me.L_VisibleNW.Location = New System.Drawing.Point(16, 5)
        Me.L_VisibleNW.Name = "L_VisibleNW"
        Me.L_VisibleNW.Size = New System.Drawing.Size(274, 20)
        Me.L_VisibleNW.Text = "visible networks"
        '
        'BT_Refresh
        '
        Me.BT_Refresh.Location = New System.Drawing.Point(16, 134)
        Me.BT_Refresh.Name = "BT_Refresh"
        Me.BT_Refresh.Size = New System.Drawing.Size(151, 20)
        Me.BT_Refresh.TabIndex = 25
        Me.BT_Refresh.Text = "refresh"
        '
        'Find_NW
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Refresh)
        Me.Controls.Add(Me.L_VisibleNW)
        Me.Controls.Add(Me.LB_VisibleNW)
        Me.Controls.Add(Me.BT_cancel)
        Me.Controls.Add(Me.BT_UseThis)
        Me.Name = "Find_NW"
        Me.Text = "Find_NW"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BT_cancel As System.Windows.Forms.Button
    Friend WithEvents BT_UseThis As System.Windows.Forms.Button
    Friend WithEvents LB_VisibleNW As System.Windows.Forms.ListBox
    Friend WithEvents L_VisibleNW As System.Windows.Forms.Label
    Friend WithEvents BT_Refresh As System.Windows.Forms.Button

End Class
