Imports DirectMailClient.Email.Tools

''' <summary>
''' Dialog for one mail account. It is hidden, not closed, between uses, so control values persist
''' until FillAccountDataToControls overwrites them. Edits go directly into the Account passed to
''' InitAccountSettingsForm, and the caller learns of them through the three events.
''' </summary>
<CLSCompliant(False)> _
Public Class frmAccountSettings

#Region "Internal class members"
    Private oMailAccount As Account
    Private oAllMailAccounts As Accounts
    Private WithEvents oFR As Pronto.FormReader
    Private oEmailClientStrings As clsEmailClientStrings
#End Region


    ''' <summary>
    ''' Initializes a new instance of the <see cref="frmAccountSettings" /> class.
    ''' </summary>
    ''' <param name="oMailClientStrings">The mail client strings.</param>
    Public Sub New(ByVal oMailClientStrings As clsEmailClientStrings)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MyNew("EmailClientLoc.xml")
        ' MyNew does not use oEmailClientStrings, so it can be assigned after localization.
        oEmailClientStrings = oMailClientStrings
    End Sub

    Public bFormActive As Boolean = False

    ''' <summary>
    ''' Prepares the text boxes, the form reader and the localization of the controls.
    ''' </summary>
    ''' <param name="sLocFile">The s loc file.</param>
    Sub MyNew(ByVal sLocFile As String)

        Me.txtPOPAddress.NonLiteraryContext = True
        Me.txtSMTPAddress.NonLiteraryContext = True
        Me.txtUserName.NonLiteraryContext = True
        Me.txtPassword.NonLiteraryContext = True
        Me.txtEmailAddress.NonLiteraryContext = True
        Me.txtName.NonLiteraryContext = True

        Me.txtSMTPPassword.NonLiteraryContext = True
        Me.txtSMTPUserName.NonLiteraryContext = True
        Me.txtYourName.NonLiteraryContext = True
        Me.txtPOPPort.NonLiteraryContext = True
        Me.txtSMTPPort.NonLiteraryContext = True
        Me.txtPasswordRepeat.NonLiteraryContext = True
        Me.txtSMTPPasswordRepeat.NonLiteraryContext = True

        'Create the FormReader.

        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(Me.btnOK)
        oFR.SetCancelButton(Me.btnCancel)

        'Call LocalizeControls.

        oFR.LocalizeControls(sLocFile, Nothing)
    End Sub

#Region "Form's buttons click"

    ''' <summary>
    ''' Handles the Click event of the btnClose control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' After the reference is dropped, InitAccountSettingsForm must run again before the
        ' handlers that read oMailAccount can fire.
        Me.oMailAccount = Nothing
        HideMe()
    End Sub

#End Region

    ''' <summary>
    ''' Fills the account data.
    ''' </summary>
    Private Sub FillAccountDataToControls()
        Me.txtName.Text = oMailAccount.sAccountName
        Me.txtYourName.Text = oMailAccount.sYourName
        Me.txtEmailAddress.Text = oMailAccount.sEmailAddress
        If Not String.IsNullOrEmpty(oMailAccount.oIMAPSettings.sIMAPAddr) Then
            chkUseImap.Checked = True
        ElseIf Not String.IsNullOrEmpty(oMailAccount.oPOPSettings.sPOPAddr) Then
            chkUsePOP.Checked = True
        ElseIf Me.txtIMAPAddress.Text <> "" Then
            chkUseImap.Checked = True
        Else
            chkUsePOP.Checked = True
        End If
        ' This is needed when chkUseImap was already checked for the previous account: assigning
        ' True again raises no CheckStateChanged, so EnableIMAPOrPOP does not run.
        chkUseSSL.Enabled = chkUseImap.Checked
        ' IIf evaluates both branches, which here are plain field reads. With no IMAP address the
        ' credentials come from the POP settings.
        Me.txtUserName.Text = IIf(oMailAccount.oIMAPSettings.sIMAPAddr = "", oMailAccount.oPOPSettings.sPOPUser, oMailAccount.oIMAPSettings.sIMAPUser)
        Me.txtPassword.Text = IIf(oMailAccount.oIMAPSettings.sIMAPAddr = "", oMailAccount.oPOPSettings.sPOPPass, oMailAccount.oIMAPSettings.sIMAPPass)
        Me.txtPasswordRepeat.Text = IIf(oMailAccount.oIMAPSettings.sIMAPAddr = "", oMailAccount.oPOPSettings.sPOPPass, oMailAccount.oIMAPSettings.sIMAPPass)
        Me.txtIMAPAddress.Text = oMailAccount.oIMAPSettings.sIMAPAddr
        ' These are filled after the protocol box is set, so the stored ports replace the defaults
        ' that EnableIMAPOrPOP put in. The IMAP SSL box is set from the stored bUseSSL first; its
        ' handler puts in 993 or 143, which the stored port then replaces. Setting the IMAP port
        ' also runs txtIMAPPort_TextChanged, so a stored "993" checks chkUseSSL and "143" clears
        ' it. The SMTP port likewise follows its SSL box, whose handler puts in 465 or 25.
        Me.chkUseSSL.Checked = oMailAccount.oIMAPSettings.bUseSSL
        Me.txtIMAPPort.Text = oMailAccount.oIMAPSettings.sIMAPPort
        Me.txtPOPAddress.Text = oMailAccount.oPOPSettings.sPOPAddr
        Me.txtPOPPort.Text = oMailAccount.oPOPSettings.sPOPPort
        Me.txtSMTPAddress.Text = oMailAccount.oSMTPSettings.sSMTPAddr
        Me.chkSMTPuseSSL.Checked = oMailAccount.oSMTPSettings.bUseSSL
        Me.txtSMTPPort.Text = oMailAccount.oSMTPSettings.sSMTPPort
        If oMailAccount.oSMTPSettings.bDifferentUserAndPasswordForSMTP Then
            Me.chkDifferentUserAndPasswordForSMTP.Checked = True
            Me.txtSMTPUserName.Enabled = True
            Me.txtSMTPPassword.Enabled = True
            Me.txtSMTPPasswordRepeat.Enabled = True
            Me.txtSMTPUserName.Text = oMailAccount.oSMTPSettings.sSMTPUser
            Me.txtSMTPPassword.Text = oMailAccount.oSMTPSettings.sSMTPPass
            Me.txtSMTPPasswordRepeat.Text = oMailAccount.oSMTPSettings.sSMTPPass
        Else
            Me.chkDifferentUserAndPasswordForSMTP.Checked = False
            Me.txtSMTPUserName.Enabled = False
            Me.txtSMTPPassword.Enabled = False
            Me.txtSMTPPasswordRepeat.Enabled = False
            Me.txtSMTPUserName.Text = ""
            Me.txtSMTPPassword.Text = ""
            Me.txtSMTPPasswordRepeat.Text = ""
        End If

        Me.chkIncludeThisAccountWhenSendingMessages.Checked = oMailAccount.oSMTPSettings.bActive

        If Not String.IsNullOrEmpty(oMailAccount.oIMAPSettings.sIMAPAddr) Then
            Me.chkIncludeThisAccountWhenReceivingMessages.Checked = oMailAccount.oIMAPSettings.bActive
        Else
            Me.chkIncludeThisAccountWhenReceivingMessages.Checked = oMailAccount.oPOPSettings.bActive
        End If

        ' The leave-on-server box is enabled only when the stored POP settings are active.
        ' Otherwise it keeps its current check state.
        Me.chkLeaveMessagesOnTheServer.Enabled = oMailAccount.oPOPSettings.bActive
        If Me.chkLeaveMessagesOnTheServer.Enabled Then chkLeaveMessagesOnTheServer.Checked = oMailAccount.oPOPSettings.bLeaveReceivedMessagesOnTheServer

        If Me.chkCheckForNewMessages.Enabled Then
            chkCheckForNewMessages.Checked = oMailAccount.bCheckForNewMessages
            ' The list holds strings, so the stored number is converted to match an item, e.g. 15
            ' selects "15".
            lstCheckEveryNMinutes.SelectedItem = CStr(oMailAccount.iCheckForNewMessagesMinutesInterval)
        End If
    End Sub

