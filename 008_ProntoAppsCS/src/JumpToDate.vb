' Small dialog that asks for a date, shown prefilled with a starting date, and reports the choice
' through the done event. OK parses the text and accepts only years 1900 to 2200; otherwise it
' beeps, refocuses the field and shows an error, leaving the dialog open. Cancel reports
' Date.MinValue.
Imports Pronto
Public Class JumpToDate

    Public Event done(ByVal result As DialogResult, ByVal newDate As Date)

    ' Forms //////////////////////////////////
    Private WithEvents FormReader As FormReader

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        MyNew()

    End Sub

    Private Sub MyNew()
        FormReader = New Pronto.FormReader(Me)

        With FormReader
            .LocalizeControls("Calendar.xml")
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With

    End Sub

    ''' <summary>
    ''' The date text is set before the form is shown so the field opens with the starting date
    ''' already focused.
    ''' </summary>
    Public Shadows Sub Show(ByVal InitDate As Date)
        TB_Date.Text = Date2Str(InitDate)
        Me.Focus()
        TB_Date.Focus()
        ActiveControl = TB_Date
        MyBase.Show()
    End Sub

    Private Sub SaveAndExit()
        Dim dt As Date
        Dim DateOK As Boolean
        ' Str2Date sets DateOK to say whether the text could be parsed.
        dt = Str2Date(TB_Date.Text, DateOK)

        If DateOK Then
            ' Bounds are inclusive: 1900 and 2200 pass, while 1899 or 2201 turn a parsed date into
            ' an error.
            If dt.Year > 2200 OrElse dt.Year < 1900 Then
                DateOK = False
            End If
        End If

        If DateOK Then
            RaiseEvent done(DialogResult.OK, dt)
        Else
            Audio.beep()
            TB_Date.Focus()
            StandardDialogs.MsgBox.ShowMessage(Calendar.strings.err_InvalidDateForJump)

        End If

    End Sub

    ''' <summary>
    ''' Date.MinValue goes with Cancel because the event always carries a date.
    ''' </summary>
    Private Sub Cancel()
        RaiseEvent done(DialogResult.Cancel, Date.MinValue)
    End Sub

    Private Sub BtOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BT_OK.Click
        SaveAndExit()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BT_Cancel.Click
        Cancel()
    End Sub
End Class
