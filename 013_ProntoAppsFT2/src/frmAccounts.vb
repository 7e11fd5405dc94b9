' Keeps a working list of mail accounts built from the caller's accounts, shows it with the
' default account first, and lets the user add, edit, delete or choose the default account. Adding
' and editing are passed to formAccountSettings, and that form's events bring the list up to date
' again. Only OK hands the working list back, through OnAccountsDataChanged. InitAccountsForm must
' run before the form is used, and formAccountSettings must be assigned from outside first.
' ShowMe, HideMe and RunFormAccountSettings keep the shared name list on frmDirectEmailClient up
' to date.
Imports DirectMailClient

<System.CLSCompliant(False)> Public Class frmAccounts
   Public Event OnAccountsDataChanged(ByVal oAccounts As Email.Tools.Accounts)
   Public Event CleanUpDataForAccount(ByVal sAccountUID As String)
   Public Event ShowAdvancedIMAPSettings(ByVal oAccount As Email.Tools.Account)
   Public Event OnAccountsFormHide()

   ''' <summary>
   ''' Never created in this class; Add and Edit call it directly, so it has to be assigned before
   ''' either button is used.
   ''' </summary>
   Public WithEvents formAccountSettings As frmAccountSettings
   ''' <summary>
   ''' The account that RefreshAccountsList selects again; set to Nothing when the refresh should
   ''' select the top entry.
   ''' </summary>
   Private oLastEditedAccount As Email.Tools.Account
   ''' <summary>
   ''' The copied account that carried the default flag when InitAccountsForm ran; Cancel puts the
   ''' flag back on it.
   ''' </summary>
   Private oOldDefaultAccount As Email.Tools.Account
   ''' <summary>
   ''' Set by RefreshAccountsList to the last flagged account it finds, so Cancel can tell whether
   ''' the default changed.
   ''' </summary>
   Private oNewDefaultAccount As Email.Tools.Account
   Public bFormActive As Boolean = False

   ''' <summary>
   ''' Does nothing while formAccountSettings is unassigned; it only shows the form when it is
   ''' hidden, then brings it to the front.
   ''' </summary>
   Private Sub RunFormAccountSettings()
      If Not (formAccountSettings Is Nothing) Then
         frmDirectEmailClient.listofShownForms.Add(formAccountSettings.Name)
         If Not formAccountSettings.Visible Then
            formAccountSettings.ShowMe()
         End If
         formAccountSettings.BringToFront()

      End If
   End Sub


   ''' <summary>
   ''' Localizes the controls and registers OK and Cancel as the form's default and cancel buttons.
   ''' </summary>
   Dim WithEvents oFR As Pronto.FormReader
   Dim oMailClientMessages As clsEmailClientStrings
   ''' <summary>
   ''' The working copy of the accounts, replaced on every InitAccountsForm call.
   ''' </summary>
   Dim oMailAccounts As New Email.Tools.Accounts

   Sub New(ByVal oMailClientStrings As clsEmailClientStrings)

      ' This call is required by the Windows Form Designer.
      InitializeComponent()

      ' Add any initialization after the InitializeComponent() call.
      oMailClientMessages = oMailClientStrings
      ' The strings are stored first because the list refresh and dialogs read them.
      MyNew("EmailClientLoc.xml")
   End Sub

   Sub MyNew(ByVal sLocFile As String)
      oFR = New Pronto.FormReader(Me, False)
      oFR.SetDefaultButton(btnOK)
      oFR.SetCancelButton(btnCancel)

      oFR.LocalizeControls(sLocFile, Nothing)

   End Sub


   Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
      ' If A was the default on opening and the user made B the default, A is flagged again and B
      ' unflagged.
      If Not oOldDefaultAccount Is oNewDefaultAccount Then
         If Not oOldDefaultAccount Is Nothing Then oOldDefaultAccount.bDefaultAccount = True
         oNewDefaultAccount.bDefaultAccount = False
      End If

      HideMe()
      RaiseEvent OnAccountsFormHide()
   End Sub


   ''' <summary>
   ''' Each given account goes into a new Account built from it, so the list edited here is kept
   ''' apart from the caller's list until OK; the last flagged account becomes oOldDefaultAccount.
   ''' </summary>
   Public Sub InitAccountsForm(ByVal oAccounts As Email.Tools.Accounts)
      oMailAccounts = New Email.Tools.Accounts

      If Not oAccounts Is Nothing AndAlso oAccounts.Items.Count > 0 Then
         For Each oAccount As Email.Tools.Account In oAccounts.Items
            Dim newAccount As New Email.Tools.Account(oAccount)
            oMailAccounts.Items.Add(newAccount)
            If newAccount.bDefaultAccount Then
               oOldDefaultAccount = newAccount
            End If
         Next
      End If
      oLastEditedAccount = Nothing
      RefreshAccountsList()
      lstAccounts.Focus()
   End Sub

   Private Sub RefreshAccountsList()
      lstAccounts.Items.Clear()

      If Not oMailAccounts Is Nothing AndAlso oMailAccounts.Items.Count > 0 Then

         ' Two passes after the name sort put the default first. Example: Beta (default), Alpha
         ' and Gamma are listed as Beta, Alpha, Gamma.
         oMailAccounts.Items.Sort(New Email.Tools.SortAccountByNameComparer)

         Dim iCount As Integer
         For iCount = 0 To oMailAccounts.Items.Count - 1
            If oMailAccounts.Item(iCount).bDefaultAccount Then
               lstAccounts.Items.Add(oMailAccounts.Item(iCount))
               oNewDefaultAccount = oMailAccounts.Item(iCount)
            End If
         Next

         For iCount = 0 To oMailAccounts.Items.Count - 1
            If Not oMailAccounts.Item(iCount).bDefaultAccount Then
               lstAccounts.Items.Add(oMailAccounts.Item(iCount))
            End If
         Next
         ' Choosing a default only makes sense when there are two or more accounts.
         If oMailAccounts.Items.Count > 1 Then btnSetAsDefault.Enabled = True Else btnSetAsDefault.Enabled = False
         btnDelete.Enabled = True
         btnEdit.Enabled = True

      Else ' This else should never happen it is just to correct some hypothetical unsynchronized data
         btnSetAsDefault.Enabled = False
         btnDelete.Enabled = False
         btnEdit.Enabled = False
         ' The placeholder string becomes the only item and gets selected below, which is why Edit
         ' and Delete are disabled and the other handlers cast with TryCast.
         lstAccounts.Items.Add(oMailClientMessages.msg_NoAccountsDefined)

      End If
      ' Selects the account that was just edited or added, or else the top entry, the default.
      If Not oLastEditedAccount Is Nothing Then
         lstAccounts.SelectedItem = oLastEditedAccount
      Else
         lstAccounts.SelectedIndex = 0 ' Select the first account for increased usability
      End If
   End Sub

   Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
      HideMe()

      ' The only point where changes leave this form.
      RaiseEvent OnAccountsDataChanged(oMailAccounts)
   End Sub

   Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

      Dim oAccount As New Email.Tools.Account
      ' Format "N" gives 32 hex digits without hyphens.
      oAccount.sAccountUID = System.Guid.NewGuid.ToString("N")
      oAccount.sDefaultWord = oMailClientMessages.msg_Default
      oAccount.sIMAPWord = oMailClientMessages.msg_IMAP
      oAccount.sPOPWord = oMailClientMessages.msg_POP

      oLastEditedAccount = oAccount
      ' True marks the account as new; it only joins the list when NewMailAccount is raised.
      formAccountSettings.InitAccountSettingsForm(oAccount, oMailAccounts, True)
      RunFormAccountSettings()

   End Sub


   ''' <summary>
   ''' Called back by the confirmation box. The cleanup event is raised before removal so handlers
   ''' still receive the account's UID.
   ''' </summary>
   Private Sub DeleteAccountDialogResult(ByVal dlgRes As DialogResult)

      If dlgRes = DialogResult.Yes Then
         If Not oMailAccounts Is Nothing AndAlso oMailAccounts.Items.Count > 0 AndAlso lstAccounts.SelectedIndex > -1 Then
            RaiseEvent CleanUpDataForAccount((TryCast(lstAccounts.SelectedItem, Email.Tools.Account)).sAccountUID)
            oMailAccounts.Items.Remove(TryCast(lstAccounts.SelectedItem, Email.Tools.Account))
         End If
         ' Cleared so that the refresh selects the top entry, the default while it remains, and
         ' not an account edited before.
         oLastEditedAccount = Nothing
         RefreshAccountsList()
         ' Whichever account is selected after the refresh becomes the default: the top entry.
         SetDefaultAccount()
      End If

   End Sub

   Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
      If Not oMailAccounts Is Nothing AndAlso oMailAccounts.Items.Count > 0 AndAlso lstAccounts.SelectedIndex > -1 Then
         ' The answer arrives asynchronously in DeleteAccountDialogResult; the second button is
         ' preselected.
         Pronto.StandardDialogs.MsgBox.Show(oMailClientMessages.msg_Account & " " & lstAccounts.SelectedItem.ToString & " " & oMailClientMessages.msg_YouWantToDeleteIt, oMailClientMessages.msg_Account & " " & lstAccounts.SelectedItem.ToString & " " & oMailClientMessages.msg_YouWantToDeleteIt, Pronto.StandardDialogs.MsgBox.enButtons.YesNo, Pronto.StandardDialogs.MsgBox.enDefaultBt.Button2, AddressOf DeleteAccountDialogResult)
      End If
   End Sub

   Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
      Dim oSelectedAccount As Email.Tools.Account
      If oMailAccounts.Items.Count < 1 Then Exit Sub
      If lstAccounts.SelectedIndex > -1 Then
         oLastEditedAccount = TryCast(lstAccounts.SelectedItem, Email.Tools.Account)

         ' Matches by reference, so the settings form edits the object that sits in the working
         ' list.
         For Each oSelectedAccount In oMailAccounts.Items
            If TryCast(lstAccounts.SelectedItem, Email.Tools.Account) Is oSelectedAccount Then
               formAccountSettings.InitAccountSettingsForm(oSelectedAccount, oMailAccounts, False)
               RunFormAccountSettings()
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Makes the selected list entry the default through the Accounts.DefaultAccount property, then
   ''' refreshes so that it moves to the top.
   ''' </summary>
   Private Sub SetDefaultAccount()
      If oMailAccounts.Items.Count < 1 Then Exit Sub
      If lstAccounts.SelectedIndex > -1 Then
         Dim oSelectedAccount As Email.Tools.Account
         For Each oSelectedAccount In oMailAccounts.Items
            If oSelectedAccount Is TryCast(lstAccounts.SelectedItem, Email.Tools.Account) Then
               oMailAccounts.DefaultAccount = oSelectedAccount
            End If
         Next
      End If
      RefreshAccountsList()
   End Sub

   Private Sub btnSetAsDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetAsDefault.Click
      ' Cleared so the refresh selects the top entry and not an account edited earlier.
      oLastEditedAccount = Nothing
      SetDefaultAccount()
   End Sub

   Private Sub formAccountSettings_NewMailAccount(ByVal oAccount As Email.Tools.Account) Handles formAccountSettings.NewMailAccount
      oMailAccounts.Items.Add(oAccount)
      RefreshAccountsList()
      ' The new account is selected after the refresh, so when no default exists yet, for example
      ' with the first account, it becomes the default.
      If (oMailAccounts.DefaultAccount Is Nothing) Then SetDefaultAccount()
   End Sub

   Private Sub formAccountSettings_MailAccountDataChanged() Handles formAccountSettings.MailAccountDataChanged
      RefreshAccountsList()
      If (oMailAccounts.DefaultAccount Is Nothing) Then SetDefaultAccount()
   End Sub

   Private Sub formAccountSettings_StartIMAPAdvancedSettings(ByVal oaccount As Email.Tools.Account) Handles formAccountSettings.StartIMAPAdvancedSettings
      ' Passes the request on to the owner of this form unchanged.
      RaiseEvent ShowAdvancedIMAPSettings(oaccount)
   End Sub


   Public Sub ShowMe()
      If frmDirectEmailClient.listofShownForms.Count > 0 Then
         ' Removing matching entries before adding keeps this form's name in the shared list only
         ' once.
         frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) _
                                    item.CompareTo(Me.Name) = 0)
      End If
      frmDirectEmailClient.listofShownForms.Add(Me.Name)

      Me.Show()

   End Sub

   Public Sub HideMe()
      If frmDirectEmailClient.listofShownForms.Count > 0 Then
         frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) _
                                    item.CompareTo(Me.Name) = 0)

      End If
      Me.Hide()
   End Sub

   Private Sub frmAccounts_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
      ' Lets outside code check whether this form is currently active.
      bFormActive = True
   End Sub

   Private Sub frmAccounts_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
      bFormActive = False
   End Sub

End Class
