' Declares the controls, timers, constants and shared state of a maximized, auto-scrolling Wifi
' form, and lays the controls out in InitializeComponent with DPI scaling. The WithEvents controls
' and timers stay Nothing until InitializeComponent creates them, so no handler bound to them can
' fire before that. Shared fields such as the adapter, NWdefs, strings, frmFind and the
' chip-switch state hold one value for all instances. The ping, test and queue fields belong to
' each form.
Imports OpenNETCF.Net.NetworkInformation

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Wifi : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent never assigns this, so it stays Nothing unless other code sets it, and
    ''' Dispose then skips it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents BT_OK As System.Windows.Forms.Button
    ''' <summary>
    ''' Read-only. Its content and label are flagged for the reading voice.
    ''' </summary>
    Friend WithEvents TB_Status As Pronto.Controls.TextBox
    Friend WithEvents L_Status As System.Windows.Forms.Label
    Friend WithEvents BT_Edit As System.Windows.Forms.Button
    Friend WithEvents BT_Details As System.Windows.Forms.Button
    ''' <summary>
    ''' Top row: this check box spans x = 14 to 248, leaving room for the Test button at x = 264.
    ''' </summary>
    Friend WithEvents CB_Power As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Sits at (4, 55), 209 by 82 pixels, with its caption label just above it at y = 42.
    ''' </summary>
    Friend WithEvents LB_NWDefinitions As System.Windows.Forms.ListBox
    Friend WithEvents L_NWDefinitions As System.Windows.Forms.Label
    ''' <summary>
    ''' Ticks every 1000 ms once enabled.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' The five item buttons form one column at x = 214 beside the list, each 19 pixels below the
    ''' last: new at 55, edit at 74, deactivate at 93, activate at 112, delete at 131.
    ''' </summary>
    Friend WithEvents BT_New As System.Windows.Forms.Button
    Friend WithEvents BT_Deactivate As System.Windows.Forms.Button
    Friend WithEvents BT_Activate As System.Windows.Forms.Button
    Friend WithEvents BT_Delete As System.Windows.Forms.Button
    ''' <summary>
    ''' Shares row y = 150 with BT_OK. The check box ends at x = 213, and OK begins at 214.
    ''' </summary>
    Friend WithEvents CB_NotifyBackgroundStatusChangesAsSystemMsg As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Interval is 60000 ms, one tick per minute. Like the other timers it stays disabled until
    ''' Enabled is set.
    ''' </summary>
    Friend WithEvents TimerPollUnusedWLAN As System.Windows.Forms.Timer
    Friend WithEvents BT_Test As System.Windows.Forms.Button
    ''' <summary>
    ''' Ticks every 2000 ms once enabled.
    ''' </summary>
    Friend WithEvents TimerPing As System.Windows.Forms.Timer
    ''' <summary>
    ''' Ticks every 1000 ms once enabled, the same interval as Timer1.
    ''' </summary>
    Friend WithEvents Timer_test As System.Windows.Forms.Timer

    Private m_Testadapter_WirelessZeroConfigNetworkInterface As OpenNETCF.Net.NetworkInformation.WirelessZeroConfigNetworkInterface
    Private m_TestqueueTestData As Queue

    Friend WithEvents frmDetails As Wifi_Details
    Friend Shared frmFind As Find_NW

    ''' <summary>
    ''' Shared, so every Wifi instance sees the same adapter. It stays Nothing until something
    ''' assigns it, so each reader must check for Nothing first.
    ''' </summary>
    Friend Shared adapter_WirelessZeroConfigNetworkInterface As _
        OpenNETCF.Net.NetworkInformation.WirelessZeroConfigNetworkInterface = Nothing

#Region " general "

    Public Const C_WLAN_ADAPTERNAME_PRONTO As String = "BGW1"

    Public Const XML_USERDEFS As String = "Wifi_Settings.xml"
    Public Const XML_USERDEFS_SECTION_SETTINGS As String = "Settings"
    Public Const C_WIFI_LANG_XML As String = "Wifi.xml"

    ''' <summary>
    ''' Holds only the first octet and its dot, so a prefix test against it matches every address
    ''' that starts with 169.
    ''' </summary>
    Public Const C_APIPA_IP_START As String = "169."

    Public objclsLog As clsLog
    Friend Shared strings As Wifi_Strings
    Dim objclsWifiSettings As clsWifiSettings
    Friend Shared NWdefs As List(Of clsNetworkDefinition)
    ''' <summary>
    ''' Starts at 0 and is shared across instances, like NWdefs.
    ''' </summary>
    Friend Shared iNWdefs As Integer = 0

    'this variables are used for the search of the encryption method
    Private m_queueAutomaticEncryptionMode As Queue