#Region "Set the account data when form OK button is pressed"

    ''' <summary>
    ''' Passwords the not match dialog result.
    ''' </summary>
    ''' <param name="dlgRes">The DLG res.</param>
    Private Sub PasswordNotMatchDialogResult(ByVal dlgRes As System.Windows.Forms.DialogResult)
        Me.txtPasswordRepeat.Focus()
    End Sub

    ''' <summary>
    ''' SMTPs the password not match dialog result.
    ''' </summary>
    ''' <param name="dlgRes">The DLG res.</param>
    Private Sub SMTPPasswordNotMatchDialogResult(ByVal dlgRes As System.Windows.Forms.DialogResult)
        Me.txtSMTPPasswordRepeat.Focus()
    End Sub

    ''' <summary>
    ''' Sets the account data.
    ''' </summary>
    ''' <returns>
    ''' <c>true</c> if the entered data was valid and stored in the account, <c>false</c> otherwise.
    ''' </returns>
    Private Function SetAccountData() As Boolean
        ' The address is validated before the duplicate scan, so the scan only compares valid
        ' addresses.
        If Not util.IsValidEmailAddress(Me.txtEmailAddress.Text) Then
            Me.txtEmailAddress.Focus()
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_ErrorIn.Trim & " " & .msg_ToFieldNameString.Trim & " " & .msg_TextField.Trim & " " & .msg_TheEmailAddressIsNotValid.Trim, .msg_ErrorIn.Trim & " " & .msg_EmailAddressField.Trim & " " & .msg_TextField.Trim & " " & .msg_TheEmailAddressIsNotValid.Trim)
            End With
            Return False
        End If
        If Not Me.oAllMailAccounts Is Nothing AndAlso Me.oAllMailAccounts.Items.Count > 0 Then
            For Each oAccount As Account In Me.oAllMailAccounts.Items
                ' The scan stops at the first account with the same trimmed address. If that entry
                ' is this very object (by reference), the address is accepted; otherwise it counts
                ' as taken. E.g. editing an account without changing its address passes.
                If oAccount.sEmailAddress.Trim = Me.txtEmailAddress.Text.Trim Then
                    If oAccount Is Me.oMailAccount Then
                        Exit For
                    Else
                        Me.txtEmailAddress.Focus()
                        With Me.oEmailClientStrings
                            Pronto.StandardDialogs.MsgBox.Show(.msg_AnAccountIsAlreadyDefinedForTheProvidedEmailAddress.Trim, .msg_AnAccountIsAlreadyDefinedForTheProvidedEmailAddress.Trim)
                        End With
                        Return False
                    End If
                End If
            Next
        End If
        ' The ElseIf chain reports only the first failing field and moves focus to it; port errors
        ' leave focus where it is. Replace("&", "") drops the mnemonic marker from the label text.
        If Me.txtName.Text = "" Then
            Me.txtName.Focus()
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblAccountName.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim, .msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblAccountName.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim)
            End With
            Return False
        ElseIf Me.txtYourName.Text = "" Then
            Me.txtYourName.Focus()
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblYourName.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim, .msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblYourName.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim)
            End With
            Return False
        ElseIf Me.chkUseImap.Checked = True AndAlso Me.txtIMAPAddress.Text = "" Then
            Me.txtIMAPAddress.Focus()
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblIMAPAddress.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim, .msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblIMAPAddress.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim)
            End With
            Return False
        ElseIf Me.chkUseImap.Checked AndAlso Not util.IsValidPortNumber(Me.txtIMAPPort.Text) Then
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_NotAValidPortNumberIn.Trim & " " & .msg_IMAPport.Trim, .msg_NotAValidPortNumberIn.Trim & " " & .msg_IMAPport.Trim)
            End With
            Return False
        ElseIf Not Me.chkUseImap.Checked AndAlso Me.txtPOPAddress.Text = "" Then
            Me.txtPOPAddress.Focus()
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblPOP.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim, .msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblPOP.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim)
            End With
            Return False
        ElseIf Not Me.chkUseImap.Checked AndAlso Not util.IsValidPortNumber(Me.txtPOPPort.Text) Then
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_NotAValidPortNumberIn.Trim & " " & .msg_POP3port.Trim, .msg_NotAValidPortNumberIn.Trim & " " & .msg_POP3port.Trim)
            End With
            Return False
        ElseIf Me.txtSMTPAddress.Text = "" Then
            Me.txtSMTPAddress.Focus()
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblSMTPServer.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim, .msg_PleaseEnterSomeText.Trim & " " & .msg_In.Trim & " " & Me.lblSMTPServer.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim)
            End With
            Return False
        ElseIf Not util.IsValidPortNumber(Me.txtSMTPPort.Text) Then
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_NotAValidPortNumberIn.Trim & " " & .msg_SMTPport.Trim, .msg_NotAValidPortNumberIn.Trim & " " & .msg_SMTPport.Trim)
            End With
            Return False
        ElseIf Me.txtUserName.Text = "" Then
            Me.txtUserName.Focus()
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_PleaseEnterTheUserName.Trim & " " & .msg_In.Trim & " " & Me.lblUserName.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim, .msg_PleaseEnterTheUserName.Trim & " " & .msg_In.Trim & " " & Me.lblUserName.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim)
            End With
            Return False
        ElseIf Me.txtPassword.Text = "" Then
            Me.txtPassword.Focus()
            With Me.oEmailClientStrings
                Pronto.StandardDialogs.MsgBox.Show(.msg_PleaseEnterTheUserName.Trim & " " & .msg_In.Trim & " " & Me.lblPassword.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim, .msg_PleaseEnterTheUserName.Trim & " " & .msg_In.Trim & " " & Me.lblPassword.Text.Replace("&", "").Trim & " " & .msg_TextField.Trim)
            End With
            Return False
        ElseIf Me.txtPassword.Text <> Me.txtPasswordRepeat.Text Then
            ' MsgBox.Show gets a callback, so focus moves to the repeat box once the message
            ' returns its result.
            Pronto.StandardDialogs.MsgBox.Show(Me.oEmailClientStrings.msg_YourPasswordsDidNotMatch, Me.oEmailClientStrings.msg_YourPasswordsDidNotMatch, , , AddressOf PasswordNotMatchDialogResult)
            Return False
        ElseIf Me.txtSMTPPassword.Text <> Me.txtSMTPPasswordRepeat.Text Then
            Pronto.StandardDialogs.MsgBox.Show(Me.oEmailClientStrings.msg_YourPasswordsDidNotMatch, Me.oEmailClientStrings.msg_YourPasswordsDidNotMatch, , , AddressOf SMTPPasswordNotMatchDialogResult)
            Return False
        Else
            'visual fields:
            oMailAccount.sAccountName = txtName.Text
            oMailAccount.sYourName = txtYourName.Text
            oMailAccount.sEmailAddress = txtEmailAddress.Text

            'IMAP fields:
            oMailAccount.oIMAPSettings.sIMAPAddr = IIf(chkUseImap.Checked, txtIMAPAddress.Text, "")
            oMailAccount.oIMAPSettings.sIMAPPort = IIf(chkUseImap.Checked, txtIMAPPort.Text, "")
            oMailAccount.oIMAPSettings.sIMAPUser = IIf(chkUseImap.Checked, txtUserName.Text, "")
            oMailAccount.oIMAPSettings.sIMAPPass = IIf(chkUseImap.Checked, txtPassword.Text, "")

            'POP fields:
            oMailAccount.oPOPSettings.sPOPAddr = IIf(chkUsePOP.Checked, txtPOPAddress.Text, "")
            oMailAccount.oPOPSettings.sPOPPort = IIf(chkUsePOP.Checked, txtPOPPort.Text, "")
            oMailAccount.oPOPSettings.sPOPUser = IIf(chkUsePOP.Checked, txtUserName.Text, "")
            oMailAccount.oPOPSettings.sPOPPass = IIf(chkUsePOP.Checked, txtPassword.Text, "")

            If chkUseImap.Checked = True Then
                oMailAccount.oIMAPSettings.bActive = Me.chkIncludeThisAccountWhenReceivingMessages.Checked
                oMailAccount.oIMAPSettings.bUseSSL = chkUseSSL.Checked
                oMailAccount.oPOPSettings.bActive = False
            Else
                oMailAccount.oPOPSettings.bActive = Me.chkIncludeThisAccountWhenReceivingMessages.Checked
                oMailAccount.oIMAPSettings.bActive = False
                ' Under IMAP, or with receiving off, the stored leave-on-server flag keeps its
                ' earlier value.
                If oMailAccount.oPOPSettings.bActive Then
                    oMailAccount.oPOPSettings.bLeaveReceivedMessagesOnTheServer = chkLeaveMessagesOnTheServer.Checked
                End If
            End If

            'SMTP fields:
            oMailAccount.oSMTPSettings.sSMTPAddr = txtSMTPAddress.Text
            oMailAccount.oSMTPSettings.sSMTPPort = txtSMTPPort.Text
            oMailAccount.oSMTPSettings.bDifferentUserAndPasswordForSMTP = chkDifferentUserAndPasswordForSMTP.Checked
            ' Without separate SMTP credentials the incoming user and password are copied, so
            ' sSMTPUser and sSMTPPass always hold what is used for sending.
            If chkDifferentUserAndPasswordForSMTP.Checked Then
                oMailAccount.oSMTPSettings.sSMTPUser = txtSMTPUserName.Text
                oMailAccount.oSMTPSettings.sSMTPPass = txtSMTPPassword.Text
            Else
                oMailAccount.oSMTPSettings.sSMTPUser = txtUserName.Text
                oMailAccount.oSMTPSettings.sSMTPPass = txtPassword.Text
            End If
            oMailAccount.oSMTPSettings.bActive = Me.chkIncludeThisAccountWhenSendingMessages.Checked
            oMailAccount.oSMTPSettings.bUseSSL = chkSMTPuseSSL.Checked
            oMailAccount.bCheckForNewMessages = chkCheckForNewMessages.Checked
            ' Items are the strings 5 to 30, so "20" gives 20. With nothing selected, SelectedItem
            ' is Nothing and CInt gives 0. The interval is saved even when checking is off.
            oMailAccount.iCheckForNewMessagesMinutesInterval = CInt(Me.lstCheckEveryNMinutes.SelectedItem)


            ' The form is hidden before the events are raised. bNewMailAccount chooses the event:
            ' NewMailAccount passes the account, MailAccountDataChanged passes nothing.
            oMailAccount.bTouched = True
            HideMe()
            If Me.bNewMailAccount Then
                RaiseEvent NewMailAccount(oMailAccount)
            Else
                RaiseEvent MailAccountDataChanged()
            End If
            Return True
        End If
    End Function

