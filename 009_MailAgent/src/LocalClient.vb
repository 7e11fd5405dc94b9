Imports DirectMailClient
Imports Microsoft.WindowsCE.Forms

''' <summary>
''' The agent's local operations on a message that the client saved to Temporary\&lt;message ID&gt;.xml:
''' decode its .eml (the body and attachment list go back into that file), encode it into an .eml of
''' a folder, and save one or all of its attachments. A failure is posted as UWM_MA_LOCAL_ERROR.
''' </summary>
<CLSCompliant(False)> Public Class LocalClient
    Inherits Client

    Private crtLocalOperation As util.eLOCALOperations
    Private sMessageID As String = ""
    Private sPart As String = ""
    Private sFolder As String = ""

    Public Sub New(ByVal clWnd As IntPtr)
        MyBase.New(MailOperationMode.LOCAL, clWnd)
    End Sub

    ''' <summary>Local operations work for no account.</summary>
    Public Overrides Function SetAccount(ByVal sAccountEmalAddress As String) As Boolean
        Return True
    End Function

    ''' <summary>param2 is the message ID, param3 the attachment number, param4 the folder or the destination.</summary>
    Public Overrides Function SetAdditionalParameters(ByVal param1 As String, ByVal param2 As String, ByVal param3 As String, ByVal param4 As String) As Boolean
        crtLocalOperation = CType([Enum].Parse(GetType(util.eLOCALOperations), param1, True), util.eLOCALOperations)
        sMessageID = param2
        sPart = param3
        sFolder = param4
        Return sMessageID <> "0"
    End Function

    Public Overrides Sub Work()
        Dim bSuccess As Boolean = False
        Try
            Select Case crtLocalOperation
                Case util.eLOCALOperations.DECODE_MESSAGE
                    bSuccess = DecodeMessage()
                Case util.eLOCALOperations.ENCODE_MESSAGE
                    bSuccess = EncodeMessage()
                Case util.eLOCALOperations.SAVE_ATTACHMENT
                    Dim oAttachments As MailAttachments = AttachmentsOfMessage()
                    Dim oOne As New MailAttachments
                    oOne.Add(oAttachments(CInt(sPart)))
                    bSuccess = DecodingAndEncodingHelper.SaveAttachments(oOne, sFolder, False)
                Case util.eLOCALOperations.SAVE_ALL_ATTACHMENTS
                    bSuccess = DecodingAndEncodingHelper.SaveAttachments(AttachmentsOfMessage(), sFolder, True)
            End Select
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
        End Try
        If Not bSuccess Then PostMessage(Message.Create(clientWnd, util.UWM_MA_LOCAL_ERROR, New IntPtr(util.eMailClientErrors.UNKNOWN_ERROR), IntPtr.Zero))
    End Sub

    Private ReadOnly Property TemporaryDirectory() As String
        Get
            Return EmailClientAppSettings.Instance.RootDirectoryPath & "Temporary\"
        End Get
    End Property

    Private Shared Function EmlNameOf(ByVal oMessage As MailMessage) As String
        If String.IsNullOrEmpty(oMessage.emlFileName) Then Return util.ConvertStringToValidFileName(oMessage.messageID) & ".eml"
        Return oMessage.emlFileName
    End Function

    ''' <summary>The message's .eml: in the folder, or in Temporary (IMAP messages).</summary>
    Private Function EmlFileOf(ByVal oMessage As MailMessage) As String
        Dim sPath As String = EmailClientAppSettings.Instance.RootDirectoryPath & sFolder & "\" & EmlNameOf(oMessage)
        If IO.File.Exists(sPath) Then Return sPath
        Return TemporaryDirectory & EmlNameOf(oMessage)
    End Function

    Private Function DecodeMessage() As Boolean
        Dim oMessage As MailMessage = MailMessage.FromTempXML(TemporaryDirectory, sMessageID)
        If oMessage Is Nothing Then Return False
        Dim sBody As String = ""
        oMessage.attachmentsList = New MailAttachments
        If Not DecodingAndEncodingHelper.DecodeMessageBodyFromFile(EmlFileOf(oMessage), oMessage.messageFormat, oMessage.attachmentsList, sBody) Then Return False
        oMessage.MessageBody = sBody
        oMessage.hasAttachments = oMessage.attachmentsList.Count > 0
        Return oMessage.SaveToTempXML(TemporaryDirectory)
    End Function

    Private Function EncodeMessage() As Boolean
        Dim oMessage As MailMessage = MailMessage.FromTempXML(TemporaryDirectory, sMessageID)
        If oMessage Is Nothing Then Return False
        Dim bOutOfMemory As Boolean = False
        Return DecodingAndEncodingHelper.EncodeMailMessageToFile(oMessage, TemporaryDirectory, _
                EmailClientAppSettings.Instance.RootDirectoryPath & sFolder & "\" & EmlNameOf(oMessage), bOutOfMemory)
    End Function

    ''' <summary>The attachments in Temporary\&lt;message ID&gt;.xml: a decoded message's, or a saved list.</summary>
    Private Function AttachmentsOfMessage() As MailAttachments
        Dim oMessage As MailMessage = MailMessage.FromTempXML(TemporaryDirectory, sMessageID)
        If oMessage IsNot Nothing Then Return oMessage.attachmentsList
        Using fs As IO.Stream = IO.File.OpenRead(TemporaryDirectory & util.ConvertStringToValidFileName(sMessageID) & ".xml")
            Return CType(New Xml.Serialization.XmlSerializer(GetType(MailAttachments)).Deserialize(fs), MailAttachments)
        End Using
    End Function
End Class