#End Region

#Region " Load "

    ''' <summary>
    ''' One reference shared by all instances of this form.
    ''' </summary>
    Friend Shared obj As Wifi
    ''' <summary>
    ''' These ping fields are per instance, unlike the shared adapter.
    ''' </summary>
    Private m_objPingRouter As OpenNETCF.Net.NetworkInformation.Ping
    Private m_objPingOptions As OpenNETCF.Net.NetworkInformation.PingOptions

    Private m_objPingReply As OpenNETCF.Net.NetworkInformation.PingReply
    ''' <summary>
    ''' These three fields are shared, so every instance reads and writes the same callback, timeout
    ''' count and success flag.
    ''' </summary>
    Private Shared SwitchWLANChip_Callback As SwitchWLANChip_Ready
    Private Shared SwitchWLANChip_TimeoutCnt As Integer
    Private Shared SwitchWLANChip_success As Boolean

#End Region

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only members of this container are disposed here. The timers are created without it, and
        ' the controls in Controls are released by MyBase.Dispose.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs whether disposing is True or False, so the base form always gets to release its own
        ' resources.
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BT_OK = New System.Windows.Forms.Button
        Me.L_Status = New System.Windows.Forms.Label
        Me.BT_Edit = New System.Windows.Forms.Button
        Me.BT_Details = New System.Windows.Forms.Button
        Me.CB_Power = New System.Windows.Forms.CheckBox
        Me.LB_NWDefinitions = New System.Windows.Forms.ListBox
        Me.L_NWDefinitions = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.BT_New = New System.Windows.Forms.Button
        Me.BT_Deactivate = New System.Windows.Forms.Button
        Me.BT_Activate = New System.Windows.Forms.Button
        Me.BT_Delete = New System.Windows.Forms.Button
        Me.CB_NotifyBackgroundStatusChangesAsSystemMsg = New System.Windows.Forms.CheckBox
        Me.TimerPollUnusedWLAN = New System.Windows.Forms.Timer
        Me.TB_Status = New Pronto.Controls.TextBox
        Me.BT_Test = New System.Windows.Forms.Button
        Me.TimerPing = New System.Windows.Forms.Timer
        Me.Timer_test = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(214, 150)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 18)
        Me.BT_OK.TabIndex = 0
        Me.BT_OK.Text = "OK"
        '
        'L_Status
        '
        Me.L_Status.Location = New System.Drawing.Point(4, 20)
        Me.L_Status.Name = "L_Status"
        Me.L_Status.Size = New System.Drawing.Size(49, 21)
        Me.L_Status.Text = "status"
        '
        'BT_Edit
        '
        Me.BT_Edit.Location = New System.Drawing.Point(214, 74)
        Me.BT_Edit.Name = "BT_Edit"
        Me.BT_Edit.Size = New System.Drawing.Size(102, 18)
        Me.BT_Edit.TabIndex = 6
        Me.BT_Edit.Text = "edit item"
        '
        'BT_Details
        '
        Me.BT_Details.Location = New System.Drawing.Point(248, 20)
        Me.BT_Details.Name = "BT_Details"
        Me.BT_Details.Size = New System.Drawing.Size(68, 21)
        Me.BT_Details.TabIndex = 24
        Me.BT_Details.Text = "details"
        '
        'CB_Power
        '
        Me.CB_Power.Location = New System.Drawing.Point(14, 2)
        Me.CB_Power.Name = "CB_Power"
        Me.CB_Power.Size = New System.Drawing.Size(234, 18)
        Me.CB_Power.TabIndex = 37
        Me.CB_Power.Text = "power"
        '
        'LB_NWDefinitions
        '
        Me.LB_NWDefinitions.Location = New System.Drawing.Point(4, 55)
        Me.LB_NWDefinitions.Name = "LB_NWDefinitions"
        Me.LB_NWDefinitions.Size = New System.Drawing.Size(209, 82)
        Me.LB_NWDefinitions.TabIndex = 38
        '
        'L_NWDefinitions
        '
        Me.L_NWDefinitions.Location = New System.Drawing.Point(4, 42)
        Me.L_NWDefinitions.Name = "L_NWDefinitions"
        Me.L_NWDefinitions.Size = New System.Drawing.Size(219, 12)
        Me.L_NWDefinitions.Text = "network-definitions"
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'BT_New
        '
        Me.BT_New.Location = New System.Drawing.Point(214, 55)
        Me.BT_New.Name = "BT_New"
        Me.BT_New.Size = New System.Drawing.Size(102, 18)
        Me.BT_New.TabIndex = 40
        Me.BT_New.Text = "new item"
        '
        'BT_Deactivate
        '
        Me.BT_Deactivate.Location = New System.Drawing.Point(214, 93)
        Me.BT_Deactivate.Name = "BT_Deactivate"
        Me.BT_Deactivate.Size = New System.Drawing.Size(102, 18)
        Me.BT_Deactivate.TabIndex = 41
        Me.BT_Deactivate.Text = "deactivate item"
        '
        'BT_Activate
        '
        Me.BT_Activate.Location = New System.Drawing.Point(214, 112)
        Me.BT_Activate.Name = "BT_Activate"
        Me.BT_Activate.Size = New System.Drawing.Size(102, 18)
        Me.BT_Activate.TabIndex = 42
        Me.BT_Activate.Text = "activate item"
        '
        'BT_Delete
        '
        Me.BT_Delete.Location = New System.Drawing.Point(214, 131)
        Me.BT_Delete.Name = "BT_Delete"
        Me.BT_Delete.Size = New System.Drawing.Size(102, 18)
        Me.BT_Delete.TabIndex = 43
        Me.BT_Delete.Text = "delete item"
        '
        'CB_NotifyBackgroundStatusChangesAsSystemMsg
        '
        Me.CB_NotifyBackgroundStatusChangesAsSystemMsg.Location = New System.Drawing.Point(4, 150)
        Me.CB_NotifyBackgroundStatusChangesAsSystemMsg.Name = "CB_NotifyBackgroundStatusChangesAsSystemMsg"
        Me.CB_NotifyBackgroundStatusChangesAsSystemMsg.Size = New System.Drawing.Size(209, 18)
        Me.CB_NotifyBackgroundStatusChangesAsSystemMsg.TabIndex = 46
        Me.CB_NotifyBackgroundStatusChangesAsSystemMsg.Text = "notify background status changes as system message"
        '
        'TimerPollUnusedWLAN
        '
        Me.TimerPollUnusedWLAN.Interval = 60000
        '
        'TB_Status
        '
        Me.TB_Status.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Status.Location = New System.Drawing.Point(59, 20)
        Me.TB_Status.Name = "TB_Status"
        Me.TB_Status.ReadOnly = True
        Me.TB_Status.Size = New System.Drawing.Size(189, 21)
        Me.TB_Status.TabIndex = 1
        Me.TB_Status.UseReadingVoiceForContent = True
        Me.TB_Status.UseReadingVoiceForLabel = True
        '
        'BT_Test
        '
        Me.BT_Test.Location = New System.Drawing.Point(264, 2)
        Me.BT_Test.Name = "BT_Test"
        Me.BT_Test.Size = New System.Drawing.Size(51, 18)
        Me.BT_Test.TabIndex = 49
        Me.BT_Test.Text = "Test"
        '
        'TimerPing
        '
        Me.TimerPing.Interval = 2000
        '
        'Timer_test
        '
        Me.Timer_test.Interval = 1000
        '
        'Wifi
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Test)
        Me.Controls.Add(Me.CB_NotifyBackgroundStatusChangesAsSystemMsg)
        Me.Controls.Add(Me.BT_Delete)
        Me.Controls.Add(Me.BT_Activate)
        Me.Controls.Add(Me.BT_Deactivate)
        Me.Controls.Add(Me.BT_New)
        Me.Controls.Add(Me.L_NWDefinitions)
        Me.Controls.Add(Me.LB_NWDefinitions)
        Me.Controls.Add(Me.CB_Power)
        Me.Controls.Add(Me.BT_Details)
        Me.Controls.Add(Me.BT_Edit)
        Me.Controls.Add(Me.L_Status)
        Me.Controls.Add(Me.TB_Status)
        Me.Controls.Add(Me.BT_OK)
        Me.Name = "Wifi"
        Me.Text = "Wifi"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
