' Dialog for three line-calculator settings: decimal places, speaking only the result, and comma
' output. A caller passes the current settings to Init_frmLineCalculatorSettings before showing
' the form. OK writes the controls back into that stored copy, hides the form and raises
' Event_Setting_ValueChanged with it. Cancel only hides the form.
Partial Public Class frmLineCalculatorSettings

    Private WithEvents FormReader As Pronto.FormReader
    Private structLineCalculatorSettings As clsLineCalculator.SETTING_LINECALCULATOR_STRUCT

    Public Event Event_Setting_ValueChanged(ByVal structLineCalculatorSettingsPara As clsLineCalculator.SETTING_LINECALCULATOR_STRUCT)

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        MyNew()
    End Sub

    Private Sub MyNew()
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("LineCalculator.XML", frmLineCalculator.C_SECTION_FORM_LINECALCULATORSETTINGS_COMPONENT)
            .SetDefaultButton(OKButton)
            .SetCancelButton(CancelButton)
        End With
    End Sub

    ''' <summary>
    ''' Shows the given settings; the user variables are kept and handed back unchanged.
    ''' </summary>
    Public Sub Init_frmLineCalculatorSettings(ByVal structLineCalculatorSettingsPara As clsLineCalculator.SETTING_LINECALCULATOR_STRUCT)
        structLineCalculatorSettings = structLineCalculatorSettingsPara
        ' The value is clamped into 0..Maximum because a NumericUpDown rejects values outside its
        ' range. For example, -2 shows as 0.
        PostDecimalPositionsNumericUpDown.Value = Math.Min(Math.Max(structLineCalculatorSettingsPara.intPostDecimalPositions, 0), PostDecimalPositionsNumericUpDown.Maximum)
        ' Any nonzero flag checks the box. OK later writes back 1, so a stored 2 comes back as 1.
        SpeakResultOnlyCheckBox.Checked = structLineCalculatorSettingsPara.intOnCalculationSpeakResultOnly <> 0
        CommaInPlaceOfPointCheckBox.Checked = structLineCalculatorSettingsPara.intOutputCommaInPlaceOfPoint <> 0
        PostDecimalPositionsNumericUpDown.Focus()
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        structLineCalculatorSettings.intPostDecimalPositions = CInt(PostDecimalPositionsNumericUpDown.Value)
        If SpeakResultOnlyCheckBox.Checked Then
            structLineCalculatorSettings.intOnCalculationSpeakResultOnly = 1
        Else
            structLineCalculatorSettings.intOnCalculationSpeakResultOnly = 0
        End If
        If CommaInPlaceOfPointCheckBox.Checked Then
            structLineCalculatorSettings.intOutputCommaInPlaceOfPoint = 1
        Else
            structLineCalculatorSettings.intOutputCommaInPlaceOfPoint = 0
        End If
        Me.Hide()
        RaiseEvent Event_Setting_ValueChanged(structLineCalculatorSettings)
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' No event is raised here, so the caller keeps its old settings. The next Init call
        ' overwrites whatever the user changed.
        Me.Hide()
    End Sub

End Class
