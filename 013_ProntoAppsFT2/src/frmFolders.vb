' Lets the user pick a destination folder for copying or moving mail, and reports the choice
' through PerformAFolderOperation. RequestDestinationFolderForEmailOperation stores the operation
' and source folder, lists the supplied FolderNameInfo items, preselects the first and shows the
' form. OK hides the form and raises the event with the operation, the selected destination and
' the stored source. ShowMe and HideMe keep this form's name in
' frmDirectEmailClient.listofShownForms.
Imports DirectMailClient

Public Class frmFolders
    'the way we show a string list for user to select, is troubling and a little clunky.
    Public bFormActive As Boolean = False
    Private oSourceFolder As FolderNameInfo = Nothing
    Public Enum eEmailOperationType
        None = 0
        Copy = 1
        Move = 2
        MoveAll = 3
    End Enum
    Public Event PerformAFolderOperation(ByVal folderOperation As eEmailOperationType, ByVal destinationFolder As FolderNameInfo, ByVal sourceFolder As FolderNameInfo)
    Private EmailOperation As eEmailOperationType = eEmailOperationType.None
    Private WithEvents oFR As Pronto.FormReader

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        MyNew("EmailClientLoc.xml")
    End Sub

    Public Sub MyNew(ByVal sLocFile As String)
        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(btnOK)
        oFR.SetCancelButton(btnCancel)
        oFR.LocalizeControls(sLocFile, Nothing)
    End Sub

    Public Sub RequestDestinationFolderForEmailOperation(ByVal emailOperationType As eEmailOperationType, ByRef listOfFolders As List(Of FolderNameInfo), _
                                                         ByVal sourceFolder As FolderNameInfo)
        ' Items from a previous request are cleared because the form instance is reused.
        Me.lstDestinationFolders.Items.Clear()
        EmailOperation = emailOperationType
        oSourceFolder = sourceFolder
        Dim oFolder As FolderNameInfo
        For Each oFolder In listOfFolders
            Me.lstDestinationFolders.Items.Add(oFolder)
        Next
        ' Preselecting index 0 requires listOfFolders to hold at least one folder.
        Me.lstDestinationFolders.SelectedIndex = 0
        Me.lstDestinationFolders.Focus()
        ShowMe()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HideMe()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        HideMe()
        ' TryCast gives Nothing when no item is selected, so in that case handlers receive Nothing
        ' as the destination.
        RaiseEvent PerformAFolderOperation(EmailOperation, TryCast(Me.lstDestinationFolders.SelectedItem, FolderNameInfo), oSourceFolder)
    End Sub

    Public Sub ShowMe()
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            ' Any entries with this form's name are removed before adding, so it appears only
            ' once.
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(ByVal item As String) item.CompareTo(Me.Name) = 0)
        End If
        frmDirectEmailClient.listofShownForms.Add(Me.Name)
        Me.Show()
    End Sub

    Public Sub HideMe()
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(ByVal item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    Private Sub frmFolders_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Me.bFormActive = True
    End Sub

    Private Sub frmFolders_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        ' Public flag other code can read to tell whether this form is currently active.
        Me.bFormActive = False
    End Sub
End Class