#End Region

    ''' <summary>
    ''' Inits the account settings form all parameters are needed - when new item adding and when editing item.
    ''' </summary>
    ''' <param name="oAccount">The o account.</param>
    ''' <param name="oAllAccounts">The o all accounts.</param>
    ''' <param name="bNewAccount">if set to <c>true</c> [b new account].</param>
    <CLSCompliant(False)> _
    Public Sub InitAccountSettingsForm(ByRef oAccount As Account, ByVal oAllAccounts As Accounts, ByVal bNewAccount As Boolean)
        ' The flag and both references are set before FillAccountDataToControls, which reads
        ' oMailAccount. The form edits the passed Account object itself; oAccount is ByRef but
        ' never reassigned.
        Me.bNewMailAccount = bNewAccount
        Me.oAllMailAccounts = oAllAccounts
        Me.oMailAccount = oAccount
        Me.FillAccountDataToControls()
        Me.txtName.Focus()

    End Sub

    ''' <summary>
    ''' Handles the Click event of the btnOK control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' SetAccountData has already hidden the form and raised the account event by the time it
        ' returns True.
        If Me.SetAccountData Then
            HideMe()
        End If
    End Sub

#Region "Form controls changes"

    ''' <summary>
    ''' Handles the CheckStateChanged event of the chkDifferentUserAndPasswordForSMTP control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub chkDifferentUserAndPasswordForSMTP_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDifferentUserAndPasswordForSMTP.CheckedChanged
        ' Clearing the SMTP fields lets the SMTP repeat check in SetAccountData compare two empty
        ' strings.
        If Me.chkDifferentUserAndPasswordForSMTP.Checked = False Then
            Me.txtSMTPUserName.Text = ""
            Me.txtSMTPPassword.Text = ""
            Me.txtSMTPPasswordRepeat.Text = ""
        End If
        Me.txtSMTPUserName.Enabled = Me.chkDifferentUserAndPasswordForSMTP.Checked
        Me.txtSMTPPassword.Enabled = Me.chkDifferentUserAndPasswordForSMTP.Checked
        Me.txtSMTPPasswordRepeat.Enabled = Me.chkDifferentUserAndPasswordForSMTP.Checked
    End Sub

    ''' <summary>
    ''' Handles the CheckStateChanged event of the chkIncludeThisAccountWhenReceivingMessages control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub chkIncludeThisAccountWhenReceivingMessages_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIncludeThisAccountWhenReceivingMessages.CheckedChanged
        ' Under IMAP the leave-on-server box stays disabled by EnableIMAPOrPOP.
        If Me.chkUsePOP.Checked Then
            Me.chkLeaveMessagesOnTheServer.Enabled = Me.chkIncludeThisAccountWhenReceivingMessages.Checked
        End If
    End Sub

    ''' <summary>
    ''' Enables the IMAP or POP.
    ''' </summary>
    ''' <param name="bEnableIMAP">if set to <c>true</c> [b enable IMAP].</param>
    Private Sub EnableIMAPOrPOP(ByVal bEnableIMAP As Boolean)
        Me.txtIMAPAddress.Enabled = bEnableIMAP
        Me.txtIMAPPort.Enabled = bEnableIMAP
        ' The designer presets the IMAP port to 143, so this default only applies once the field
        ' is empty, e.g. after loading an account with no IMAP port. It is 993 with SSL checked
        ' and 143 without.
        If bEnableIMAP AndAlso String.IsNullOrEmpty(Me.txtIMAPPort.Text) _
            Then
            If Me.chkUseSSL.Checked Then
                Me.txtIMAPPort.Text = "993"
            Else
                Me.txtIMAPPort.Text = "143"
            End If
        End If
        Me.chkUseSSL.Enabled = bEnableIMAP
        Me.btnAdvancedSettings.Enabled = bEnableIMAP
        Me.txtPOPAddress.Enabled = Not bEnableIMAP
        Me.txtPOPPort.Enabled = Not bEnableIMAP
        ' This enables the box for any POP account.
        ' chkIncludeThisAccountWhenReceivingMessages_CheckStateChanged later narrows it to when
        ' receiving is on.
        Me.chkLeaveMessagesOnTheServer.Enabled = Not bEnableIMAP
        If Not bEnableIMAP AndAlso String.IsNullOrEmpty(Me.txtPOPPort.Text) _
            Then
            Me.txtPOPPort.Text = "110"
        End If
    End Sub

    ''' <summary>
    ''' Handles the CheckStateChanged event of the chkUseImap control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub chkUseImap_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseImap.CheckedChanged
        ' chkUseImap and chkUsePOP are kept opposite. Each handler sets the other box, whose
        ' handler then gives this box the value it already has, so the chain stops after one
        ' round. Unchecking IMAP therefore checks POP, which runs EnableIMAPOrPOP(False).
        If Me.chkUseImap.Checked Then
            Me.EnableIMAPOrPOP(True)
            Me.chkUsePOP.Checked = False
        Else
            Me.chkUsePOP.Checked = True
        End If
        ' The active flags reach the account only on OK (SetAccountData), so Cancel leaves them.
    End Sub

    ''' <summary>
    ''' Handles the CheckStateChanged event of the chkUsePOP control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub chkUsePOP_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUsePOP.CheckedChanged
        If Me.chkUsePOP.Checked Then
            Me.EnableIMAPOrPOP(False)
            Me.chkUseImap.Checked = False
        Else
            Me.chkUseImap.Checked = True
        End If
    End Sub

