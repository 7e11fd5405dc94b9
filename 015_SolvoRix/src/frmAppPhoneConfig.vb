' Dialog for choosing a connection profile and three call-handling options, passed in as integers
' and handed back as integers through events. A caller first runs Init_frmAppPhoneConfig with the
' current values, which fills the profile list, checks boxes for nonzero flags and selects the
' search mode. OK turns the controls back into 0/1 flags and list indices, raises
' Event_PhoneConfig_ValueChanged then Event_Done, and hides the form. Cancel raises only
' Event_Done.
Partial Public Class frmAppPhoneConfig

    Private Class AppPhoneConfig_Strings
        Public PhoneNoToName_Quick As String = "quick"
        Public PhoneNoToName_Average As String = "average"
        Public PhoneNoToName_Intensive As String = "intensive"
    End Class
    Private WithEvents FormReader As Pronto.FormReader
    Private objAppPhoneConfig_Strings As AppPhoneConfig_Strings

    ''' <summary>
    ''' The strings object must exist and pass through LocalizeStrings before
    ''' Fill_PhoneNoToNameListBox copies its texts, so the list entries carry whatever text
    ''' localization leaves in it.
    ''' </summary>
    Private Sub MyNew()
        objAppPhoneConfig_Strings = New AppPhoneConfig_Strings
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader

            .LocalizeControls(clsPhoneGlobal.C_PHONE_XML, Nothing)
            .LocalizeStrings(objAppPhoneConfig_Strings, clsPhoneGlobal.C_PHONE_XML, "")

            .SetDefaultButton(OKButton)
            .SetCancelButton(CancelButton)
        End With
        Fill_PhoneNoToNameListBox()
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        MyNew()
    End Sub

    Public Event Event_Done()
    Public Event Event_PhoneConfig_ValueChanged(ByVal intProfileNo As Integer, ByVal intAutoForegroundOnEventPara As Integer, ByVal intAutoPhoneNoToNamePara As Integer, ByVal intAutoPhoneNoToNameSearchSortPara As Integer)

    Private Enum enShortCut
        SHORTCUT_AUTOFOREGROUNDONEVENT = 0
        SHORTCUT_PHONENOTONAME = 1
        SHORTCUT_OK = 2
        SHORTCUT_CANCEL = 3
        SHORTCUT_PROFILLIST = 4
    End Enum

    ''' <summary>
    ''' FillProfilList runs first because SetProfileList selects an index in the freshly built list.
    ''' Any nonzero flag counts as checked, so 2 checks a box just as 1 does.
    ''' </summary>
    Public Sub Init_frmAppPhoneConfig(ByVal intProfileNrPara As Integer, _
                                      ByVal intAutoForegroundOnEventPara As Integer, _
                                      ByVal intAutoPhoneNoToNamePara As Integer, _
                                      ByVal intAutoPhoneNoToNameSearchSortPara As Integer)

        FillProfilList()
        SetProfileList(intProfileNrPara)
        If intAutoForegroundOnEventPara = 0 Then
            AutoForegroundOnEventCheckBox.Checked = False
        Else
            AutoForegroundOnEventCheckBox.Checked = True
        End If
        If intAutoPhoneNoToNamePara = 0 Then
            PhoneNoToNameCheckBox.Checked = False
        Else
            PhoneNoToNameCheckBox.Checked = True
        End If
        ' An index outside the three entries makes SelectedIndex throw, and the catch falls back
        ' to entry 0, so 5 selects quick. A value of -1 clears the selection instead, and On_OK
        ' later reports that as 0.
        Try
            PhoneNoToNameListBox.SelectedIndex = intAutoPhoneNoToNameSearchSortPara
        Catch
            PhoneNoToNameListBox.SelectedIndex = 0
        End Try
        ProfilListBox.Focus()
    End Sub

    ''' <summary>
    ''' List index equals profile number, because entry 0 is none and entries 1 to
    ''' C_CONNECTIONPROFILE_MAX follow in order. A number at or past the item count selects entry 0,
    ''' so with 4 items both 4 and 9 select none. Other failures are swallowed.
    ''' </summary>
    Private Sub SetProfileList(ByVal intProfileNrPara As Integer)

        Try
            If ProfilListBox.Items.Count <= intProfileNrPara Then
                ProfilListBox.SelectedIndex = 0
            Else
                ProfilListBox.SelectedIndex = intProfileNrPara
            End If
        Catch ex As Exception
            'Not in use
        End Try
    End Sub

    ''' <summary>
    ''' Returns the selected index, which is also the profile number; it is -1 when nothing is
    ''' selected.
    ''' </summary>
    Private Sub GetProfileList(ByRef intProfileNrPara As Integer)

        Try
            intProfileNrPara = ProfilListBox.SelectedIndex
        Catch ex As Exception
            intProfileNrPara = 0
        End Try
    End Sub

  Private Sub Fill_PhoneNoToNameListBox()
    PhoneNoToNameListBox.Items.Add(objAppPhoneConfig_Strings.PhoneNoToName_Quick)
    PhoneNoToNameListBox.Items.Add(objAppPhoneConfig_Strings.PhoneNoToName_Average)
    PhoneNoToNameListBox.Items.Add(objAppPhoneConfig_Strings.PhoneNoToName_Intensive)
  End Sub

  ''' <summary>
  ''' Clears the list first so that repeated Init calls do not stack entries. A profile with an
  ''' empty name shows its number, so an unnamed profile 3 appears as 3. If a Shared object in
  ''' clsPhoneGlobal is still Nothing, the exception is swallowed and the list keeps only the
  ''' entries added so far.
  ''' </summary>
  Private Sub FillProfilList()
        Dim strText As String
        Dim intProfilIndex As Integer

        Try
            ProfilListBox.Items.Clear()
            strText = clsPhoneGlobal.objclsGlobalStr.Profil_NONE
            ProfilListBox.Items.Add(strText)
            For intProfilIndex = 1 To ConnectionConfigData.C_CONNECTIONPROFILE_MAX
                strText = clsPhoneGlobal.objConnectionConfigData.LoadProfileName(intProfilIndex)
                If strText.Length() = 0 Then
                    strText = intProfilIndex.ToString
                End If
                ProfilListBox.Items.Add(strText)
            Next intProfilIndex

        Catch ex As Exception
            'Not in use
        End Try
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        On_Cancel()
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        On_OK()
    End Sub

    ''' <summary>
    ''' Raises only Event_Done, so no new values are reported.
    ''' </summary>
    Private Sub On_Cancel()
        Try
            RaiseEvent Event_Done()
            Me.Hide()
        Catch ex As Exception
            'Not in use
        End Try
    End Sub

    ''' <summary>
    ''' The values event fires before Event_Done, so listeners receive the settings before being
    ''' told the dialog is finished.
    ''' </summary>
    Private Sub On_OK()
        Dim intAutoForegroundOnEvent As Integer
        Dim intAutoPhoneNoToName As Integer
        Dim intAutoPhoneNoToNameSearchSort As Integer
        Dim intProfileNr As Integer

        GetProfileList(intProfileNr)

        If AutoForegroundOnEventCheckBox.Checked = False Then
            intAutoForegroundOnEvent = 0
        Else
            intAutoForegroundOnEvent = 1
        End If
        If PhoneNoToNameCheckBox.Checked = False Then
            intAutoPhoneNoToName = 0
        Else
            intAutoPhoneNoToName = 1
        End If

        'Sortierung Quick...
        intAutoPhoneNoToNameSearchSort = PhoneNoToNameListBox.SelectedIndex
        ' No selection yields -1, which is reported as 0, the quick mode.
        If intAutoPhoneNoToNameSearchSort < 0 Then
            intAutoPhoneNoToNameSearchSort = 0
        End If

        RaiseEvent Event_PhoneConfig_ValueChanged(intProfileNr, intAutoForegroundOnEvent, intAutoPhoneNoToName, intAutoPhoneNoToNameSearchSort)
        RaiseEvent Event_Done()
        Me.Hide()
    End Sub

    Private Sub SCOnProfile()
        Try
            ProfilListBox.Focus()
        Catch ex As Exception
            'Not in use
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the box from the menu and moves focus to it, as Change_AutoPhoneNoToName does for
    ''' its box.
    ''' </summary>
    Private Sub Change_AutoForegroundOnEvent()
        If AutoForegroundOnEventCheckBox.Checked = False Then
            AutoForegroundOnEventCheckBox.Checked = True
        Else
            AutoForegroundOnEventCheckBox.Checked = False
        End If
        AutoForegroundOnEventCheckBox.Focus()
    End Sub

    Private Sub Change_AutoPhoneNoToName()
        If PhoneNoToNameCheckBox.Checked = False Then
            PhoneNoToNameCheckBox.Checked = True
        Else
            PhoneNoToNameCheckBox.Checked = False
        End If
        PhoneNoToNameCheckBox.Focus()
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_SetToForegroundIfCall.Click
        Change_AutoForegroundOnEvent()
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_DetermineCallerUsingAdressbook.Click
        Change_AutoPhoneNoToName()
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_PartnerProfile.Click
        ProfilListBox.Focus()
    End Sub

End Class
