' Asks whether to act on one element or on its whole series and reports the choice through a
' callback. Show stores the callback and cookie. Each button passes its DlgResult and that same
' cookie back, then hides the form.
Imports Pronto

Public Class DeleteElementOrSeries
    Enum DlgResult
        ThisElement
        WholeSeries
        Cancel
    End Enum
    Private WithEvents FormReader As Pronto.FormReader
    Delegate Sub DlgDone(ByVal result As DlgResult, ByVal cookie As Object)
    Private mycallback As DlgDone
    ''' <summary>
    ''' Returned unchanged so the caller can match the answer to its request.
    ''' </summary>
    Private mycookie As Object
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
            .SetDefaultButton(BT_ThisElement)
            .SetCancelButton(BT_Cancel)
        End With
    End Sub

    Public Overloads Sub Show(ByVal callback As DlgDone, ByVal cookie As Object)
        mycallback = callback
        mycookie = cookie
        BT_ThisElement.Focus()
        ActiveControl = BT_ThisElement
        MyBase.Show()
    End Sub


    Private Sub Bt_ThisElement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_ThisElement.Click
        ' The callback runs before Hide, so the form is still visible while the caller handles the
        ' choice.
        mycallback(DlgResult.ThisElement, mycookie)
        Me.Hide()
    End Sub


    Private Sub Bt_WholeSeries_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_WholeSeries.Click
        mycallback(DlgResult.WholeSeries, mycookie)
        Me.Hide()
    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        mycallback(DlgResult.Cancel, mycookie)
        Me.Hide()
    End Sub
End Class
