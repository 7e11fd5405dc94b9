Imports Pronto

''' <summary>
''' Modeless dialog that picks an appointment's categories from the category list. The categories the
''' appointment already has are checked, also those missing from the list. OK gives the checked ones,
''' joined, to the callback.
''' </summary>
Public Class CategoryList

    Delegate Sub DlgDone(ByVal result As DialogResult, ByVal Categories As String)

    Private WithEvents FormReader As Pronto.FormReader
    Private mycallback As DlgDone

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

    Public Overloads Sub Show(ByVal currentCategories As String, ByVal callback As DlgDone)
        Dim current As ArrayList = CategoryMngm.GetCategoryList(currentCategories)
        mycallback = callback
        CLB_Categories.Items.Clear()
        For Each c As String In Calendar.sett.GetCategoryList()
            CLB_Categories.Items.Add(c, current.Contains(c))
        Next
        For Each c As String In current
            If Not CLB_Categories.Items.Contains(c) Then CLB_Categories.Items.Add(c, True)
        Next
        If CLB_Categories.Items.Count > 0 Then CLB_Categories.SelectedIndex = 0
        CLB_Categories.Focus()
        ActiveControl = CLB_Categories
        MyBase.Show()
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        mycallback(DialogResult.OK, CategoryMngm.GetCategoryString(New ArrayList(CLB_Categories.CheckedItems)))
        Me.Hide()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        mycallback(DialogResult.Cancel, "")
        Me.Hide()
    End Sub

End Class
