Imports Pronto

''' <summary>
''' Modeless dialog that manages the category list kept in Calendar.sett (CalendarUserSettings). New
''' categories come from the CategoryNew dialog. OK saves the list; the result goes to the callback.
''' </summary>
Public Class CategoryMngm

    Delegate Sub DlgDone(ByVal result As DialogResult)

    Private WithEvents FormReader As Pronto.FormReader
    Private WithEvents frmNew As CategoryNew
    Private mycallback As DlgDone
    Private Categories As ArrayList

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
        frmNew = New CategoryNew
    End Sub

    ''' <summary>
    ''' Splits a category string at commas and semicolons. Entries are trimmed; empty ones and repeats
    ''' are dropped. For example "Work; Home,,Work" gives Work and Home.
    ''' </summary>
    Public Shared Function GetCategoryList(ByVal s As String) As ArrayList
        Dim list As New ArrayList
        For Each c As String In s.Split(",;".ToCharArray)
            c = c.Trim
            If c <> "" AndAlso Not list.Contains(c) Then list.Add(c)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Joins categories the way appointments store them, e.g. "Work, Home".
    ''' </summary>
    Public Shared Function GetCategoryString(ByVal list As ArrayList) As String
        Return String.Join(", ", CType(list.ToArray(GetType(String)), String()))
    End Function

    Public Overloads Sub Show(ByVal callback As DlgDone)
        mycallback = callback
        Categories = Calendar.sett.GetCategoryList()
        FillList(0)
        LB_Categories.Focus()
        ActiveControl = LB_Categories
        MyBase.Show()
    End Sub

    Private Sub FillList(ByVal index As Integer)
        LB_Categories.Items.Clear()
        LB_Categories.Items.AddRange(Categories.ToArray())
        If index >= Categories.Count Then index = Categories.Count - 1
        LB_Categories.SelectedIndex = index
    End Sub

    Private Sub BT_New_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_New.Click
        frmNew.Show()
    End Sub

    Private Sub frmNew_done(ByVal result As DialogResult, ByVal cat As String) Handles frmNew.done
        ' An empty name or one already in the list adds nothing.
        cat = cat.Trim
        If result = DialogResult.OK AndAlso cat <> "" AndAlso Not Categories.Contains(cat) Then Categories.Add(cat)
        FillList(Categories.IndexOf(cat))
        Me.BringToFront()
        LB_Categories.Focus()
    End Sub

    Private Sub BT_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Delete.Click
        Dim index As Integer = LB_Categories.SelectedIndex
        If index < 0 Then Exit Sub
        Categories.RemoveAt(index)
        FillList(index)
        LB_Categories.Focus()
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        Calendar.sett.SaveCategoryList(Categories)
        mycallback(DialogResult.OK)
        Me.Hide()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        mycallback(DialogResult.Cancel)
        Me.Hide()
    End Sub

End Class