#End Region

#Region "Defined for perform automated IMAP and POP configuration with a GUI"

    ''' <summary>
    ''' Handles the CheckStateChanged event of the chkUseSSL control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub chkUseSSL_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseSSL.CheckedChanged
        If Me.chkUseSSL.Checked Then
            Me.txtIMAPPort.Text = "993"
        Else
            Me.txtIMAPPort.Text = "143"
        End If
    End Sub

    ''' <summary>
    ''' Handles the TextChanged event of the txtIMAPPort control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub txtIMAPPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtIMAPPort.TextChanged
        ' Only the exact texts 993 and 143 touch the SSL box. This ends the loop with
        ' chkUseSSL_CheckStateChanged, because the box is then set to the value it already has and
        ' no further event fires. Any other port, e.g. 1143, leaves the box as it is.
        If Me.txtIMAPPort.Text = "993" Then
            Me.chkUseSSL.Checked = True
        ElseIf Me.txtIMAPPort.Text = "143" Then
            Me.chkUseSSL.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Handles the Click event of the btnAdvancedSettings control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub btnAdvancedSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdvancedSettings.Click
        ' A new account cannot open the advanced IMAP settings. Only an existing account is handed
        ' to the event.
        If bNewMailAccount Then
            Pronto.StandardDialogs.MsgBox.Show(oEmailClientStrings.msg_ThisSettingsAreAvailableOnlyAfterYouSaveTheAccountsList, _
            oEmailClientStrings.msg_ThisSettingsAreAvailableOnlyAfterYouSaveTheAccountsList)
        Else
            RaiseEvent StartIMAPAdvancedSettings(oMailAccount)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Handles the CheckStateChanged event of the chkCheckForNewMessages control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub chkCheckForNewMessages_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCheckForNewMessages.CheckedChanged
        ' The label and list follow the check box.
        Me.lblCheckIntervalInMinutes.Enabled = Me.chkCheckForNewMessages.Checked
        Me.lstCheckEveryNMinutes.Enabled = Me.chkCheckForNewMessages.Checked
    End Sub

    ''' <summary>
    ''' Handles the CheckStateChanged event of the chkSMTPuseSSL control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub chkSMTPuseSSL_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSMTPuseSSL.CheckedChanged
        If Me.chkSMTPuseSSL.Checked Then
            Me.txtSMTPPort.Text = "465"
        Else
            Me.txtSMTPPort.Text = "25"
        End If
    End Sub

    ''' <summary>
    ''' Handles the TextChanged event of the txtSMTPPort control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub txtSMTPPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSMTPPort.TextChanged
        ' Only 465 changes the box. Typing 25 or any other value leaves it as it was.
        If Me.txtSMTPPort.Text = "465" Then
            Me.chkSMTPuseSSL.Checked = True
        End If
    End Sub

    Public Event StartIMAPAdvancedSettings(ByVal oAccount As Account)

    Public Event MailAccountDataChanged()

    Public Event NewMailAccount(ByVal oAccount As Account)

    Private bNewMailAccount As Boolean = False


    ''' <summary>
    ''' Shows the form and add current Form name to the list of the shown forms.
    ''' </summary>
    Public Sub ShowMe()
        ' RemoveAll first keeps at most one entry per form name. The Count test only skips it on
        ' an empty list.
        If Not frmDirectEmailClient.listofShownForms.Count <= 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        frmDirectEmailClient.listofShownForms.Add(Me.Name)
        Me.Show()
    End Sub

    ''' <summary>
    ''' Hides the form and remove current Form name from the list of the shown forms.
    ''' </summary>
    Public Sub HideMe()
        ' This removes every entry with this form's name and then hides the form, which stays
        ' alive for reuse.
        If Not frmDirectEmailClient.listofShownForms.Count <= 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Handles the Activated event of the frmAccountSettings control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub frmAccountSettings_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        bFormActive = True
    End Sub

    ''' <summary>
    ''' Handles the Deactivate event of the frmAccountSettings control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub frmAccountSettings_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        bFormActive = False
    End Sub


End Class
