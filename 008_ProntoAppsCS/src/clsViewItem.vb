' A list entry pairing an output type with text; ToString numbers visible entries and indents
' hidden ones.
Imports InTheHand.WindowsMobile.PocketOutlook

Public Class clsViewItem
    Public type As enCalOutType
    Public text As String
    Public visible As Boolean

    Public Sub New(ByVal type As enCalOutType, ByVal txt As String, Optional ByVal visible As Boolean = True)
        Me.type = type
        text = txt
        Me.visible = visible
    End Sub

    Public Overrides Function ToString() As String
        If visible = True Then
            ' The number comes from the item's position in ShownParameters.List, so an item at
            ' index 2 displays as "3 text".
            Return CStr(ShownParameters.List.IndexOf(Me) + 1) & " " + text
        Else
            Return "  " + text
        End If

    End Function
End Class
