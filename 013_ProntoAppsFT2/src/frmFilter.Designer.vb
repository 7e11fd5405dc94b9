<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFilter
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lstActions = New System.Windows.Forms.ListBox
        Me.lblFilterName = New System.Windows.Forms.Label
        Me.txtFilterName = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.lblActions = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.ListBox2 = New System.Windows.Forms.ListBox
        Me.btnInsert = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lstActions
        '
        Me.lstActions.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lstActions.Location = New System.Drawing.Point(26, 27)
        Me.lstActions.Name = "lstActions"
        Me.lstActions.Size = New System.Drawing.Size(289, 57)
        Me.lstActions.TabIndex = 0
        '
        'lblFilterName
        '
        Me.lblFilterName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblFilterName.Location = New System.Drawing.Point(7, 3)
        Me.lblFilterName.Name = "lblFilterName"
        Me.lblFilterName.Size = New System.Drawing.Size(58, 18)
        Me.lblFilterName.Text = "Filter name:"
        '
        'txtFilterName
        '
        Me.txtFilterName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtFilterName.Location = New System.Drawing.Point(61, 3)
        Me.txtFilterName.Name = "txtFilterName"
        Me.txtFilterName.Size = New System.Drawing.Size(254, 18)
        Me.txtFilterName.TabIndex = 2
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.Button1.Location = New System.Drawing.Point(135, 174)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(45, 20)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "Button1"
        '
        'Button2
        '
        Me.Button2.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.Button2.Location = New System.Drawing.Point(186, 174)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(45, 20)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "Button2"
        '
        'lblActions
        '
        Me.lblActions.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblActions.Location = New System.Drawing.Point(7, 22)
        Me.lblActions.Name = "lblActions"
        Me.lblActions.Size = New System.Drawing.Size(37, 11)
        Me.lblActions.Text = "Actions"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.Location = New System.Drawing.Point(7, 92)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(37, 10)
        Me.Label3.Text = "Label3"
        '
        'ListBox2
        '
        Me.ListBox2.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.ListBox2.Location = New System.Drawing.Point(26, 105)
        Me.ListBox2.Name = "ListBox2"
        Me.ListBox2.Size = New System.Drawing.Size(289, 46)
        Me.ListBox2.TabIndex = 9
        '
        'btnInsert
        '
        Me.btnInsert.Location = New System.Drawing.Point(102, 87)
        Me.btnInsert.Name = "btnInsert"
        Me.btnInsert.Size = New System.Drawing.Size(89, 17)
        Me.btnInsert.TabIndex = 10
        Me.btnInsert.Text = "Insert action"
        '
        'frmFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(318, 195)
        Me.Controls.Add(Me.btnInsert)
        Me.Controls.Add(Me.ListBox2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblActions)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.txtFilterName)
        Me.Controls.Add(Me.lblFilterName)
        Me.Controls.Add(Me.lstActions)
        Me.Name = "frmFilter"
        Me.Text = "frmFilter"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstActions As System.Windows.Forms.ListBox
    Friend WithEvents lblFilterName As System.Windows.Forms.Label
    Friend WithEvents txtFilterName As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents lblActions As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ListBox2 As System.Windows.Forms.ListBox
    Friend WithEvents btnInsert As System.Windows.Forms.Button
End Class
