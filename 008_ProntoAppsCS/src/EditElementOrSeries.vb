''' <summary>
''' The twin of DeleteElementOrSeries for editing: the same modeless dialog (DlgResult, DlgDone, Show),
''' asking whether to edit this occurrence or the whole series.
''' </summary>
Public Class EditElementOrSeries
    Inherits DeleteElementOrSeries

    Public Sub New()
        MyBase.New()
        Me.Name = "EditElementOrSeries"
        Me.Text = "Edit element or series?"
        BT_ThisElement.Text = "edit this element"
        BT_WholeSeries.Text = "edit whole series"
    End Sub
End Class
