''' <summary>
''' Modeless dialog that edits the calendar's filter. OK writes the controls into the filter passed to
''' Show; the caller saves it. Cancel leaves the filter as it was.
''' </summary>
Public Class Filter

    Public Event done(ByVal result As DialogResult, ByVal param As clsFilterParam)

    Private WithEvents FormReader As Pronto.FormReader
    Private param As clsFilterParam

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        MyNew()
    End Sub

    Private Sub MyNew()
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
    End Sub

    ''' <summary>
    ''' The list boxes follow the status codes of clsFilterParam: recurrence 0 to 3, sensitivity 0 to 2.
    ''' </summary>
    Public Overloads Sub Show(ByVal p As clsFilterParam)
        param = p
        CB_ShowAll.Checked = p.ShowAll
        LB_Recurrence.SelectedIndex = p.RecurrenceStatus
        LB_Sensitivity.SelectedIndex = p.SensitivityStatus
        CB_ShowContinuations.Checked = p.ShowContinuations
        CB_ShowCategories.Checked = p.ShowSpecifiedCategoriesOnly
        TB_ShownCategories.Text = p.ShownCategories
        CB_HideCategories.Checked = p.HideSpecifiedCategories
        TB_HiddenCategories.Text = p.HiddenCategories
        CB_ShowAll.Focus()
        ActiveControl = CB_ShowAll
        MyBase.Show()
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        param.ShowAll = CB_ShowAll.Checked
        param.SetRecurrenceStat(LB_Recurrence.SelectedIndex)
        param.SetSensitivityStat(LB_Sensitivity.SelectedIndex)
        param.ShowContinuations = CB_ShowContinuations.Checked
        param.ShowSpecifiedCategoriesOnly = CB_ShowCategories.Checked
        param.ShownCategories = TB_ShownCategories.Text
        param.HideSpecifiedCategories = CB_HideCategories.Checked
        param.HiddenCategories = TB_HiddenCategories.Text
        RaiseEvent done(DialogResult.OK, param)
        Me.Hide()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        RaiseEvent done(DialogResult.Cancel, param)
        Me.Hide()
    End Sub

End Class
