' Lists the device's RAS dial-up entries, hiding four standard profiles, and lets the user add,
' edit or delete them before handing a chosen name back to the caller. A caller runs MyInit to
' fill the list and select a requested name, then listens for Event_Done. OK raises Event_Done
' with True and the selected name, and Cancel raises it with False. Adding and editing share one
' hidden frmEditRAS instance, and its Event_Done handler writes the settings through GPRSData,
' saves the registry and refills the list with that name selected. Deleting asks for confirmation
' through a message box callback, so the target's name and index wait in fields until the answer
' arrives.
Imports Pronto

Public Class frmRASManager
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the user-visible text for the delete prompt; an instance is passed to
    ''' FormReader.LocalizeStrings in MyNew.
    ''' </summary>
    Private Class clsRASMAnagerStrings
        Public txt_DeleteRASConnection As String
        Public Sub New()
            '******************************************
            txt_DeleteRASConnection = "Do you want to delete the RAS connection"
        End Sub
    End Class

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        MyNew()
    End Sub

#End Region

    ' standard profiles names
    Public Const C_STANDARDPROFILE_BTAS As String = "BTAS"
    ''' <summary>
    ''' These names and BTAS above are compared with upper-cased entry names in
    ''' IsProfileAStandardProfile, so they must stay upper case to match.
    ''' </summary>
    Public Const C_STANDARDPROFILE_COM1_115K As String = "COM1_115K"
    Public Const C_STANDARDPROFILE_USB As String = "USB"
    Public Const C_STANDARDPROFILE_IRDA As String = "IRDA"

    ' pronto framework private and public variables
    Private WithEvents m_FormReader As FormReader

    ' edit RAS connections
    Public Event Event_Done(ByVal boOK As Boolean, ByVal strRASConnectionNamePara As String)
    ''' <summary>
    ''' One edit form serves both add and edit; its Event_Done is handled here through WithEvents.
    ''' </summary>
    Private WithEvents objfrmEditRAS As frmEditRAS
    ' private variables
    Private m_strLastRASConnection As String = ""

    ''' <summary>
    ''' Captured when delete is clicked and read by DeleteProfile after the confirmation, because
    ''' the callback receives only the dialog result.
    ''' </summary>
    Private m_intIndexOfDeleteProfile As Integer = 0
    Private m_strNameOfDeleteProfile As String = ""

    ''' <summary>
    ''' Created in MyNew before LocalizeStrings receives it.
    ''' </summary>
    Private m_Strings As clsRASMAnagerStrings
    '*****************************************************************
    Private Sub MyNew()
        ' intialize framework
        m_FormReader = New Pronto.FormReader(Me, False)
        ' intitialize strings
        m_Strings = New clsRASMAnagerStrings
        ' Control texts and m_Strings are both localized from GPRS_LANG.XML, so m_Strings must
        ' already exist when this block runs.
        With m_FormReader
            ' localize controls and strings
            .LocalizeControls("GPRS_LANG.XML", Nothing)
            .LocalizeStrings(m_Strings, "GPRS_LANG.XML", "")
            ' set default/cancel buttons
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
        ' Intialize edit RAS connections
        objfrmEditRAS = New frmEditRAS
        ' The edit form stays hidden until the add or properties button shows it.
        objfrmEditRAS.Hide()

    End Sub

    ''' <summary>
    ''' Fills the list, then selects strSelectedProfile if it is listed and item 0 otherwise, with
    ''' focus on the list. Nothing and unknown names both fall back to item 0, and an empty list
    ''' leaves no selection. Failures are swallowed, and the outer Catch tries item 0 as a last
    ''' resort.
    ''' </summary>
    Public Sub MyInit(ByVal strSelectedProfile As String)
        Try
            Dim lProfileIndex As Integer = -1
            ' get RAS entries into combobox
            Try
                ' Fill errors are swallowed here so that the selection step below still runs on
                ' whatever was listed.
                Fill_LB_Profile()
                ManageShowControls()
                LB_RASConnectionNames.Focus()
            Catch objException As Exception
            End Try

            ' Select the right entry on the listbox if the id is > -1 
            If LB_RASConnectionNames.Items.Count = 0 Then
                Exit Sub
            End If
            If strSelectedProfile Is Nothing Then
                ' id not valid, select first item
                LB_RASConnectionNames.SelectedIndex = 0
                LB_RASConnectionNames.Focus()
                Exit Sub
            End If
            ' select 0 if string is empty
            If strSelectedProfile = "" Then
                LB_RASConnectionNames.SelectedIndex = 0
            End If
            ' IndexOf returns -1 when the name is absent, for example a profile deleted since the
            ' caller stored it, and the next check sends -1 to item 0.
            lProfileIndex = LB_RASConnectionNames.Items.IndexOf(strSelectedProfile)
            If LB_RASConnectionNames.Items.Count > lProfileIndex Then
                ' index selected valid, check if the profile is still there
                If lProfileIndex < 0 Then
                    LB_RASConnectionNames.SelectedIndex = 0
                Else
                    LB_RASConnectionNames.SelectedIndex = lProfileIndex
                End If
            Else
                ' profile not found
                LB_RASConnectionNames.SelectedIndex = 0
            End If
            LB_RASConnectionNames.Focus()
        Catch objException As Exception
            ' error, select first entrie, it could happen that the index is out of bounds.
            Try
                LB_RASConnectionNames.SelectedIndex = 0
            Catch objException2 As Exception
            End Try
        End Try

    End Sub


    '*****************************************************************
    ' fill the ras profile list
    '*****************************************************************
    Private Sub Fill_LB_Profile()
        ' Rebuilds the list from the RAS phonebook, skipping standard profiles. It then reselects
        ' m_strLastRASConnection if listed, else item 0.
        Dim lIndex As Integer
        Dim lLastProfileIndex As Integer

        Dim objEntry As Intelliprog.Net.RasEntry

        Try
            lLastProfileIndex = -1
            LB_RASConnectionNames.Items.Clear()
            ' Display the ras entries
            Try

                ' If enumeration fails midway, the entries added so far stay listed and selection
                ' still runs.
                For Each objEntry In Intelliprog.Net.Ras.Entries
                    ' do not add standard profiles to the list
                    If Not IsProfileAStandardProfile(objEntry.Name) Then
                        lIndex = LB_RASConnectionNames.Items.Add(objEntry.Name)
                        ' This comparison is case-sensitive, so "MyGPRS" does not reselect an
                        ' entry named "mygprs"; item 0 is chosen instead.
                        If String.Compare(objEntry.Name, m_strLastRASConnection) = 0 Then
                            lLastProfileIndex = lIndex
                        End If
                    End If
                Next
            Catch objEx As Exception
            End Try
            ' Eventually select the first element
            If LB_RASConnectionNames.Items.Count = 0 Then
                Exit Sub
            End If
            If lLastProfileIndex < 0 Then
                LB_RASConnectionNames.SelectedIndex = 0
            Else
                LB_RASConnectionNames.SelectedIndex = lLastProfileIndex
            End If
        Catch objException As Exception
        End Try
    End Sub
    ' select first item in list
    Private Sub SelectFirstProfilesList()
        Try
            LB_RASConnectionNames.SelectedIndex = 0
        Catch objException As Exception
        End Try
    End Sub
    ' select a profile in the list
    Private Sub SelectProfilesList(ByVal ItemIndex As Integer)
        ' An index past the end throws, which falls back to item 0. On an empty list that second
        ' attempt also throws and is swallowed in SelectFirstProfilesList, leaving no selection.
        Try
            LB_RASConnectionNames.SelectedIndex = ItemIndex
        Catch objException As Exception
            SelectFirstProfilesList()
        End Try
    End Sub
    '****************************************
    ' handle the buttons show/hide logic
    '****************************************
    Private Sub ManageShowControls()
        ' Delete and properties act on the selected entry, so both are hidden and disabled when
        ' the list is empty while Add stays usable. This must run after each refill because the
        ' count changes.
        If LB_RASConnectionNames.Items.Count = 0 Then
            BT_DeleteRASCOnnection.Visible = False
            BT_DeleteRASCOnnection.Enabled = False
            BT_PropertyRASConnection.Visible = False
            BT_PropertyRASConnection.Enabled = False
            Return
        End If
        BT_DeleteRASCOnnection.Visible = True
        BT_DeleteRASCOnnection.Enabled = True
        BT_PropertyRASConnection.Visible = True
        BT_PropertyRASConnection.Enabled = True
    End Sub
    '*****************************************************************
    ' handle the edit RAS connection
    '*****************************************************************
    Private Sub OnPropertyRASConnection()
        Try
            ' The edit form is loaded with the selected entry's name, and its result returns
            ' through OnEvent_rmEditRASConnectionDone, not here.
            objfrmEditRAS.InitEdit_frmEditRAS(CStr(LB_RASConnectionNames.SelectedItem))
            objfrmEditRAS.Show()
            objfrmEditRAS.BringToFront()
        Catch objException As Exception
        End Try

    End Sub
    '*****************************************************************
    ' handle the add RAS connection
    '*****************************************************************
    Private Sub OnAddRASConnection()
        ' The shared edit form is prepared for a new entry by the Init call made just before Show.
        objfrmEditRAS.InitAdd_frmEditRAS()
        objfrmEditRAS.Show()
        objfrmEditRAS.BringToFront()
    End Sub

    '*****************************************************************
    ' handle the done event from edit ras connection
    '*****************************************************************
    Private Sub OnEvent_rmEditRASConnectionDone(ByVal boOK As Boolean, _
    ByVal strRASConnectionName As String, _
    ByVal strRASUserName As String, _
    ByVal strRASPassword As String, _
    ByVal strRASPhoneNumber As String, _
    ByVal strRASDeviceName As String, _
    ByVal strAccessPointName As String, _
    ByVal strATCommandsBeforeDialing As String) Handles objfrmEditRAS.Event_Done
        ' Runs for both outcomes of the edit form: this form comes back to the front either way,
        ' but only OK stores anything. The settings object is reset before the fields are set, so
        ' values frmEditRAS does not supply come from GPRSData's reset. The settings are then
        ' written under the connection name and that name is added to the settings directory.
        Dim objUtils As ProntoLib.Utilities
        Dim objRASConnectionSetting As GPRSData.clsRASConnectionSettings


        Me.Show()
        Me.BringToFront()


        If boOK Then

            ' add the directori to the list
            Try
                objRASConnectionSetting = New GPRSData.clsRASConnectionSettings
                GPRSData.ResetRASConnectionSettingsExt(objRASConnectionSetting)
                objRASConnectionSetting.connectionname = strRASConnectionName
                objRASConnectionSetting.username = strRASUserName
                objRASConnectionSetting.passsword = strRASPassword
                objRASConnectionSetting.phonenumber = strRASPhoneNumber
                objRASConnectionSetting.rasdevice = strRASDeviceName
                objRASConnectionSetting.accesspointname = strAccessPointName
                objRASConnectionSetting.atcommandsbeforedialing = strATCommandsBeforeDialing

                ' save the profil settings
                GPRSData.WriteRASConnectionSettingsExt(strRASConnectionName, objRASConnectionSetting)
                GPRSData.AddAndWriteDirectoryRASConnectionSettingsExt(strRASConnectionName)

            Catch objException As Exception
            End Try

            ' Runs even when the writes above failed, since their exceptions are swallowed.
            objUtils = New ProntoLib.Utilities
            objUtils.SaveRegistry()

            ' select the added RAS entrie
            m_strLastRASConnection = strRASConnectionName
            ' Extract the list
            Fill_LB_Profile()
            ManageShowControls()
            LB_RASConnectionNames.Focus()

        End If
    End Sub
    ' test if a profile is a standard profile
    Public Shared Function IsProfileAStandardProfile(ByVal strProfileName As String) As Boolean
        ' Shared, so it needs no form instance. The name is upper-cased before matching, so "usb"
        ' or "Com1_115k" count as standard, while Nothing and any other name give False.
        Dim strProfileNameUCase As String

        ' check if standard profile
        Try
            If strProfileName Is Nothing Then
                Return (False)
            End If

            strProfileNameUCase = strProfileName.ToUpper
            Select Case strProfileNameUCase
                Case C_STANDARDPROFILE_BTAS
                    Return (True)
                Case C_STANDARDPROFILE_COM1_115K
                    Return (True)
                Case C_STANDARDPROFILE_USB
                    Return (True)
                Case C_STANDARDPROFILE_IRDA
                    Return (True)
            End Select
        Catch objException As Exception
        End Try

        ' no standard idicated by name
        Return (False)

    End Function
    '*****************************************************************
    ' handle the delete RAS connection
    '*****************************************************************
    Private Sub OnDeleteRASConnection()
        ' The answer arrives later in MB_DeleteProfile through the passed delegate, so the
        ' selected index and name are stored in fields here for DeleteProfile.
        Dim strDeleteASRConnection As String
        Try
            m_intIndexOfDeleteProfile = LB_RASConnectionNames.SelectedIndex
            Try
                m_strNameOfDeleteProfile = CStr(LB_RASConnectionNames.SelectedItem)
                ' With no selection the conversion gives Nothing, which is turned into an empty
                ' name.
                If m_strNameOfDeleteProfile Is Nothing Then
                    m_strNameOfDeleteProfile = ""
                End If
            Catch objException As Exception
            End Try
            strDeleteASRConnection = m_Strings.txt_DeleteRASConnection & " " & CStr(LB_RASConnectionNames.SelectedItem)
            StandardDialogs.MsgBox.Show(strDeleteASRConnection, _
                StandardDialogs.MsgBox.enButtons.YesNo, _
                StandardDialogs.MsgBox.enDefaultBt.Bt3, _
                AddressOf MB_DeleteProfile)
        Catch objException As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Only Yes leads to deletion; No and Cancel leave the entries unchanged.
    ''' </summary>
    Private Sub MB_DeleteProfile(ByVal result As DialogResult)
        Select Case result

            Case DialogResult.Yes
                DeleteProfile()

            Case DialogResult.No, DialogResult.Cancel
                ' do nothing

        End Select

    End Sub
    '*****************************************************************
    ' delete ras connection
    '*****************************************************************
    Private Sub DeleteProfile()
        ' Deletes every phonebook entry whose name matches exactly, then the GPRSData settings and
        ' directory entry for that name. It saves the registry and refreshes the list. The
        ' settings cleanup runs even if the phonebook deletion failed.
        Dim boRasDone As Boolean
        Dim objUtils As ProntoLib.Utilities

        Dim objEntry As Intelliprog.Net.RasEntry


        Try
            Try
                ' delete the ras entrie
                For Each objEntry In Intelliprog.Net.Ras.Entries
                    If String.Compare(m_strNameOfDeleteProfile, objEntry.Name) = 0 Then
                        boRasDone = Intelliprog.Net.Ras.DeleteEntry(objEntry)
                    End If
                Next
            Catch objException As Exception
            End Try
            ' delete the registry entries
            Try
                GPRSData.DeleteRASConnectionSettingsExt(m_strNameOfDeleteProfile)
                GPRSData.RemoveAndWriteDirectoryRASConnectionSettingsExt(m_strNameOfDeleteProfile)
            Catch objException As Exception
            End Try
            ' Write the config file back to disk
            objUtils = New ProntoLib.Utilities
            objUtils.SaveRegistry()

            ' refresh
            Fill_LB_Profile()
            ManageShowControls()
            ' Reselects the old position so the next entry moves under the cursor. Deleting index
            ' 2 of four entries leaves three and selects the former index 3. Deleting index 3 of
            ' four is out of range and falls back to item 0.
            SelectProfilesList(m_intIndexOfDeleteProfile)
            LB_RASConnectionNames.Focus()

        Catch objException As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The form is hidden, not closed, so the caller can run MyInit and show it again.
    ''' </summary>
    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        Dim strSelectedName As String
        Try
            strSelectedName = CStr(LB_RASConnectionNames.SelectedItem)
        Catch obEx As Exception
            strSelectedName = ""
        End Try
        RaiseEvent Event_Done(True, strSelectedName)
        Me.Hide()
    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click

        ' Cancel reports False with an empty name; add, edit and delete actions taken meanwhile
        ' are not undone.
        RaiseEvent Event_Done(False, "")
        Me.Hide()
    End Sub


    Private Sub BT_AddRASCOnnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_AddRASCOnnection.Click
        OnAddRASConnection()
    End Sub

    Private Sub BT_PropertyRASConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_PropertyRASConnection.Click
        OnPropertyRASConnection()
    End Sub

    Private Sub BT_DeleteRASCOnnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_DeleteRASCOnnection.Click
        OnDeleteRASConnection()
    End Sub
End Class
