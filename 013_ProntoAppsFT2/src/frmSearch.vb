' A search dialog where the user picks one localized criterion, enters text or a date, and can
' limit results to answered, forwarded or unread messages. Pressing Search turns these choices
' into a list of IMAP-style search keys and passes it to listeners through the Search event. Show
' All raises ShowAllMessages instead. ShowMe adds the form's name to the main form's shared
' listofShownForms, and HideMe removes it, so each button that closes the form goes through
' HideMe. ReturnTagBasedOnLocalizationName maps the displayed criterion strings back to keys, so
' the list items and that mapping must use the same localization values.
Imports Pronto
Imports Pronto.StandardDialogs
Imports DirectMailClient
Imports Microsoft.WindowsCE.Forms

Public Class frmSearch

    ''' <summary>
    ''' The FormReader makes Search the default button and Close the cancel button, and it localizes
    ''' the controls from the XML file.
    ''' </summary>
    Private WithEvents oFR As Pronto.FormReader
    Private oFolder As DirectMailClient.MailFolder
    Private oMailCl As DirectMailClient.MailClient
    Public Event Search(ByVal scc As DirectMailClient.SearchCriteriaList)
    Public Event ShowAllMessages()
    ''' <summary>
    ''' Set by the Activated and Deactivate handlers, so it shows whether this form is currently the
    ''' active one.
    ''' </summary>
    Public bFormActive As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(Me.btnSearch)
        oFR.SetCancelButton(Me.btnClose)
        oFR.LocalizeControls("EmailClientLoc.xml", Nothing)

        ' ReturnTagBasedOnLocalizationName matches on the text of each item, so a criterion added
        ' here needs a matching Case there.
        Me.lstSearchCriteria.Items.Add(frmDirectEmailClient.localization.search_FROM)
        Me.lstSearchCriteria.Items.Add(frmDirectEmailClient.localization.search_TO)
        Me.lstSearchCriteria.Items.Add(frmDirectEmailClient.localization.search_CC)
        Me.lstSearchCriteria.Items.Add(frmDirectEmailClient.localization.search_SUBJECT)
        Me.lstSearchCriteria.Items.Add(frmDirectEmailClient.localization.search_ON_DATE)
        Me.lstSearchCriteria.Items.Add(frmDirectEmailClient.localization.search_BEFORE_DATE)
        Me.lstSearchCriteria.Items.Add(frmDirectEmailClient.localization.search_AFTER_DATE)

    End Sub

    Public Sub ShowMe(ByVal oMailFolder As DirectMailClient.MailFolder, _
                     ByVal oMailClient As DirectMailClient.MailClient)
        ' A missing client stops everything. A missing folder also leaves the form hidden and
        ' keeps the client from the previous call.
        If oMailClient Is Nothing Then
            Return
        End If

        If oMailFolder Is Nothing Then
        Else
            oMailCl = oMailClient
            ' Subject is chosen only while nothing is selected, so later calls keep the user's
            ' last choice.
            If Me.lstSearchCriteria.SelectedIndex = -1 Then
                Me.lstSearchCriteria.SelectedItem = frmDirectEmailClient.localization.search_SUBJECT
            End If
            Me.oFolder = oMailFolder
            Me.lstSearchCriteria.Focus()
            ' All entries for this form's name are removed before one is added, so the shared list
            ' never holds it twice, even when ShowMe is called again while the form is visible.
            If frmDirectEmailClient.listofShownForms.Count > 0 Then
                frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
            End If
            frmDirectEmailClient.listofShownForms.Add(Me.Name)
            Me.Show()
        End If

    End Sub

    Public Sub HideMe()
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        HideMe()
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' Empty text is rejected before any criteria are built, so no event is raised.
        If String.IsNullOrEmpty(Me.txtSearchText.Text) Then
            Me.txtSearchText.Focus()
            Pronto.StandardDialogs.MsgBox.ShowMessage(frmDirectEmailClient.localization.msg_PleaseEnterSomeText, _
            frmDirectEmailClient.localization.msg_PleaseEnterSomeText, Pronto.StandardDialogs.MsgBox.enMessageType.Warning)
            Return
        End If

        Dim scc As DirectMailClient.SearchCriteriaList = Nothing
        Dim sc As DirectMailClient.SearchCriterion = Nothing
        ' Example: the before-date item with valid date text produces the key BEFORE, with the
        ' value parsed by Str2Date and reformatted by FormatDateForIMAP. Invalid date text is
        ' replaced with today's date, and the user must press Search again.
        Select Case Me.lstSearchCriteria.SelectedItem.ToString()
            Case frmDirectEmailClient.localization.search_ON_DATE, frmDirectEmailClient.localization.search_AFTER_DATE, frmDirectEmailClient.localization.search_BEFORE_DATE
                If Not util.IsProntoDate(Me.txtSearchText.Text) Then
                    Me.txtSearchText.Text = Pronto.DateTime.Date2Str(Now)
                    Me.txtSearchText.Focus()
                    Pronto.StandardDialogs.MsgBox.ShowMessage(frmDirectEmailClient.localization.msg_InvalidDate, _
                    frmDirectEmailClient.localization.msg_InvalidDate, Pronto.StandardDialogs.MsgBox.enMessageType.Warning)
                    Return
                End If
                scc = New DirectMailClient.SearchCriteriaList
                sc = New DirectMailClient.SearchCriterion(ReturnTagBasedOnLocalizationName(Me.lstSearchCriteria.SelectedItem.ToString()), DirectMailClient.util.FormatDateForIMAP(Pronto.DateTime.Str2Date(Me.txtSearchText.Text)))
                scc.Add(sc)
            ' Non-date criteria pass the typed text unchanged as the value, for example FROM with
            ' whatever was entered.
            Case Else
                scc = New DirectMailClient.SearchCriteriaList
                sc = New DirectMailClient.SearchCriterion(ReturnTagBasedOnLocalizationName(Me.lstSearchCriteria.SelectedItem.ToString()), Me.txtSearchText.Text)
                scc.Add(sc)
        End Select
        ' Both branches above create the list, so it is never Nothing here. Flag keys carry an
        ' empty value and follow the main criterion, so the list ends up with one to four entries.
        If Me.chkOnlyAnswered.Checked Then
            sc = New DirectMailClient.SearchCriterion("ANSWERED", "")
            scc.Add(sc)
        End If

        ' The forwarded box counts only while it is enabled, so a box that is checked but disabled
        ' adds nothing.
        If Me.chkOnlyForwarded.Enabled AndAlso Me.chkOnlyForwarded.Checked Then
            sc = New DirectMailClient.SearchCriterion("FORWARDED", "")
            scc.Add(sc)
        End If

        If Me.chkOnlyUnread.Checked Then
            sc = New DirectMailClient.SearchCriterion("UNSEEN", "")
            scc.Add(sc)
        End If

        ' Listeners receive the list before the form hides and leaves the shared list.
        RaiseEvent Search(scc)
        HideMe()
    End Sub

    Private Sub frmAccounts_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        bFormActive = True
    End Sub

    Private Sub frmAccounts_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        bFormActive = False
    End Sub

    Private Sub lstSearchCriteria_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSearchCriteria.SelectedIndexChanged
        ' Choosing a date criterion fills in today's date unless the box already holds a valid
        ' date. Any other choice clears the text.
        If Me.lstSearchCriteria.SelectedItem Is frmDirectEmailClient.localization.search_ON_DATE _
            OrElse Me.lstSearchCriteria.SelectedItem Is frmDirectEmailClient.localization.search_BEFORE_DATE _
            OrElse Me.lstSearchCriteria.SelectedItem Is frmDirectEmailClient.localization.search_AFTER_DATE Then
            If String.IsNullOrEmpty(Me.txtSearchText.Text) OrElse Not util.IsProntoDate(Me.txtSearchText.Text) Then
                Me.txtSearchText.Text = Pronto.DateTime.Date2Str(Now)
            End If
        Else
            Me.txtSearchText.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' The after-date item maps to SINCE. An empty input returns an empty string, and unmatched
    ''' text is returned as it is.
    ''' </summary>
    Private Function ReturnTagBasedOnLocalizationName(ByVal localizedSearchCriteria As String) As String
        If String.IsNullOrEmpty(localizedSearchCriteria) Then
            Return String.Empty
        End If

        With frmDirectEmailClient.localization
            Select Case localizedSearchCriteria
                Case .search_AFTER_DATE
                    Return "SINCE"
                Case .search_BEFORE_DATE
                    Return "BEFORE"
                Case .search_CC
                    Return "CC"
                Case .search_FROM
                    Return "FROM"
                Case .search_ON_DATE
                    Return "ON"
                Case .search_SUBJECT
                    Return "SUBJECT"
                Case .search_TO
                    Return "TO"
                Case Else
                    Return localizedSearchCriteria
            End Select
        End With

    End Function

    ''' <summary>
    ''' Skips all validation and criteria building, and simply notifies listeners and hides the
    ''' form.
    ''' </summary>
    Private Sub btnShowAllMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowAllMessages.Click
        RaiseEvent ShowAllMessages()
        HideMe()
    End Sub

End Class
