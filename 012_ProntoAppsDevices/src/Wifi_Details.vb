''' <summary>
''' A dialog whose controls are localized from Wifi.xml by a FormReader at construction; BT_OK is
''' both default and cancel button, so Enter or Escape raises Event_Done and hides the form, while
''' BT_FindVisibleNW shows Wifi.frmFind and hides this one.
''' </summary>
Public Class Wifi_Details

    Friend WithEvents FormReader As Pronto.FormReader

    Public Sub New()
        InitializeComponent()
        Me.MyNew()
    End Sub

    Public Sub MyNew()
        Me.FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Wifi.xml", Nothing)
            .SetDefaultButton(Me.BT_OK)
            .SetCancelButton(Me.BT_OK)
        End With
    End Sub

    Public Overloads Sub Show()
        MyBase.Show()
        Me.BringToFront()
        Me.TB_Signal.Focus()
    End Sub

    Event Event_Done()

    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        RaiseEvent Event_Done()
        Me.Hide()
    End Sub

    Private Sub BT_FindVisibleNW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_FindVisibleNW.Click
        Wifi.frmFind.Show()
        Me.Hide()
    End Sub
End Class
