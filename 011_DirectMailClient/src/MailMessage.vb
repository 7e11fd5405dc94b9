Imports System.Xml.Serialization

''' <summary>
''' One e-mail as the client keeps it: its header fields, its state (read, replied, marked...) and
''' the .eml file that holds it. It travels as XML: on the agent's queue (POP), and in
''' Temporary\&lt;messageID&gt;.xml for the agent's local operations.
''' </summary>
<CLSCompliant(False)> Public Class MailMessage
    Public messageID As String = ""
    Public subject As String = ""
    Public from As String = ""
    Public toField As String = ""
    Public cc As String = ""
    Public bcc As String = ""
    Public replyTo As String = ""
    Public sender As String = ""
    Public dateMsg As Date
    Public sizeInBytes As Integer
    Public hasAttachments As Boolean
    Public headersOnly As Boolean
    Public sCurrentAccountMailAddress As String = ""
    Public imapMessage As Boolean
    Public sequenceNumber As Integer
    Public folderID As Integer
    Public replied As Boolean
    Public forwarded As Boolean
    Public read As Boolean
    Public marked As Boolean
    Public bSendMessage As Boolean
    Public messageFormat As util.eMessageFormats = util.eMessageFormats.TXT
    Public emlFileName As String = ""
    Public MessageBody As String = ""
    Public attachmentsList As New MailAttachments
    <XmlIgnore()> Public parentFolder As MailFolder

    Public Sub New()
    End Sub

    ''' <summary>Writes the message to sDirectory\&lt;messageID as a file name&gt;.xml.</summary>
    Public Function SaveToTempXML(ByVal sDirectory As String) As Boolean
        Try
            IO.Directory.CreateDirectory(sDirectory)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try
        Return util.SaveXml(Me, IO.Path.Combine(sDirectory, util.ConvertStringToValidFileName(messageID) & ".xml"))
    End Function

    ''' <summary>The message SaveToTempXML wrote, or Nothing.</summary>
    Public Shared Function FromTempXML(ByVal sDirectory As String, ByVal sMessageID As String) As MailMessage
        Return util.LoadXml(Of MailMessage)(IO.Path.Combine(sDirectory, util.ConvertStringToValidFileName(sMessageID) & ".xml"))
    End Function
End Class

''' <summary>An attachment: its file name, where the file is (FilePath) or which .eml holds it.</summary>
Public Class MailAttachment
    Public FileName As String = ""
    Public FilePath As String = ""
    Public EMLFileName As String = ""
    Public EMLFolderName As String = ""
    Public SizeInKBytes As String = ""

    Public Sub New()
    End Sub
End Class

Public Class MailAttachments
    Inherits List(Of MailAttachment)

    Public Function SaveAttachmentsList(ByVal sFileNameWithPath As String) As Boolean
        Return util.SaveXml(Me, sFileNameWithPath)
    End Function
End Class

Public Class clsEmailAddress
    Public DisplayName As String = ""
    Public EmailAddress As String = ""
End Class
