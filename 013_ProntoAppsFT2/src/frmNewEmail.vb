' Collects the header of an outgoing email (To, Cc, Bcc, subject and sending account) and passes
' the message to its owner through events; it never sends anything itself. NewEmail is the entry
' point: it builds an OpenEmailInfo for a new message, a reply or a forward, gives it a fresh
' message ID and raises OnNewEmailToEdit. It then either shows this form through Show or shows the
' editor file directly. The shared openEmailData field holds the message being composed, and the
' LostFocus handlers, the account list and the attachments form write their changes into it.
' SendEmail checks that storage is writable, validates the fields, copies the editor text into the
' body, hides the form and raises OnNewEmailToSend, in that order.
Imports DirectMailClient
Imports DirectMailClient.util
Imports Pronto.Editor.API
Imports ProntoAppsFT2.util
Imports ProntoLib
Imports Pronto
Imports Pronto.Applications.Connection

<CLSCompliant(False)> Public Class frmNewEmail

#Region "Declarations"

    ' Declarazione degli eventi
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    Public Event OnNewEmailToEdit(ByVal oOpenedEmailData As ProntoAppsFT2.util.OpenEmailInfo)

    ''' <summary>
    ''' Raised by SendEmail only after the storage check and field validation pass and the editor
    ''' text has been copied into the body; bSendLater is True only from the send-later button.
    ''' </summary>
    Public Event OnNewEmailToSend(ByVal oOpenedEmailData As ProntoAppsFT2.util.OpenEmailInfo, ByVal bSendLater As Boolean)

    ''' <summary>
    ''' Raised by the close button after the form is hidden; the data goes out as it stands, with no
    ''' validation and no body copy.
    ''' </summary>
    Public Event OnEmailClose(ByVal oOpenedEmailData As ProntoAppsFT2.util.OpenEmailInfo)

    ''' <summary>
    ''' Raised from btnBody's GotFocus handler after the form hides, so the owner can bring up the
    ''' body text.
    ''' </summary>
    Public Event OnEmailShowBody(ByVal oOpenedEmailData As ProntoAppsFT2.util.OpenEmailInfo)

    ''' <summary>
    ''' Every raise in this class passes the same text for both the braille and the speech argument.
    ''' </summary>
    Public Event OnShowMessageBox(ByVal sMessageForBraille As String, ByVal sMessageForSpeech As String)

#Region "FormReader"

    ''' <summary>
    ''' Bound to this form in MyNew, with btnSend as the default button and btnClose as the cancel
    ''' button.
    ''' </summary>
    Private WithEvents oFR As Pronto.FormReader

#End Region

#Region "Language Class"

    Private oEmailClientStrings As clsEmailClientStrings

#End Region

    ''' <summary>
    ''' Folder in which CheckIfStorageMediaIsReadOnly writes its probe file; only the three-argument
    ''' constructor sets it.
    ''' </summary>
    Private sCurrentStorageMediaName As String
#Region "AttachmentsList"

    ''' <summary>
    ''' Supplied by the constructor; declared WithEvents so that its UpdatedAttachmentsList event
    ''' writes the list back into openEmailData.
    ''' </summary>
    Private WithEvents fAttachments As ProntoAppsFT2.frmAttachments

#End Region

#Region "Variables"
    ''' <summary>
    ''' Held in a field so that the delegate instance registered in MyNew stays referenced for as
    ''' long as the form exists.
    ''' </summary>
    Private m_delegate_contactdata As New Del_ContactData(AddressOf Me.OnContactData)
    ''' <summary>
    ''' Chooses between the rich text and plain text editor formats in CreateNewEmail; NewEmail
    ''' overwrites it on every call, and FillDataFields sets it True when the shown message is rich
    ''' text.
    ''' </summary>
    Public UseRTFFormatForNewEmails As Boolean = False

    ''' <summary>
    ''' The message being composed; Show assigns it and every field, list and button handler reads
    ''' it, so those handlers depend on Show having run first.
    ''' </summary>
    Public openEmailData As ProntoAppsFT2.util.OpenEmailInfo

    ''' <summary>
    ''' Set True on Activated and False on Deactivate.
    ''' </summary>
    Public bFormActive As Boolean = False
    ''' <summary>
    ''' True only while Show moves the focus, so that btnBody's GotFocus handler does not hide the
    ''' form and open the body during setup.
    ''' </summary>
    Private avoid_GotFocus As Boolean = False
#End Region
#End Region

#Region "New & MyNew"

    ''' <summary>
    ''' Builds the controls only; MyNew, the language strings, the storage path and the attachments
    ''' form are all left unset.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The storage path is stored before anything else, and MyNew runs with a fixed localization
    ''' file. The language strings are assigned only after MyNew, so MyNew must not use them.
    ''' </summary>
    Public Sub New(ByVal oMailClientStrings As clsEmailClientStrings, ByVal sStorageMediaName As String, ByVal formAttachments As frmAttachments)

        sCurrentStorageMediaName = sStorageMediaName
        InitializeComponent()
        MyNew("EmailClientLoc.xml")

        ' Recupera la stringa del linguaggio
        oEmailClientStrings = oMailClientStrings
        fAttachments = formAttachments
    End Sub

    ''' <summary>
    ''' Besides the address fields and the FormReader setup, registers OnContactData with the
    ''' contact connection. A failure there is swallowed by the empty catch, which leaves the form
    ''' usable but means no contact picks arrive.
    ''' </summary>
    Public Sub [MyNew](ByVal sLocFile As String)

        ' Fa in modo che e-mail e indirizzi vengano pronunciati con il fonema corretto
        Me.txtTo.NonLiteraryContext = True
        Me.txtCc.NonLiteraryContext = True
        Me.txtBCc.NonLiteraryContext = True

        ' Istanzia FormReader
        oFR = New FormReader(Me, False)
        oFR.SetDefaultButton(btnSend)
        oFR.SetCancelButton(btnClose)
        oFR.LocalizeControls(sLocFile, Nothing)
        Try
            Pronto.Applications.Connection.AppConnectionContactData.RegisterContactData(m_delegate_contactdata)
        Catch ex As Exception
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Opens the original message's text as an editor file. The format comes from the message
    ''' format, the file name comes from the subject (or the localized new-message text when the
    ''' subject is empty), and the text is capped at 32000 characters. Any exception, including one
    ''' from a null body, yields Nothing, and both callers treat Nothing as failure.
    ''' </summary>
    Private Function OpenExistingEmailInEditor(ByVal oEmailMessage As MailMessage, Optional ByVal bReadOnly As Boolean = True) As FileParameters

        Dim eFileFormat As FileFormat
        Dim oFileParams As FileParameters
        Dim sSubject As String
        Dim sTextToSet As String

        If oEmailMessage.messageFormat = DirectMailClient.util.eMessageFormats.RichTextFormat Then
            eFileFormat = FileFormat.Microsoft_Rich_Text
        Else
            eFileFormat = FileFormat.PlainText
        End If

        sSubject = oEmailMessage.subject
        ' Keeps GenerateFileName from receiving an empty subject.
        If sSubject = "" Then sSubject = Me.oEmailClientStrings.msg_NewMessage
        Dim sFileName As String = GenerateFileName(sSubject)

        Try

            ' Example: a body of 40000 characters is cut to its first 32000, so the last 8000
            ' never reach the quoted text in a reply or forward.
            If oEmailMessage.MessageBody.Length > 32000 Then
                ' Finora non ci serve tirare fuori tutto il messaggio da inserire nell'ambiente ...
                Dim sPartOFMessageBody As String = oEmailMessage.MessageBody.Substring(0, 32000)
                sTextToSet = sPartOFMessageBody
            Else
                sTextToSet = oEmailMessage.MessageBody
            End If

            oFileParams = NewFile(sFileName, eFileFormat, sTextToSet, True, True)

        Catch ex As Exception

            oFileParams = Nothing

        End Try

        Return oFileParams

    End Function

    ''' <summary>
    ''' Starts from the given message or from a fresh MailMessage. It then either creates a new
    ''' editor file seeded with that message's body in the format chosen by
    ''' UseRTFFormatForNewEmails, or takes over the editor's current foreground file, keeping its
    ''' text.
    ''' </summary>
    Private Function CreateNewEmail(Optional ByVal oMailMessage As MailMessage = Nothing, Optional ByVal bUseCurrentTextFromEditor As Boolean = False) As util.OpenEmailInfo

        Dim eFileFormat As FileFormat
        Dim oFileParams As FileParameters
        Dim MailMessage As MailMessage

        If oMailMessage Is Nothing Then
            MailMessage = New MailMessage()
        Else
            MailMessage = oMailMessage
        End If

        If UseRTFFormatForNewEmails = True Then
            eFileFormat = FileFormat.Microsoft_Rich_Text
        Else
            eFileFormat = FileFormat.PlainText
        End If

        If bUseCurrentTextFromEditor = False Then
            oFileParams = NewFile(oEmailClientStrings.msg_NewMessage, eFileFormat, MailMessage.MessageBody, False, False)
        Else
            ' Occupies the foreground file before fetching it, which is the same order
            ' AddBodyDataToMessage uses.
            OccupyForegroundFile()
            oFileParams = GetForegroundFile()
        End If

        ' This local shadows the openEmailData field; the field is set only later, by Show.
        Dim openEmailData As New OpenEmailInfo
        openEmailData.Editor_OpenMailParams = oFileParams
        openEmailData.Editor_PreviousStatus = oFileParams.Status
        openEmailData.isNewEmail = True
        openEmailData.openEmailMessage = MailMessage

        Return openEmailData
    End Function

    ''' <summary>
    ''' Builds a new message that copies only the account address and the IMAP flag from the
    ''' original, starts with empty Cc and Bcc, and prefixes the localized reply string to the
    ''' subject. It returns Nothing when the original text cannot be opened in the editor.
    ''' </summary>
    Private Function CreateReplyMessage(ByVal oEmailMessage As MailMessage, Optional ByVal ReplyMode As util.eReply = util.eReply.ToAll) As util.OpenEmailInfo

        ' Non cambiando i corretti valori, oFileParams in fine di funzione dà exception ed appare la label d'errore.
        Dim oFileParams As FileParameters
        Dim sStartingText As String

        Dim MailMessage As New MailMessage
        Dim oOpenEmailInfo As New OpenEmailInfo

        ' Init del MailMessage
        '~~~~~~~~~~~~~~~~~~~~~~
        MailMessage.read = True

        '15/02/2011 Tolto: alle risposte e forward non settiamo più imapmessage a false.
        MailMessage.sCurrentAccountMailAddress = oEmailMessage.sCurrentAccountMailAddress

        MailMessage.imapMessage = oEmailMessage.imapMessage

        MailMessage.dateMsg = Now

        ' In caso di risposta partiamo dal presupposto che nessuno sarà inserito di default in copia
        ' Copia non mi sembra il caso di metterla se la risposta è solo al mittente !!
        MailMessage.cc = ""
        MailMessage.bcc = ""
        ' The prefix is added every time, so replying to a subject that already carries it
        ' produces the prefix twice.
        MailMessage.subject = oEmailClientStrings.msg_ReplySubjectString & oEmailMessage.subject

        ' Gestisce il To
        ' - Se reply to all, mette come To
        MailMessage.toField = oEmailMessage.from
        ' To always starts as the original sender. OnlyTo_ReplyTo swaps in the Reply-To line only
        ' when it is non-empty and valid. ToAll appends the original To recipients, minus the
        ' current account, and refills Cc and Bcc the same way. Any other mode keeps just the
        ' sender.
        Select Case ReplyMode
            Case util.eReply.OnlyTo_ReplyTo
                If (oEmailMessage.replyTo <> "") AndAlso IsValidEmailLine(oEmailMessage.replyTo) = True Then
                    MailMessage.toField = oEmailMessage.replyTo
                End If
            Case util.eReply.ToAll
                Dim sAddress As String = ExtractCurrentAccountAddressFromTheEmailLine(oEmailMessage.toField, oEmailMessage.sCurrentAccountMailAddress)
                ' Example: from "a@x" and To "me@y, b@z" with account me@y gives sAddress "b@z",
                ' so toField becomes "a@x, " and then "a@x,  b@z". When sAddress is empty, the
                ' result is "a@x " with a trailing space.
                If MailMessage.toField <> "" AndAlso sAddress <> "" Then MailMessage.toField += ", "
                MailMessage.toField += " " + sAddress

                sAddress = ExtractCurrentAccountAddressFromTheEmailLine(oEmailMessage.cc, oEmailMessage.sCurrentAccountMailAddress)
                MailMessage.cc = sAddress
                sAddress = ExtractCurrentAccountAddressFromTheEmailLine(oEmailMessage.bcc, oEmailMessage.sCurrentAccountMailAddress)
                MailMessage.bcc = sAddress
        End Select

        ' Prova ad aprire il testo del messaggio originale
        Dim oInEditorFileParameters As FileParameters = OpenExistingEmailInEditor(oEmailMessage)
        If oInEditorFileParameters Is Nothing Then
            Return Nothing
        End If
        ' The quoted header is a run of vbCr-separated lines: an empty first line, the localized
        ' label, then subject, date with time, From and To. Cc is added only when the original had
        ' one.
        sStartingText = vbCr & oEmailClientStrings.msg_OriginalText _
            & vbCr & oEmailClientStrings.msg_Subject & ": " & oEmailMessage.subject _
            & vbCr & oEmailClientStrings.msg_Date & ": " & Pronto.DateTime.Date2Str(oEmailMessage.dateMsg) & " " & Pronto.DateTime.Time2HMSStr(oEmailMessage.dateMsg) _
            & vbCr & oEmailClientStrings.msg_FromFieldNameString & ": " & oEmailMessage.from _
            & vbCr & oEmailClientStrings.msg_ToFieldNameString & ": " & oEmailMessage.toField _
            & vbCr

        If oEmailMessage.cc <> "" Then
            sStartingText += oEmailClientStrings.msg_CcFieldnameString & ": " + oEmailMessage.cc & vbCr
        End If

        ' The answer file's name is the reply prefix plus the original file's full name; the
        ' header is followed by one more vbCr and passed with the localized line tag.
        oFileParams = CreateAnswerFile(oInEditorFileParameters, oEmailClientStrings.msg_ReplySubjectString & oInEditorFileParameters.FullName(), sStartingText + vbCr, oEmailClientStrings.msg_LineTag, 60)

        oOpenEmailInfo.Editor_OpenMailParams = oFileParams
        oOpenEmailInfo.Editor_PreviousStatus = oFileParams.Status
        oOpenEmailInfo.isNewEmail = True

        ' Setta il messaggio
        oOpenEmailInfo.openEmailMessage = MailMessage
        CloseFile(oInEditorFileParameters)

        ' Ritorna l'openEmailInfo
        Return oOpenEmailInfo

    End Function

    ''' <summary>
    ''' Works like CreateReplyMessage but empties To and Reply-To, leaves Cc and Bcc as the new
    ''' MailMessage has them, and carries over the original's attachments.
    ''' </summary>
    Private Function CreateForwardMessage(ByVal oEmailMessage As MailMessage) As util.OpenEmailInfo

        ' Non cambiando i corretti valori, oFileParams in fine di funzione dà exception ed appare la label d'errore.
        Dim oFileParams As FileParameters
        Dim sStartingText As String

        Dim MailMessage As New MailMessage()
        Dim oOpenEmailInfo As New OpenEmailInfo

        MailMessage.read = True

        '15/02/2011 tolto: ai forward e reply non si setta più a false imap
        MailMessage.sCurrentAccountMailAddress = oEmailMessage.sCurrentAccountMailAddress
        MailMessage.imapMessage = oEmailMessage.imapMessage

        MailMessage.dateMsg = Now
        MailMessage.subject = oEmailClientStrings.msg_ForwardSubjectString & oEmailMessage.subject
        MailMessage.toField = ""
        MailMessage.replyTo = ""

        ' Aggiunge gli allegati del messaggio da inoltrare
        ' nella lista degli allegati del nuovo messaggio
        For Each attachment As MailAttachment In oEmailMessage.attachmentsList
            ' Mostriamo l'attesa
            Audio.BusyBeep_Start(Threading.ThreadPriority.Highest, "Progress.wav", False)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' !!! IMPORTANTE:                                                           !!!
            ' - Si verifica solo che l'allegato del vecchio messaggio sia presente in   !!!
            '   DirectEmailClient\Temporary\, ma non c'è da copiarlo in DirectMailClient!!!
            '   perchè sarà fatto poi in salvataggio messaggio                          !!!
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If System.IO.File.Exists(DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath & "Temporary\" + attachment.FileName) = True Then
                ' The copy keeps the file name and size, points at the Temporary folder, and has
                ' empty EML file and folder names.
                Dim oMailAttachment As New MailAttachment
                oMailAttachment.EMLFileName = ""
                oMailAttachment.EMLFolderName = ""
                oMailAttachment.FilePath = DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath & "Temporary\"
                oMailAttachment.SizeInKBytes = attachment.SizeInKBytes
                oMailAttachment.FileName = attachment.FileName
                MailMessage.attachmentsList.Add(oMailAttachment)
            End If

            Audio.BusyBeep_Stop(False)
        Next
        
        ' Prova ad aprire il testo del messaggio originale
        Dim oInEditorFileParameters As FileParameters = OpenExistingEmailInEditor(oEmailMessage)
        If oInEditorFileParameters Is Nothing Then
            Return Nothing
        End If

        sStartingText = vbCr & oEmailClientStrings.msg_ForwardedText _
            & vbCr & oEmailClientStrings.msg_Subject & ": " & oEmailMessage.subject _
            & vbCr & oEmailClientStrings.msg_Date & ": " & Pronto.DateTime.Date2Str(oEmailMessage.dateMsg) & " " & Pronto.DateTime.Time2HMSStr(oEmailMessage.dateMsg) _
            & vbCr & oEmailClientStrings.msg_FromFieldNameString & ": " & oEmailMessage.from _
            & vbCr & oEmailClientStrings.msg_ToFieldNameString & ": " & oEmailMessage.toField & vbCr

        If oEmailMessage.cc <> "" Then
            sStartingText += oEmailClientStrings.msg_CcFieldnameString & ": " + oEmailMessage.cc + vbCr
        End If

        ' Same answer-file call as in a reply, using the forward prefix for both the name and the
        ' subject.
        oFileParams = CreateAnswerFile(oInEditorFileParameters, oEmailClientStrings.msg_ForwardSubjectString & oInEditorFileParameters.FullName(), sStartingText + vbCr, oEmailClientStrings.msg_LineTag, 60)

        oOpenEmailInfo.Editor_OpenMailParams = oFileParams
        oOpenEmailInfo.Editor_PreviousStatus = oFileParams.Status
        oOpenEmailInfo.isNewEmail = True

        ' Setta il messaggio
        oOpenEmailInfo.openEmailMessage = MailMessage
        CloseFile(oInEditorFileParameters)
        ' Ritorna l'openEmailInfo
        Return oOpenEmailInfo

    End Function
    ' 15/02/2011 Tolto by name in favore di sCurrentaccountEmailAddress, settato nel thread della lettura stampa,
    ' cioè l'unico capace di dire se uno stesso indirizzo è presente come ricevuto o inviato, giusto pensiamo al fatto
    ' che l'utente possa ricevere una mail con to,cc,bbc e che sia stata ricevuta proprio su tale indirizzo... 
    ' se c'è il filtro by address questo non andrebbe buttato, poichè non l'abbiamo inviata noi in prima persona...
    Private Function ExtractCurrentAccountAddressFromTheEmailLine(ByVal sEmailLine As String, ByVal sCurrentAccountEmailAddress As String) As String

        Dim sReturnString As String = ""

        If String.IsNullOrEmpty(sEmailLine) = True Then Return sReturnString

        Dim oEmailAddressCollection As List(Of clsEmailAddress) = DecodingAndEncodingHelper.SplitEmailLine(sEmailLine)

        If oEmailAddressCollection Is Nothing Then Return sReturnString

        Dim sAddressToAdd As String

        For Each Address As clsEmailAddress In oEmailAddressCollection

            ' An entry is skipped only when its EmailAddress equals the account address as a whole
            ' string.
            If Address.EmailAddress = sCurrentAccountEmailAddress Then Continue For

            sAddressToAdd = ""

            ' Each kept entry is rebuilt as "\"Name\" <address>", or as the bare address when
            ' there is no display name, so the original line's formatting is not preserved.
            If Address.DisplayName <> "" Then
                sAddressToAdd = """" & Address.DisplayName & """" & " <" & Address.EmailAddress & ">"
            Else
                sAddressToAdd = Address.EmailAddress
            End If

            If sReturnString <> "" Then
                sReturnString += ", "
            End If

            sReturnString += sAddressToAdd

        Next

        Return sReturnString

    End Function

    ''' <summary>
    ''' Returns False without doing anything when storage is read-only, and also when a reply or
    ''' forward cannot open the original text. For a reply or a forward, the original is marked read
    ''' and saved through PECDBHandler, and the bReplied or bForwarded flag is set. A reply leaves
    ''' bShowMe False, so the editor opens directly, while a new message and a forward show this
    ''' form with focus on To.
    ''' </summary>
    Public Function NewEmail(ByVal oEmailMessage As MailMessage,
                             ByVal oCurrentAccount As Email.Tools.Account,
                             ByVal oAccounts As Email.Tools.Accounts,
                             ByVal newEmailType As util.eNewEmailType,
                             Optional ByVal replyMode As util.eReply = util.eReply.ToAll,
                             Optional ByVal bUseRTFFormatForEmails As Boolean = False,
                             Optional ByVal bUseCurrentTextFromEditor As Boolean = False) As Boolean


        ' Check if the storage media is a medium on which we cannot write at all
        If CheckIfStorageMediaIsReadOnly() = True Then
            Dim sMessage As String = oEmailClientStrings.msg_OperationFailed + " " +
                oEmailClientStrings.msg_EmailClientError_TheStorageMediaIsReadOnly
            RaiseEvent OnShowMessageBox(sMessage, sMessage)
            Return False
        End If

        ' Must be set before CreateNewEmail reads it.
        Me.UseRTFFormatForNewEmails = bUseRTFFormatForEmails

        Dim bShowMe As Boolean = False
        Dim openEmailData As OpenEmailInfo = Nothing

        Select Case newEmailType

            Case util.eNewEmailType.NewEmail

                openEmailData = Me.CreateNewEmail(oEmailMessage, bUseCurrentTextFromEditor)
                ' Only a new message takes its account address and IMAP flag from oCurrentAccount;
                ' replies and forwards inherit them from the original.
                If oCurrentAccount IsNot Nothing Then
                    openEmailData.openEmailMessage.sCurrentAccountMailAddress = oCurrentAccount.sEmailAddress
                    openEmailData.openEmailMessage.imapMessage = oCurrentAccount.oIMAPSettings.bActive
                End If
                bShowMe = True

            Case util.eNewEmailType.Reply

                openEmailData = Me.CreateReplyMessage(oEmailMessage, replyMode)
                If openEmailData Is Nothing Then Return False
                openEmailData.originalEmailMessage = oEmailMessage
                ' The original is marked read and persisted at this point, before the reply is
                ' edited or sent.
                oEmailMessage.read = True
                DirectMailClient.PECDBHandler.Instance.UpdateMessageData(oEmailMessage)
                openEmailData.bReplied = True

            Case util.eNewEmailType.Forward

                openEmailData = Me.CreateForwardMessage(oEmailMessage)
                If openEmailData Is Nothing Then Return False
                bShowMe = True
                openEmailData.originalEmailMessage = oEmailMessage
                oEmailMessage.read = True
                PECDBHandler.Instance.UpdateMessageData(oEmailMessage)
                openEmailData.bForwarded = True

        End Select

        ' Every path replaces the message ID with "<" plus the GUID's 32 hex digits without
        ' hyphens plus ">". This includes a message passed in through CreateNewEmail, so a reused
        ' message never keeps its old ID.
        openEmailData.openEmailMessage.messageID = "<" & Guid.NewGuid.ToString("N") & ">"
        openEmailData.isNewEmail = True
        RaiseEvent OnNewEmailToEdit(openEmailData)

        If bShowMe = True Then
            ' Passing False for bSetFocusToSubject puts the focus on To.
            Me.Show(openEmailData, False, oAccounts)
        Else
            ' In the reply case the header form is not shown now; the editor file is shown
            ' instead.
            openEmailData.Editor_OpenMailParams.Show()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Joins the first two ";"-separated parts with a space: "Ann;Lee;Office" gives "Ann Lee". A
    ''' string with no ";" is returned unchanged.
    ''' </summary>
    Private Function ReturnFullNameFromContactInfo(ByVal strShow As String) As String
        Const mc_ContactData_FullnameString_Separator = ";"
        Dim strArray() As String = strShow.Split(CType(mc_ContactData_FullnameString_Separator, Char))
        Dim strFullNameString As String
        If strArray.Length > 1 Then
            strFullNameString = strArray(0) + " " + strArray(1)
        Else
            strFullNameString = strShow
        End If
        Return strFullNameString
    End Function

    ''' <summary>
    ''' Uses a plain substring test across To, Cc and Bcc, so an address counts as present even when
    ''' it appears only inside a longer address.
    ''' </summary>
    Private Function CheckAddressAlreadyExists(ByVal strContactDataEmail As String) As Boolean
        If txtTo.Text.Length > 0 AndAlso txtTo.Text.IndexOf(strContactDataEmail) > -1 Then
            Return True
        End If
        If txtCc.Text.Length > 0 AndAlso txtCc.Text.IndexOf(strContactDataEmail) > -1 Then
            Return True
        End If
        If txtBCc.Text.Length > 0 AndAlso txtBCc.Text.IndexOf(strContactDataEmail) > -1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Contact-pick callback: type 1 fills To, 2 fills Cc and 3 fills Bcc. Example: To "a@x",
    ''' strShow "Ann;Lee", address "b@y" gives "a@x, \"Ann Lee\" &lt;b@y&gt;"; with strShow empty it
    ''' gives "a@x,  &lt;b@y&gt;". intProcessState becomes 1 on success, and also when the address
    ''' is empty or already present; it becomes 0 for an unknown type and 3 on an exception.
    ''' </summary>
    Private Sub OnContactData(ByVal strContactDataPara As String, ByVal strShow As String, ByVal ConnectionDataTyp As Integer, ByRef intProcessState As Integer)
        Try

            Dim bNoError As Boolean = True
            If strContactDataPara.Length > 0 Then
                If Not CheckAddressAlreadyExists(strContactDataPara) Then
                    If ConnectionDataTyp = 1 Then
                        If txtTo.Text.Length > 0 Then txtTo.Text += ", "
                        If strShow.Length > 0 Then txtTo.Text += """" + ReturnFullNameFromContactInfo(strShow) + """"
                        txtTo.Text += " <" + strContactDataPara + ">"
                        ' Calling the LostFocus handler directly pushes the new text into
                        ' openEmailData and flags the header as modified.
                        txtTo_LostFocus(Nothing, Nothing)
                    ElseIf ConnectionDataTyp = 2 Then
                        If txtCc.Text.Length > 0 Then txtCc.Text += ", "
                        If strShow.Length > 0 Then txtCc.Text += """" + ReturnFullNameFromContactInfo(strShow) + """"
                        txtCc.Text += " <" + strContactDataPara + ">"
                        txtCc_LostFocus(Nothing, Nothing)
                    ElseIf ConnectionDataTyp = 3 Then
                        If txtBCc.Text.Length > 0 Then txtBCc.Text += ", "
                        If strShow.Length > 0 Then txtBCc.Text += """" + ReturnFullNameFromContactInfo(strShow) + """"
                        txtBCc.Text += " <" + strContactDataPara + ">"
                        txtBCc_LostFocus(Nothing, Nothing)
                    Else
                        bNoError = False
                    End If
                End If
            End If
            If bNoError Then
                ' Brings the form back after a successful pick.
                ShowMe()
                intProcessState = 1
            Else
                intProcessState = 0
            End If
        Catch ex As Exception
            intProcessState = 3
        End Try
    End Sub

    ''' <summary>
    ''' Stores the data, clears and refills the fields, then places the focus. A forced subject
    ''' focus wins. Otherwise bSetFocusToSubject focuses the attachments button when there are
    ''' attachments and the subject when there are none; without that flag, To is focused. With
    ''' bOnlyToTestTheChanges True, the fields are loaded but the form is not shown.
    ''' </summary>
    Public Overloads Sub Show(ByRef openEmail As util.OpenEmailInfo, ByVal bSetFocusToSubject As Boolean, ByVal oAccounts As Email.Tools.Accounts, Optional ByVal bOnlyToTestTheChanges As Boolean = False, Optional ByVal bForceFocusOnSubject As Boolean = False)

        Audio.ShutUp()

        Me.openEmailData = openEmail

        ClearText()
        ' The account list must be filled before FillDataFields, which selects the sender from its
        ' items.
        FillAccountsListbox(oAccounts)
        FillDataFields()

        ' Raised before any focus moves and lowered only at the end, so btnBody's GotFocus handler
        ' ignores every focus change made here.
        avoid_GotFocus = True
        If bForceFocusOnSubject = False Then

            ' Pone il focus sul campo subject
            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            If bSetFocusToSubject = True Then
                If Me.openEmailData.openEmailMessage.attachmentsList.Count > 0 Then
                    btnAttachments.Focus()
                Else
                    txtSubject.Focus()
                End If
            Else
                txtTo.Focus()
            End If

        Else

            ' Caso che si verifica quando si esce dall'editor, magari su indicazione di ritornare quando
            ' si erano premuti comandi come invio immediato o risposta
            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            txtSubject.Focus()

        End If

        If bOnlyToTestTheChanges = False Then
            ShowMe()
        End If
        avoid_GotFocus = False
    End Sub

    Private Sub ClearText()
        txtTo.Text = ""
        txtCc.Text = ""
        txtBCc.Text = ""
        txtSubject.Text = ""
    End Sub

    ''' <summary>
    ''' Reads the foreground editor file in the message's own format and overwrites MessageBody;
    ''' nothing is written to disk here.
    ''' </summary>
    Private Sub AddBodyDataToMessage()
        Dim oMessage As MailMessage = Me.openEmailData.openEmailMessage

        ' Mette il testo da salvare nell'editor
        OccupyForegroundFile()
        Dim oFileParams As FileParameters = GetForegroundFile()

        Dim sTextToSave As String
        If oMessage.messageFormat = DirectMailClient.util.eMessageFormats.RichTextFormat Then
            sTextToSave = oFileParams.GetText(FileFormat.Microsoft_Rich_Text)
        Else
            sTextToSave = oFileParams.GetText(FileFormat.PlainText)
        End If

        ' Aggiorna solo il messaggio su cui stiamo lavorando, il salvataggio fisico lo si farà in seguito
        oMessage.MessageBody = sTextToSave
        oMessage = Nothing

    End Sub

    ''' <summary>
    ''' Lists only accounts with active SMTP. With a null or empty account collection the list is
    ''' left empty; when no account qualifies, it holds a single placeholder string.
    ''' </summary>
    Private Sub FillAccountsListbox(ByVal oAccounts As Email.Tools.Accounts)

        lstFrom.Items.Clear()

        ' non è detto che abbiamo già finito di caricare tutti gli account
        ' negli accounts. Se ci sono dei problemi ne pagheremo il dazio caro !
        If oAccounts Is Nothing OrElse oAccounts.Items.Count <= 0 Then Exit Sub

        For i As Integer = 0 To oAccounts.Items.Count - 1
            If oAccounts.Items(i).oSMTPSettings.bActive = True Then
                Me.lstFrom.Items.Add(oAccounts.Items(i))
            End If
        Next

        If lstFrom.Items.Count < 1 Then
            ' The placeholder is a String rather than an Account, so ValidateEmailData's type
            ' check on the first item treats it as having no account.
            lstFrom.Items.Add(oEmailClientStrings.msg_NoAccountsDefined)
        End If

    End Sub

    ''' <summary>
    ''' Copies the header fields from the message, then selects the account whose address matches,
    ''' falling back to the first item. Selecting an item raises SelectedIndexChanged, which can
    ''' rewrite the sender and the IMAP flag.
    ''' </summary>
    Private Sub FillDataFields()

        Dim oMessage As MailMessage = Me.openEmailData.openEmailMessage

        txtTo.Text = oMessage.toField
        txtSubject.Text = oMessage.subject
        txtCc.Text = oMessage.cc
        txtBCc.Text = oMessage.bcc

        Try             ' listbox sender

            ' Enumerating as Account throws on the placeholder string; the empty catch then skips
            ' the fallback too, leaving nothing selected.
            For Each item As Email.Tools.Account In lstFrom.Items

                If item.sEmailAddress = oMessage.sCurrentAccountMailAddress Then
                    lstFrom.SelectedItem = item
                    Exit For
                End If

            Next

            If lstFrom.SelectedIndex < 0 Then lstFrom.SelectedIndex = 0

        Catch ex As Exception

        End Try

        ' Only switches to rich text, never back; NewEmail resets the flag on its next call.
        If oMessage.messageFormat = DirectMailClient.util.eMessageFormats.RichTextFormat Then
            UseRTFFormatForNewEmails = True
        End If

        oMessage = Nothing

    End Sub

    ''' <summary>
    ''' Checks, in order, that an account exists, that To is valid, that Cc and Bcc are valid when
    ''' non-empty, and that the subject is not empty. It stops at the first failure and moves the
    ''' focus to that field. The form and the message box appear only when the caller asks for them.
    ''' </summary>
    Private Function ValidateEmailData(Optional ByVal bShouldAppearWhenErrorFound As Boolean = False) As Boolean

        Dim sValidationMessage As String = ""
        Dim bError As Boolean = False

        With Me.oEmailClientStrings

            ' Check whether at least an account has been defined
            If lstFrom.Items.Count < 1 OrElse Not TypeOf lstFrom.Items(0) Is Email.Tools.Account Then
                sValidationMessage = oEmailClientStrings.msg_NoAccountsDefined
                bError = True
            ElseIf Not IsValidEmailLine(txtTo.Text) Then
                Me.txtTo.Focus()
                sValidationMessage = .msg_ErrorIn & .msg_ToFieldNameString & .msg_TextField & " " & .msg_OneOfTheEmailAddressesIsNotValid
                bError = True
            ElseIf txtCc.Text <> "" AndAlso Not IsValidEmailLine(txtCc.Text) Then
                Me.txtCc.Focus()
                sValidationMessage = .msg_ErrorIn & .msg_CcFieldnameString & .msg_TextField & " " & .msg_OneOfTheEmailAddressesIsNotValid
                bError = True
            ElseIf txtBCc.Text <> "" AndAlso Not IsValidEmailLine(txtBCc.Text) Then
                sValidationMessage = .msg_ErrorIn & .msg_BCcFieldnameString & .msg_TextField & " " & .msg_OneOfTheEmailAddressesIsNotValid
                Me.txtBCc.Focus()
                bError = True
            ElseIf txtSubject.Text = "" Then
                sValidationMessage = oEmailClientStrings.msg_PleaseEnterATextInTheSubjectField
                Me.txtSubject.Focus()
                bError = True
            Else
                bError = False
            End If

        End With

        If bError Then
            If bShouldAppearWhenErrorFound Then
                Me.ShowMe()
                If String.IsNullOrEmpty(sValidationMessage) = False Then RaiseEvent OnShowMessageBox(sValidationMessage, sValidationMessage)
            End If
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Creates, closes and deletes a probe file with a GUID name in the storage folder. Only an
    ''' IOException counts as read-only; other exception types are not caught here and reach the
    ''' caller.
    ''' </summary>
    Private Function CheckIfStorageMediaIsReadOnly() As Boolean

        Dim bReturnValue As Boolean = False
        Dim fileStream As IO.Stream = Nothing

        ' Generate a unique filename to be used for the test
        Dim sFileName As String = Guid.NewGuid.ToString("N") & ".tst"

        Try
            fileStream = IO.File.Open(sCurrentStorageMediaName & "\" & sFileName, IO.FileMode.Create,
                                      IO.FileAccess.ReadWrite)
            fileStream.Close()

        Catch ex As IO.IOException

            bReturnValue = True

        End Try

        ' Cancella il file fittizio usato per test
        If System.IO.File.Exists(sCurrentStorageMediaName & "\" & sFileName) Then
            System.IO.File.Delete(sCurrentStorageMediaName & "\" & sFileName)
        End If

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Validation runs before the body copy, so a failed send leaves MessageBody untouched.
    ''' bShouldAppearWhenErrorFound governs only the storage error; validation always passes True
    ''' and so always shows the form and the message.
    ''' </summary>
    Public Function SendEmail(ByVal bSendLater As Boolean, Optional ByVal bShouldAppearWhenErrorFound As Boolean = False) As Boolean

        ' Check if the storage media is a medium on which we cannot write at all
        Dim sMessage As String
        If CheckIfStorageMediaIsReadOnly() = True Then
            sMessage = oEmailClientStrings.msg_OperationFailed + " " +
                oEmailClientStrings.msg_EmailClientError_TheStorageMediaIsReadOnly
            If bShouldAppearWhenErrorFound Then
                ShowMe()
                RaiseEvent OnShowMessageBox(sMessage, sMessage)
            End If
            Return False
        End If

        ' Se non va bene ritorna
        If Not ValidateEmailData(True) Then
            Return False
        End If

        ' Aggiunge il corpo al messaggio
        AddBodyDataToMessage()

        ' Nasconde la form
        Me.HideMe()

        RaiseEvent OnNewEmailToSend(Me.openEmailData, bSendLater)

        Return True

    End Function

#Region "Button Click"

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        ' Both send buttons pass False, so a read-only storage failure here returns silently,
        ' while validation errors are still shown.
        SendEmail(False, False)
    End Sub

    Private Sub btnSendLater_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendLater.Click
        SendEmail(True, False)
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click

        'Nasconde la form
        Me.HideMe()

        RaiseEvent OnEmailClose(openEmailData)
    End Sub

    ''' <summary>
    ''' Focus alone, for example tabbing onto the button, opens the body. There is no opening during
    ''' Show or when no editor file is attached.
    ''' </summary>
    Private Sub btnBody_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBody.GotFocus

        If avoid_GotFocus = True Then Exit Sub

        ' Serve per prevenire che l'editor resti aperto dietro le form
        If Me.openEmailData.Editor_OpenMailParams Is Nothing Then Exit Sub

        ' Nasconde la form
        Me.HideMe()

        RaiseEvent OnEmailShowBody(openEmailData)
    End Sub

    Private Sub txtTo_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTo.LostFocus
        ' String.Compare treats a null field as less than an empty box, so a null toField with an
        ' empty textbox still counts as a change.
        If String.Compare(openEmailData.openEmailMessage.toField, txtTo.Text) = 0 Then Exit Sub

        ' Same pattern in all four text handlers: copy only when the text differs, and raise
        ' bHeaderDataModified.
        openEmailData.openEmailMessage.toField = Me.txtTo.Text

        openEmailData.bHeaderDataModified = True

    End Sub

    Private Sub txtCc_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCc.LostFocus
        If String.Compare(openEmailData.openEmailMessage.cc, txtCc.Text) = 0 Then Exit Sub

        openEmailData.openEmailMessage.cc = Me.txtCc.Text

        openEmailData.bHeaderDataModified = True
    End Sub

    Private Sub txtBCc_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBCc.LostFocus
        If String.Compare(openEmailData.openEmailMessage.bcc, txtBCc.Text) = 0 Then Exit Sub

        openEmailData.openEmailMessage.bcc = Me.txtBCc.Text

        openEmailData.bHeaderDataModified = True
    End Sub

    Private Sub txtSubject_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSubject.LostFocus
        If String.Compare(openEmailData.openEmailMessage.subject, txtSubject.Text) = 0 Then Exit Sub

        openEmailData.openEmailMessage.subject = Me.txtSubject.Text

        openEmailData.bHeaderDataModified = True
    End Sub

    ''' <summary>
    ''' Ignores the placeholder entry. A different account replaces the sender address and the IMAP
    ''' flag. The From line is replaced by the account's name and address only when it does not
    ''' already contain that address.
    ''' </summary>
    Private Sub lstFrom_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstFrom.SelectedIndexChanged

        Dim sel_account As Email.Tools.Account = TryCast(lstFrom.SelectedItem, Email.Tools.Account)
        If sel_account Is Nothing Then Exit Sub

        If String.Compare(openEmailData.openEmailMessage.sCurrentAccountMailAddress, sel_account.sEmailAddress) <> 0 Then
            openEmailData.openEmailMessage.sCurrentAccountMailAddress = sel_account.sEmailAddress
            ' 15/02/2011
            ' gestiamo il caso per il quale, nel caso cambiassimo tra mailbox attacchettate con IMAP e non IMAP, settiamo il flag di conseguenza.
            '
            'Se si vuole mantenere il flag imap originale del messaggio allora va tolto this line...
            openEmailData.openEmailMessage.imapMessage = sel_account.oIMAPSettings.bActive
            openEmailData.bHeaderDataModified = True
        End If

        If openEmailData.openEmailMessage.from.Contains(sel_account.sEmailAddress) = False Then
            openEmailData.openEmailMessage.from = sel_account.YourNameAndAddress
            openEmailData.bHeaderDataModified = True
        End If

    End Sub

    Private Sub btnTO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTO.Click
        Dim intProcessState As Integer = 3
        ' Sends only a tag and an empty address; this form adds picked addresses only in
        ' OnContactData.
        Pronto.Applications.Connection.AppConnectionContactData.ContactData("TO", "", 0, intProcessState)
    End Sub

    Private Sub btnCC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCC.Click
        Dim intProcessState As Integer = 3
        Pronto.Applications.Connection.AppConnectionContactData.ContactData("CC", "", 0, intProcessState)
    End Sub

    Private Sub btnBCC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBCC.Click
        Dim intProcessState As Integer = 3
        Pronto.Applications.Connection.AppConnectionContactData.ContactData("BCC", "", 0, intProcessState)
    End Sub

    Private Sub btnAttachments_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAttachments.Click
        ' The attachments form receives the whole openEmailData; its changes return through
        ' UpdatedAttachmentsList.
        fAttachments.Show(Me.openEmailData, oEmailClientStrings)
    End Sub

    Private Sub fAttachments_UpdatedAttachmentsList(ByVal attachmentsList As MailAttachments) Handles fAttachments.UpdatedAttachmentsList

        ' Replaces the whole list rather than merging, and flags the attachments as modified.
        openEmailData.openEmailMessage.attachmentsList = attachmentsList

        openEmailData.bAttachmentsModified = True
    End Sub

#End Region

    ''' <summary>
    ''' Removes every entry equal to this form's name from the shared list, then appends it, so the
    ''' name appears exactly once and at the end; HideMe removes it without adding.
    ''' </summary>
    Public Sub ShowMe()

        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        frmDirectEmailClient.listofShownForms.Add(Me.Name)
        Me.Show()
    End Sub

    Public Sub HideMe()

        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    ''' <summary>
    ''' bFormActive follows the form's activation state.
    ''' </summary>
    Private Sub frmNewEmail_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        bFormActive = True

    End Sub

    Private Sub frmNewEmail_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        bFormActive = False
    End Sub

End Class
