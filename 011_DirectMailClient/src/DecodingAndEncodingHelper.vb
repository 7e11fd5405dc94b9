Imports Evvelio.Util
Imports Evvelio.Net.Mail
Imports nsoftware.IPWorks
Imports System.Text.RegularExpressions

''' <summary>
''' Each call creates its own IPWorks components, so calls share no state.
''' </summary>
<CLSCompliant(False)> _
Public Class DecodingAndEncodingHelper

    ''' <summary>
    ''' This is passed to every IPWorks component this class creates.
    ''' </summary>
    Public Const sCode As String = "YOUR_IPWORKS_RUNTIME_LICENSE"

    ''' <summary>
    ''' This function converts coded HTLM text to a readable plain text.
    ''' </summary>
    ''' <param name="HTMLText">String containing the raw HTML text data.</param>
    ''' <returns>A string containing the formatted Plaintext.</returns>
    ''' <remarks>None.</remarks>   
    Public Shared Function HTMLtoPlainText(ByVal HTMLText As String) As String
        ' Htmlmailer turns the HTML into its text form, and entities left in that text are decoded
        ' afterwards.
        Dim oMailer As New Htmlmailer(sCode)
        oMailer.MessageHTML = HTMLText
        Return DecodeXMLTags(oMailer.MessageText)
    End Function

    ''' <summary>
    ''' This function converts XML formated special characters to a readable plain text.
    ''' </summary>
    ''' <param name="message">String containing coded XML text.</param>
    ''' <returns>A string containing the formatted XML text.</returns>
    ''' <remarks>None.</remarks>	
    Private Shared Function DecodeXMLTags(ByVal message As String) As String
        ' This returns Nothing rather than an empty string. VB string concatenation treats Nothing
        ' as empty, so callers can append it directly.
        If String.IsNullOrEmpty(message) Then Return Nothing
        Return ProntoLib.WebUtility.HtmlDecode(message)
    End Function


    ''' <summary>
    ''' This function request of message Body , preferred message format 
    ''' </summary>
    ''' <param name="sFileNameWithPath">String containing the complete path to the file</param>
    ''' <param name="preferedMessageFormat">eMessageFormats containing the format with which mail body is returned.</param>
    ''' <param name="attachmentsList">
    ''' List of attachments Extracted from Mime Part .
    ''' </param>
    ''' <param name="decodedMessageBody">
    ''' this Param contain the recolverd messageBody
    ''' </param>
    ''' <returns>
    ''' return True if process sucess else False 
    ''' </returns>
    ''' <remarks>
    ''' this Function Get string from file then decode it 
    ''' </remarks>
    Private Shared Function InternalDecodeMessageBody(preferedMessageFormat As util.eMessageFormats, _
                                                      ByRef attachmentsList As MailAttachments, _
                                               ByRef decodedMessageBody As String, sFileNameWithPath As String, bDecodeFromFile As Boolean, _
                                               messageHeaders As String, messageBody As String) _
                                               As Boolean
        ' attachmentsList must already exist, because the multipart/mixed branch and the fallback
        ' append to it rather than replace it. When bDecodeFromFile is True, the header and body
        ' arguments are ignored. Otherwise the file name is used only as the EML path stored on
        ' attachments.
        Dim bSuccess As Boolean = True

        decodedMessageBody = ""
        Dim MyMime As New nsoftware.IPWorks.Mime(sCode)
        MyMime.ResetData()

        If bDecodeFromFile Then
            MyMime.Message = sFileNameWithPath
        Else
            MyMime.MessageHeaders = messageHeaders
            MyMime.Message = messageBody
        End If

        Try
            If bDecodeFromFile Then
                MyMime.DecodeFromFile()
            Else
                MyMime.DecodeFromString()
            End If

            '''if each part have a text/plain or text/rtf Content type add it to message body
            If MyMime.ContentType.Trim().StartsWith("text/plain") _
            Or MyMime.ContentType.Trim().StartsWith("text/rtf") Then
                ' Every part is appended, each converted with the charset taken from its own
                ' Content-Type attributes.
                For i As Integer = 0 To MyMime.PartCount - 1
                    decodedMessageBody += DecodeTextUsingCharset(MyMime.PartDecodedString(i), _
                                          ResturnCharSetName(MyMime.PartContentTypeAttr(i)))
                Next
                ' Exit Try skips the remaining type checks but still runs the fallback and Dispose
                ' after End Try.
                Exit Try
            End If

            '''If a text/html is found convert it to formatted plain text
            If MyMime.ContentType.Trim().StartsWith("text/html") Then
                For i As Integer = 0 To MyMime.PartCount - 1
                    Dim partText As String = ""
                    partText = DecodeTextUsingCharset(MyMime.PartDecodedString(i), _
                                            ResturnCharSetName(MyMime.PartContentTypeAttr(i)))

                    decodedMessageBody += HTMLtoPlainText(partText)
                Next
                Exit Try
            End If


            ''' if Content type of the mime message is multipart, analyze each part 
            ''' until we find the part corresponding to required message format
            If MyMime.ContentType.Trim().StartsWith("multipart/alternative") Then

                decodedMessageBody = ExtractMessageBodyFromMultiAlternative(MyMime, preferedMessageFormat)
                Exit Try
            End If


            If MyMime.ContentType.Trim().StartsWith("multipart/related") Then
                decodedMessageBody = ExtractMessageBodyFromMultipartRelated(MyMime)
                Exit Try
            End If


            If MyMime.ContentType.Trim().StartsWith("multipart/mixed") Then
                ' SaveAttachments later reopens the message from attachmentsList(0).EMLFileName, so
                ' this branch and the fallback below record the EML path on each attachment.
                GetAttachmentsList(attachmentsList, MyMime, sFileNameWithPath)
                decodedMessageBody = ExtractMessageBodyFromMultipartMixed(preferedMessageFormat, MyMime)
                Exit Try
            End If

            '''if he is no content type concat the parts data in message body 
            GetAttachmentsList(attachmentsList, MyMime, sFileNameWithPath)
            If attachmentsList.Count > 0 Then
                decodedMessageBody = ""
            Else
                For i As Integer = 0 To MyMime.PartCount - 1
                    '''in some cases the decoded mime messages have no sub parts
                    '''and we need to concat the body of the message 
                    decodedMessageBody += MyMime.PartDecodedString(i)
                Next
            End If

        Catch ex As Exception
            bSuccess = False
        End Try

        '''just in case but its already done after decoding if there is no part for a specific content type
        '''it should be cobered by the last else
        '''(from a file, Message holds the file name and not the message)
        If String.IsNullOrEmpty(decodedMessageBody) Then
            If MyMime IsNot Nothing AndAlso Not bDecodeFromFile AndAlso Not String.IsNullOrEmpty(MyMime.Message) Then
                decodedMessageBody = MyMime.Message
            End If
        End If

        If MyMime IsNot Nothing Then MyMime.Dispose()
        Return bSuccess
    End Function

    Public Shared Function DecodeMessageBodyFromFile(sFileNameWithPath As String, preferedMessageFormat As util.eMessageFormats, _
                                               ByRef attachmentsList As MailAttachments, _
                                               ByRef decodedMessageBody As String) As Boolean


        Return InternalDecodeMessageBody(preferedMessageFormat, attachmentsList, decodedMessageBody, sFileNameWithPath, True, Nothing, Nothing)

    End Function

    ''' <summary>
    ''' This function retrieves the File Name for an attachment.
    ''' </summary>
    ''' <param name="oMime">The Mime object holding the attachment data</param>
    ''' <param name="iPartIndex">The part number for which Filename should be retrieved</param>
    ''' <returns>False if message body is empty.</returns>
    ''' <remarks>No attachment information needed.</remarks>
    Private Shared Function GetAttachementFileNameFromPart(ByVal oMime As nsoftware.IPWorks.Mime, ByVal iPartIndex As Integer, ByVal bGenerateFileName As Boolean) As String
        Dim sFileName As String = oMime.PartFilename(iPartIndex)
        If String.IsNullOrEmpty(sFileName) Then
            'Message has no actual attachment name - try to manually extract the name
            Try
                'Try extracting the file name from the Content-Type-Attributes - name part
                sFileName = Regex.Match(oMime.PartContentTypeAttr(iPartIndex), "name=[""]{1}(?<name>[^""]+)""+").Groups("name").Value
            Catch ex As ArgumentException
                sFileName = ""
            End Try
        End If
        If Not String.IsNullOrEmpty(sFileName) Then
            'Decode the File name
            sFileName = Tools.DecodeText(sFileName)
        Else
            If bGenerateFileName Then
                ' & binds looser than +, so the index is incremented first: part 2 of type
                ' image/jpeg becomes "3.jpg". SaveAttachments generates names the same way, so it
                ' can match these generated names.
                sFileName = iPartIndex + 1 & GetFileExtensionByContentType(oMime.PartContentType(iPartIndex))
            End If
        End If
        Return sFileName
    End Function

    ''' <summary>
    ''' This function checks if a part is an attachment.
    ''' </summary>
    ''' <param name="oMime">The Mime object holding the attachment data</param>
    ''' <param name="iPartIndex">The part number that is checked for attachment</param>
    ''' <returns>False for the part is no attachment, true for the part is an attachment.</returns>
    ''' <remarks>No attachment information needed.</remarks>
    Private Shared Function IsAttachment(ByVal oMime As nsoftware.IPWorks.Mime, ByVal iPartIndex As Integer) As Boolean
        'Was attachment saved well-formed by Content-Disposition?
        If oMime.PartContentDisposition(iPartIndex) = "attachment" Then
            Return True
        End If

        'Is attachment saved by Content-type of image, application or audio?
        If oMime.PartContentType(iPartIndex).Trim.StartsWith("image") _
          Or oMime.PartContentType(iPartIndex).Trim.StartsWith("application") _
          Or oMime.PartContentType(iPartIndex).Trim.StartsWith("audio") Then
            Return True
        End If
        ' This is reached only for parts with no exact "attachment" disposition and no image,
        ' application or audio type, so an inline image has already been counted above. Inline
        ' text and message/rfc822 parts count only when they carry a file name.
        If oMime.PartContentDisposition(iPartIndex).Trim.StartsWith("inline") Then
            If Not oMime.PartContentType(iPartIndex).Trim.StartsWith("text") AndAlso Not oMime.PartContentType(iPartIndex).StartsWith("message/rfc822") Then
                Return True
            Else
                'Try getting file name from part even if it is text
                'In some instances we actually do get a filename from text
                'Therefore we just need to try this and validate if this works
                'If there is a file name present
                Return Not String.IsNullOrEmpty(GetAttachementFileNameFromPart(oMime, iPartIndex, False))
            End If
        End If

        ' Any other part, such as text without an inline disposition, is treated as body content.
        Return False
    End Function

    ''' <summary>
    ''' This function extracts attachments and saves them into the designated folder.
    ''' </summary>
    ''' <param name="attachmentsList">List of attachment used to store the extraction results</param>
    ''' <param name="destinationPath">String containing the highest level path (e.g. working folder) to which attachments are saved </param>
    ''' <returns>False if any errors occurred, True if all attachments were successful extracted.</returns>
    ''' <remarks>No attachment information needed.</remarks>
    Public Shared Function SaveAttachments(attachmentsList As MailAttachments, destinationPath As String, Optional bSaveAllAttachments As Boolean = False) As Boolean


        ' Only the first list entry is used. Its EMLFileName names the message to reopen, and
        ' unless bSaveAllAttachments is set, its FileName selects the one part to write. The
        ' result stays False when no part matches.
        Dim bSuccess As Boolean = False

        If attachmentsList Is Nothing OrElse attachmentsList.Count = 0 Then
            Return False
        End If

        Dim oMime As New nsoftware.IPWorks.Mime(sCode)
        oMime.ResetData()
        oMime.Message = attachmentsList(0).EMLFileName
        Dim bAttachmentExist As Boolean = False
        Dim sFullDestinationPath As String = ""
        Try
            oMime.DecodeFromFile()

            Dim sFileName As String
            Dim myFile As System.IO.Stream


            For i As Integer = 0 To oMime.PartCount - 1
                If IsAttachment(oMime, i) Then
                    sFileName = GetAttachementFileNameFromPart(oMime, i, True)
                    If Not String.IsNullOrEmpty(sFileName) Then
                        If Not bSaveAllAttachments Then
                            ' String.Compare is case-sensitive, so the stored name must match the
                            ' decoded or generated name exactly.
                            If String.Compare(sFileName, attachmentsList(0).FileName) = 0 Then
                                bAttachmentExist = True
                            End If
                        End If

                        If bSaveAllAttachments OrElse bAttachmentExist Then
                            sFullDestinationPath = destinationPath
                            ' When destinationPath is not an existing directory, it is used as the
                            ' full target file path.
                            If System.IO.Directory.Exists(destinationPath) Then
                                ' GetFileName drops any directory part of the attachment name, so
                                ' the file lands directly in destinationPath.
                                sFullDestinationPath = System.IO.Path.Combine(destinationPath, System.IO.Path.GetFileName(sFileName))
                            End If

                            Try
                                ' An existing file of the same name is replaced.
                                If System.IO.File.Exists(sFullDestinationPath) Then
                                    System.IO.File.Delete(sFullDestinationPath)
                                End If
                                myFile = System.IO.File.Create(sFullDestinationPath)
                                myFile.Write(oMime.PartDecodedStringB(i), 0, oMime.PartDecodedStringB(i).Length)
                                myFile.Close()
                                ' In save-all mode each write overwrites bSuccess, so the result
                                ' reflects the last attempted part.
                                bSuccess = True
                            Catch ex As Exception
                                bSuccess = False
                            End Try

                            'if we only have to save one attachment we exit the "for loop"
                            If Not bSaveAllAttachments Then Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' This appends to the caller's list. On an exception it returns False, and the entries added
    ''' so far are kept.
    ''' </summary>
    Private Shared Function GetAttachmentsList(ByRef attachmentsList As MailAttachments, ByVal oMime As nsoftware.IPWorks.Mime, Optional ByVal sEmlFileName As String = "") As Boolean
        Try
            For i As Integer = 0 To oMime.PartCount - 1
                If IsAttachment(oMime, i) Then
                    Dim oAttachment As New MailAttachment
                    oAttachment.FileName = GetAttachementFileNameFromPart(oMime, i, True)
                    ' This stores the decoded length in bytes, as a string.
                    oAttachment.SizeInKBytes = oMime.PartDecodedStringB(i).Length.ToString
                    oAttachment.EMLFileName = sEmlFileName
                    attachmentsList.Add(oAttachment)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' MULTIPART and unknown formats fall back to text/plain.
    ''' </summary>
    Private Shared Function ReturnRequestedContentType(ByVal RequestedMessageFormat As util.eMessageFormats) As String
        Dim requiredContentType As String = "text/plain"

        Select Case RequestedMessageFormat
            Case util.eMessageFormats.HTML
                requiredContentType = "text/html"
            Case util.eMessageFormats.MULTIPART
                requiredContentType = "text/plain"
            Case util.eMessageFormats.RTF
                requiredContentType = "text/rtf"
            Case util.eMessageFormats.TXT
                requiredContentType = "text/plain"
            Case Else
                requiredContentType = "text/plain"
        End Select


        Return requiredContentType
    End Function


    Private Shared Function DecodeAlternativeBody(SpecialHeader As String, SpecialBody As String, RequestedMessageFormat As util.eMessageFormats) As String
        Dim specialMessage As String = ""
        Dim oSpecialMime As New nsoftware.IPWorks.Mime(sCode)
        oSpecialMime.ResetData()
        oSpecialMime.MessageHeaders = SpecialHeader
        oSpecialMime.Message = SpecialBody

        ' Decode errors are swallowed, so the caller gets an empty string for this nested part.
        ' The related and mixed variants below behave the same way.
        Try
            oSpecialMime.DecodeFromString()

            specialMessage = ExtractMessageBodyFromMultiAlternative(oSpecialMime, RequestedMessageFormat)

        Catch ex As Exception

        End Try

        oSpecialMime.Dispose()
        Return specialMessage
    End Function

    Private Shared Function DecodeRelatedBody(SpecialHeader As String, SpecialBody As String, RequestedMessageFormat As util.eMessageFormats) As String
        Dim specialMessage As String = ""
        Dim oSpecialMime As New nsoftware.IPWorks.Mime(sCode)
        oSpecialMime.ResetData()
        oSpecialMime.MessageHeaders = SpecialHeader
        oSpecialMime.Message = SpecialBody

        Try
            oSpecialMime.DecodeFromString()

            specialMessage = ExtractMessageBodyFromMultipartRelated(oSpecialMime)

        Catch ex As Exception

        End Try

        oSpecialMime.Dispose()
        Return specialMessage
    End Function


    Private Shared Function DecodeMixedBody(SpecialHeader As String, SpecialBody As String, RequestedMessageFormat As util.eMessageFormats) As String
        Dim specialMessage As String = ""
        Dim oSpecialMime As New nsoftware.IPWorks.Mime(sCode)
        oSpecialMime.ResetData()
        oSpecialMime.MessageHeaders = SpecialHeader
        oSpecialMime.Message = SpecialBody

        Try
            oSpecialMime.DecodeFromString()

            specialMessage = ExtractMessageBodyFromMultipartMixed(RequestedMessageFormat, oSpecialMime)

        Catch ex As Exception

        End Try

        oSpecialMime.Dispose()
        Return specialMessage
    End Function

    ''' <summary>
    ''' The last charset attribute wins. The value is lowercased and stripped of spaces and quotes,
    ''' so 'charset="UTF-8"; format=flowed' gives utf-8. With no charset the result is an empty
    ''' string, never Nothing.
    ''' </summary>
    Private Shared Function ResturnCharSetName(ContentTypeAttributes As String) As String
        Dim sCharset As String = ""
        Dim arrAttributes = ContentTypeAttributes.Split(";"c)
        If arrAttributes.Length > 0 Then
            For Each attribute In arrAttributes
                Dim l_Att = attribute.Trim().ToLower()

                If l_Att.StartsWith("charset") Then
                    sCharset = l_Att.Substring(l_Att.IndexOf("="c) + 1)
                End If
            Next
        End If
        If Not String.IsNullOrEmpty(sCharset) Then
            sCharset = sCharset.Trim()
            sCharset = sCharset.Trim(""""c)
            sCharset = sCharset.Trim()
        End If
        Return sCharset
    End Function


    ''' <summary>
    ''' This concatenates every non-attachment part. Nested alternative and related parts are
    ''' decoded again from a rebuilt Content-Type header, because their type attributes carry the
    ''' boundary needed to split them.
    ''' </summary>
    Private Shared Function ExtractMessageBodyFromMultipartMixed(requestedMessageFormat As util.eMessageFormats, _
                                                                 oMime As nsoftware.IPWorks.Mime) As String
        Dim extractedMessage As String = ""
        For i As Integer = 0 To oMime.PartCount - 1
            If Not IsAttachment(oMime, i) Then

                If oMime.PartContentType(i).Trim.StartsWith("multipart/alternative") Then
                    Dim SpecialHeaders = "Content-Type: multipart/alternative; " & oMime.PartContentTypeAttr(i)
                    extractedMessage &= DecodeAlternativeBody(SpecialHeaders, oMime.PartDecodedString(i), requestedMessageFormat)
                    Continue For
                End If

                If oMime.PartContentType(i).Trim.StartsWith("multipart/related") Then
                    Dim specialHeaders = "Content-Type: multipart/related; " & oMime.PartContentTypeAttr(i)
                    extractedMessage &= DecodeRelatedBody(specialHeaders, oMime.PartDecodedString(i), requestedMessageFormat)
                    Continue For
                End If

                ' This comparison is exact, unlike the trimmed prefix checks above. Any other part
                ' type is appended as charset-decoded text.
                If oMime.PartContentType(i) = "text/html" Then
                    extractedMessage &= HTMLtoPlainText(DecodeTextUsingCharset(oMime.PartDecodedString(i), ResturnCharSetName(oMime.PartContentTypeAttr(i))))
                    Continue For
                End If

                extractedMessage &= DecodeTextUsingCharset(oMime.PartDecodedString(i), _
                                                           ResturnCharSetName(oMime.PartContentTypeAttr(i)))
            End If
        Next
        Return extractedMessage
    End Function

    Private Shared Function ExtractMessageBodyFromMultipartRelated(oMime As nsoftware.IPWorks.Mime) _
                                                            As String
        Dim extractedMessage As String = ""
        For i As Integer = 0 To oMime.PartCount - 1
            If Not IsAttachment(oMime, i) Then
                If oMime.PartContentType(i).Trim.StartsWith("multipart/alternative") Then
                    Dim specialHeaders = "Content-Type: multipart/alternative; " & oMime.PartContentTypeAttr(i)
                    ' Alternatives nested in a related part are always read as plain text,
                    ' whatever format the caller asked for.
                    extractedMessage &= DecodeAlternativeBody(specialHeaders, oMime.PartDecodedString(i), util.eMessageFormats.TXT)
                    Continue For
                End If

                If oMime.PartContentType(i) = "text/html" Then
                    extractedMessage &= HTMLtoPlainText(DecodeTextUsingCharset(oMime.PartDecodedString(i), ResturnCharSetName(oMime.PartContentTypeAttr(i))))
                    Continue For
                End If

                extractedMessage &= DecodeTextUsingCharset(oMime.PartDecodedString(i), _
                                                           ResturnCharSetName(oMime.PartContentTypeAttr(i)))
            End If
        Next
        Return extractedMessage
    End Function

    ''' <summary>
    ''' This function extracts the Message Body from Multi Alternative Format
    ''' </summary>
    ''' <param name="oUsedMime">The MIME Object holding the message data</param>
    ''' <param name="RequestedMessageFormat">The required Message format to be extracted</param>
    ''' <returns>A string containing the message for the requested text format.</returns>
    ''' <remarks>No message data is required here</remarks>
    Private Shared Function ExtractMessageBodyFromMultiAlternative(ByVal oUsedMime As nsoftware.IPWorks.Mime, _
                                                                   ByVal RequestedMessageFormat As util.eMessageFormats _
                                                                   ) As String

        Dim sMessage As String = ""

        Dim bFormatFound As Boolean = False

        '''extract the body of the required format from the subparts of the mime message
        '''that has alternative Content type of multipart
        For i As Integer = 0 To oUsedMime.PartCount - 1
            If Not IsAttachment(oUsedMime, i) Then

                ' Only the first part whose type equals the requested type exactly is used. A
                ' requested HTML part is still converted to plain text.
                If oUsedMime.PartContentType(i) = ReturnRequestedContentType(RequestedMessageFormat) Then
                    bFormatFound = True
                    If RequestedMessageFormat = util.eMessageFormats.HTML Then
                        sMessage &= HTMLtoPlainText(DecodeTextUsingCharset(oUsedMime.PartDecodedString(i), ResturnCharSetName(oUsedMime.PartContentTypeAttr(i))))
                    Else
                        sMessage = DecodeTextUsingCharset(oUsedMime.PartDecodedString(i), ResturnCharSetName(oUsedMime.PartContentTypeAttr(i)))
                    End If
                    Exit For
                End If
            End If
        Next

        If Not bFormatFound Then

            '''if the required format is not found take the first text part and convert html to plain text
            For i As Integer = 0 To oUsedMime.PartCount - 1

                If Not IsAttachment(oUsedMime, i) Then
                    If oUsedMime.PartContentType(i).Trim().StartsWith("text/html") Then
                        sMessage += HTMLtoPlainText(DecodeTextUsingCharset(oUsedMime.PartDecodedString(i), ResturnCharSetName(oUsedMime.PartContentTypeAttr(i))))

                        Exit For
                    Else
                        sMessage = DecodeTextUsingCharset(oUsedMime.PartDecodedString(i), ResturnCharSetName(oUsedMime.PartContentTypeAttr(i)))
                        Exit For
                    End If

                End If
            Next
        End If
        Return sMessage
    End Function


    Private Shared Function WriteHeaderDataToEmailFile(oMailMessage As MailMessage, fileNameWithPath As String) _
                                                        As Boolean
        Try
            Dim headersBuilder As New System.Text.StringBuilder()
            headersBuilder.AppendLine("Message-ID: " & oMailMessage.messageID)
            ' RFC 5322 form: English day and month names, and the zone as +hhmm without a colon.
            headersBuilder.AppendLine("Date: " & Regex.Replace(oMailMessage.dateMsg.ToString("ddd, dd MMM yyyy HH':'mm':'ss zzzz", Globalization.CultureInfo.InvariantCulture), ":(\d\d)$", "$1"))
            ' Display names and the subject go through EncodeSingleText, while the address parts
            ' are written as given.
            headersBuilder.AppendLine("From: " & EncodeEmailAddresses(oMailMessage.from))
            headersBuilder.AppendLine("To: " & EncodeEmailAddresses(oMailMessage.toField))
            headersBuilder.AppendLine("CC: " & EncodeEmailAddresses(oMailMessage.cc))
            headersBuilder.AppendLine("BCC: " & EncodeEmailAddresses(oMailMessage.bcc))
            headersBuilder.AppendLine("Subject: " & EncodeSingleText(oMailMessage.subject))
            Dim version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            If version IsNot Nothing Then
                headersBuilder.AppendLine("X-Mailer: Pronto Email Client " & (version.Major) & "." & (version.Minor))
            End If


            ' FileMode.Create truncates any existing file. This header block must be written
            ' before the body is appended after it.
            Dim fs As New System.IO.FileStream(fileNameWithPath, System.IO.FileMode.Create)
            Dim headersWriter As New System.IO.BinaryWriter(fs, System.Text.Encoding.Default)

            'write the headers data into the file and close it.
            headersWriter.BaseStream.Position = 0
            ' No empty line is added after the headers. The encoded body, produced with
            ' IncludeHeaders=True, follows directly.
            headersWriter.Write(System.Text.Encoding.Default.GetBytes(headersBuilder.ToString()))
            headersWriter.Flush()

            headersWriter.Close()

            fs.Close()

        Catch ex As Exception
            ' A partly written header file is deleted so no incomplete message file remains.
            If System.IO.File.Exists(fileNameWithPath) Then
                System.IO.File.Delete(fileNameWithPath)
            End If
            Return False
        End Try

        Return True
    End Function


    Private Shared Function WriteEncodedBodyToFile(destinationFileWithPath As String, _
                                           ByRef encodedBodyData As Byte(), _
                                           tempBodyFileWithPath As String, _
                                           Optional bReadFromFile As Boolean = False, _
                                           Optional bAppend As Boolean = True) _
                                                As Boolean
        Try
            ' open temp file and transfer to main file

            Dim mainFileStream As System.IO.FileStream

            ' Append is used after the header block has been written; Create would discard those
            ' headers.
            If bAppend = True Then
                mainFileStream = New System.IO.FileStream(destinationFileWithPath, _
                                            System.IO.FileMode.Append)
            Else
                mainFileStream = New System.IO.FileStream(destinationFileWithPath, _
                                            System.IO.FileMode.Create)
            End If

            Dim mainFileBinaryWriter As New System.IO.BinaryWriter(mainFileStream, System.Text.Encoding.Default)


            If bReadFromFile Then
                If System.IO.File.Exists(tempBodyFileWithPath) Then
                    Dim saveFileStream As New System.IO.FileStream(tempBodyFileWithPath, _
                                        System.IO.FileMode.Open)

                    Dim saveFileReader As New System.IO.StreamReader(saveFileStream, System.Text.Encoding.Default)

                    saveFileReader.BaseStream.Position = 0
                    Dim fileLine As String

                    ' The temp file is copied line by line, and every line, including the last,
                    ' ends with CRLF.
                    While saveFileReader.EndOfStream = False
                        fileLine = saveFileReader.ReadLine()
                        mainFileBinaryWriter.Write(System.Text.Encoding.Default.GetBytes(fileLine & vbCrLf))
                    End While
                    saveFileReader.Close()
                    saveFileReader = Nothing
                    saveFileStream.Close()
                    saveFileStream = Nothing

                    ' The temp file is deleted only after a full copy. A missing temp file writes
                    ' nothing and still returns True.
                    System.IO.File.Delete(tempBodyFileWithPath)
                End If
            Else
                mainFileBinaryWriter.Write(encodedBodyData)
            End If


            ' write encoded body to file, flush the writers and close them
            mainFileBinaryWriter.Flush()
            mainFileBinaryWriter.Close()
            mainFileBinaryWriter = Nothing

            mainFileStream.Close()
            mainFileStream = Nothing

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Private Shared Function AddBodyDataToMime(oMailMessage As MailMessage) As Mime
        Dim oMime As Mime = New Mime(sCode)
        If oMime Is Nothing Or oMailMessage Is Nothing Then
            Return Nothing
        End If

        Try
            oMime.ResetData()
            oMime.Config("IncludeHeaders=True")
            oMime.PartCount = 1
            If oMailMessage.attachmentsList IsNot Nothing AndAlso oMailMessage.attachmentsList.Count > 0 Then
                oMime.PartCount += oMailMessage.attachmentsList.Count
            End If
            oMime.Boundary = Guid.NewGuid().ToString()
            oMime.PartDecodedStringB(0) = Text.Encoding.UTF8.GetBytes(oMailMessage.MessageBody)
            oMime.PartEncoding(0) = MimePartEncodings.peQuotedPrintable
            oMime.PartContentType(0) = "text/plain"
            oMime.PartContentTypeAttr(0) = "charset=utf-8"

            If oMailMessage.attachmentsList IsNot Nothing AndAlso oMailMessage.attachmentsList.Count > 0 Then
                For i = 1 To oMailMessage.attachmentsList.Count 'we start at 1 not 0

                    If oMailMessage.attachmentsList(i - 1).FilePath.EndsWith("\") Then
                        oMime.PartDecodedFile(i) = oMailMessage.attachmentsList(i - 1).FilePath & oMailMessage.attachmentsList(i - 1).FileName
                    Else
                        oMime.PartDecodedFile(i) = oMailMessage.attachmentsList(i - 1).FilePath & "\" & oMailMessage.attachmentsList(i - 1).FileName
                    End If
                    oMime.PartContentType(i) = GetContentTypeFromFileName(oMailMessage.attachmentsList(i - 1).FileName)
                    oMime.PartContentTypeAttr(i) = "name=""" & EncodeSingleText(oMailMessage.attachmentsList(i - 1).FileName) & """"
                    If oMime.PartContentType(i).Contains("message/") OrElse oMime.PartContentType(i).Contains("/htm") Then
                        oMime.PartEncoding(i) = MimePartEncodings.pe8Bit
                    Else 'everything base64 encoded because base 8bit is not reliable
                        oMime.PartEncoding(i) = MimePartEncodings.peBase64
                    End If
                    oMime.PartContentDisposition(i) = "attachment"
                    oMime.PartContentDispositionAttr(i) = "filename=""" & EncodeSingleText(oMailMessage.attachmentsList(i - 1).FileName) & """"
                Next
            End If
        Catch ex As Exception
            Return Nothing
        End Try


        Return oMime
    End Function

    Private Shared Function EncodeBodyData(oMailMessage As MailMessage, _
                                            ByRef encodedBodyBytes As Byte(), bodyFileWithPath As String, _
                                            ByRef bOutOFMemoryFail As Boolean, Optional bEncodeToFile As Boolean = False) As Boolean


        If oMailMessage Is Nothing Then
            Return False
        End If

        Dim oMime As Mime = New Mime(sCode)
        If oMime Is Nothing Then
            Return False
        End If

        Dim bSuccess As Boolean = True
        Try

            oMime.Config("IncludeHeaders=True")
            oMime.Message = ""
            ' Part 0 is the UTF-8 quoted-printable body, and list entry k becomes part k+1.
            oMime.PartCount = 1
            If oMailMessage.attachmentsList IsNot Nothing AndAlso oMailMessage.attachmentsList.Count > 0 Then
                oMime.PartCount += oMailMessage.attachmentsList.Count
            End If
            ' A fresh GUID for each message makes it unlikely that the boundary appears in the
            ' content.
            oMime.Boundary = Guid.NewGuid().ToString()
            oMime.PartDecodedStringB(0) = Text.Encoding.UTF8.GetBytes(oMailMessage.MessageBody)
            oMime.PartEncoding(0) = MimePartEncodings.peQuotedPrintable
            oMime.PartContentType(0) = "text/plain"
            oMime.PartContentTypeAttr(0) = "charset=utf-8"

            If oMailMessage.attachmentsList IsNot Nothing AndAlso oMailMessage.attachmentsList.Count > 0 Then
                For i = 1 To oMailMessage.attachmentsList.Count 'we start at 1 not 0

                    If oMailMessage.attachmentsList(i - 1).FilePath.EndsWith("\") Then
                        oMime.PartDecodedFile(i) = oMailMessage.attachmentsList(i - 1).FilePath & oMailMessage.attachmentsList(i - 1).FileName
                    Else
                        oMime.PartDecodedFile(i) = oMailMessage.attachmentsList(i - 1).FilePath & "\" & oMailMessage.attachmentsList(i - 1).FileName
                    End If
                    oMime.PartContentType(i) = GetContentTypeFromFileName(oMailMessage.attachmentsList(i - 1).FileName)
                    oMime.PartContentTypeAttr(i) = "name=""" & EncodeSingleText(oMailMessage.attachmentsList(i - 1).FileName) & """"
                    If oMime.PartContentType(i).Contains("message/") OrElse oMime.PartContentType(i).Contains("/htm") Then
                        oMime.PartEncoding(i) = MimePartEncodings.pe8Bit
                    Else 'everything base64 encoded because base 8bit is not reliable
                        oMime.PartEncoding(i) = MimePartEncodings.peBase64
                    End If

                    oMime.PartContentDisposition(i) = "attachment"
                    oMime.PartContentDispositionAttr(i) = "filename=""" & EncodeSingleText(oMailMessage.attachmentsList(i - 1).FileName) & """"
                Next
            End If

            If bSuccess = False Then
                oMime.Dispose()
                Return bSuccess
            End If

            If bEncodeToFile Then
                oMime.Message = bodyFileWithPath
                oMime.EncodeToFile()
            Else
                oMime.EncodeToString()
                encodedBodyBytes = oMime.MessageB
            End If


        Catch ex As OutOfMemoryException
            ' Only an in-memory failure is flagged, which tells EncodeMailMessageToFile to retry
            ' through a file. A file-mode failure is final.
            If bEncodeToFile = False Then
                bOutOFMemoryFail = True
            End If
            bSuccess = False
        Catch ex As Exception
            bSuccess = False
        Finally
            If bSuccess = False Then
                ' A partly written body file is removed so a failed encode leaves no temp file
                ' behind.
                If bEncodeToFile AndAlso Not String.IsNullOrEmpty(bodyFileWithPath) AndAlso System.IO.File.Exists(bodyFileWithPath) Then
                    System.IO.File.Delete(bodyFileWithPath)
                End If
            End If

            If oMime IsNot Nothing Then
                oMime.ResetData()
                oMime.Dispose()
                oMime = Nothing
            End If

        End Try

        Return bSuccess
    End Function

    Public Shared Function EncodeMailMessageToFile(oMailMessage As MailMessage, rootDirPath As String, _
                                                   fileNameWithPath As String, ByRef outOfMemoryFail As Boolean) As Boolean

        If oMailMessage Is Nothing Then
            Return False
        End If

        ' rootDirPath is joined without a separator, so it must end with one. The GUID in N format
        ' is 32 hex digits without hyphens.
        Dim sTempBodyFileWithPath As String = rootDirPath & System.Guid.NewGuid().ToString("N") & ".tmp"

        ' This array is only a start value. A successful in-memory encode replaces it, and the
        ' file path ignores it.
        Dim encodedBodyByteData(10) As Byte

        Dim bReadFromFile As Boolean = False


        Dim bSuccess As Boolean = False

        ' outOfMemoryFail is only ever set to True here, never cleared, so a True passed in makes
        ' any first failure retry through the temp file.
        bSuccess = EncodeBodyData(oMailMessage, encodedBodyByteData, Nothing, outOfMemoryFail, False)

        If bSuccess = False Then
            If outOfMemoryFail = True Then
                ' The retry streams the encoded body to the temp file, which
                ' WriteEncodedBodyToFile later copies and deletes.
                bSuccess = EncodeBodyData(oMailMessage, Nothing, sTempBodyFileWithPath, outOfMemoryFail, True)
                bReadFromFile = True
            End If
        End If
        'if body encoding was not successful return error
        If bSuccess = False Then
            Return bSuccess
        End If

        'write headers data to file
        If Not WriteHeaderDataToEmailFile(oMailMessage, fileNameWithPath) Then
            Return False
        End If

        'Write encoded body to end of file

        If Not WriteEncodedBodyToFile(fileNameWithPath, encodedBodyByteData, sTempBodyFileWithPath, bReadFromFile, True) Then
            If System.IO.File.Exists(fileNameWithPath) Then
                Try
                    System.IO.File.Delete(fileNameWithPath)
                Catch ex As Exception
                End Try
            End If
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' This returns the extension with its dot and original case: "report.PDF" gives ".PDF". A name
    ''' without a dot, or one ending in a dot, gives an empty string.
    ''' </summary>
    Private Shared Function GetFileExtension(sFileName As String) As String
        Dim sExt As String = ""
        Dim i As Integer = sFileName.LastIndexOf(".")
        If i > -1 AndAlso sFileName.Length > i + 1 Then
            sExt = sFileName.Substring(i, sFileName.Length - i)
        End If
        Return sExt
    End Function


    Public Shared Function GetFileExtensionByContentType(sContentType As String) As String
        Dim sExt As String = "txt"

        ' This is an exact, case-sensitive match, and unknown types get .txt. It is not an exact
        ' inverse of GetContentTypeFromFileName: .dot comes back as .doc, and any octet-stream
        ' part as .exe.
        Select Case sContentType
            Case "text/plain"
                sExt = ".txt"
            Case "text/richtext"
                sExt = ".rtf"
            Case "application/msword"
                sExt = ".doc"
            Case "text/html"
                sExt = ".htm"
            Case "text/xml"
                sExt = ".xml"
            Case "audio/x-mpeg-3"
                sExt = ".mp3"
            Case "audio/x-wav"
                sExt = ".wav"
            Case "image/gif"
                sExt = ".gif"
            Case "image/jpeg"
                sExt = ".jpg"
            Case "application/pdf"
                sExt = ".pdf"
            Case "application/octet-stream"
                sExt = ".exe"
            Case "application/x-zip-compressed"
                sExt = ".zip"
            Case "message/rfc822"
                sExt = ".eml"
            Case Else
                sExt = ".txt"
        End Select
        Return sExt
    End Function

    Public Shared Function GetContentTypeFromFileName(sFileName As String) As String
        Dim sExt As String = GetFileExtension(sFileName)
        Dim sContentType As String = "application/octet-stream"

        ' Matching is case-sensitive, so ".PDF" falls through to application/octet-stream. A name
        ' without an extension is sent as text/plain.
        Select Case sExt
            Case ".txt"
                sContentType = "text/plain"
            Case ".rtf"
                sContentType = "text/richtext"
            Case ".doc", ".dot"
                sContentType = "application/msword"
            Case ".html", ".htm"
                sContentType = "text/html"
            Case ".xml"
                sContentType = "text/xml"
            Case ".mp3"
                sContentType = "audio/x-mpeg-3"
            Case ".wav"
                sContentType = "audio/x-wav"
            Case ".gif"
                sContentType = "image/gif"
            Case ".jpg", ".jpeg"
                sContentType = "image/jpeg"
            Case ".pdf"
                sContentType = "application/pdf"
            Case ".exe"
                sContentType = "application/octet-stream"
            Case ".zip"
                sContentType = "application/x-zip-compressed"
            Case ".eml", ".emlx", ".mht", ".mhtml", ".mim", ".mime", ".mail"
                sContentType = "message/rfc822"
            Case ".", ""
                sContentType = "text/plain"
            Case Else
                sContentType = "application/octet-stream"
        End Select
        Return sContentType
    End Function


    ''' <summary>
    ''' This assumes the part text holds the raw bytes, one character per byte of the default code
    ''' page. Taking those bytes back out with Encoding.Default and decoding them with the part's
    ''' charset gives the real text. For example, when that code page maps each byte to one
    ''' character, the UTF-8 bytes C3 A9 arrive as two characters and come back as é. An unknown
    ''' charset name makes GetEncoding throw, and the text is then returned unchanged.
    ''' </summary>
    Private Shared Function DecodeTextUsingCharset(sOriginalString As String, sCharsetName As String) As String
        ' Or evaluates both sides, so sCharsetName must never be Nothing. ResturnCharSetName
        ' returns an empty string instead. A charset equal to the default code page needs no
        ' conversion.
        If String.IsNullOrEmpty(sCharsetName) Or String.Compare(sCharsetName.ToLower(), System.Text.Encoding.Default.WebName.ToString().ToLower()) = 0 Then
            Return sOriginalString
        End If
        Try
            Dim originaRawBytes = System.Text.Encoding.Default.GetBytes(sOriginalString)
            Dim encoding = System.Text.Encoding.GetEncoding(sCharsetName)
            If encoding IsNot Nothing Then
                Return encoding.GetString(originaRawBytes, 0, originaRawBytes.Length)
            End If
        Catch ex As Exception
            Return sOriginalString
        End Try
        Return sOriginalString
    End Function

    Private Shared Function MyStringSplit(sText As String) As String()
        Dim lstResult As New List(Of String)
        Dim iLastIdx As Integer = -1
        Dim iCurPos As Integer = 0
        While sText.IndexOf("=" & vbCrLf, iCurPos) >= 0
            iLastIdx = sText.IndexOf("=" & vbCrLf, iCurPos)
            If iLastIdx > 0 Then
                Dim tmp As String = sText.Substring(iCurPos, iLastIdx - iCurPos)
                lstResult.Add(tmp)
                If sText.LastIndexOf("=" & vbCrLf) = iLastIdx Then
                    tmp = sText.Substring(iLastIdx + 3, sText.Length - (iLastIdx + 3))
                    lstResult.Add(tmp)
                End If
            End If
            iCurPos = iLastIdx + 3
        End While
        If lstResult.ToArray().Length <= 0 Then
            lstResult.Add(sText)
        End If
        Return lstResult.ToArray()
    End Function

    Public Shared Function EncodeUTF8TextToQuotedPrintable(sText As String) As String()
        Dim nc As New Netcode(sCode)
        Dim iCodedLength As Integer = 0
        Dim iPos As Integer = 0
        Dim sData As String = ""
        Dim lstResult As New List(Of String)

        For iPos = 0 To sText.Length - 1
            Dim charBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(CStr(sText(iPos)))
            sData &= sText(iPos)

            iCodedLength += (charBytes.Length)


            ' A chunk is closed once its UTF-8 byte count times three passes 64, since each byte
            ' may become a three-character =XX escape. 22 bytes give 66 and close the chunk; 21
            ' give 63 and do not. The check runs after a whole character has been added, so one
            ' character's bytes are never split across chunks. The last character always closes
            ' the final chunk.
            If (iCodedLength * 3 > 64) Or iPos = sText.Length - 1 Then
                Dim chunkBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(sData.ToString())
                ' The UTF-8 bytes are turned into a string through the default code page so the
                ' encoder sees one character per byte.
                nc.DecodedData = System.Text.Encoding.Default.GetString(chunkBytes, 0, chunkBytes.Length)
                nc.Format = NetcodeFormats.fmtQP
                nc.EncodeToString()
                Dim enc As String = nc.EncodedData
                ' A trailing = is a quoted-printable soft line break. It is removed so the chunk
                ' can sit inside an encoded word.
                If enc.EndsWith("=") Then
                    enc = enc.Remove(enc.LastIndexOf("="c), 1)
                End If
                lstResult.Add(enc)
                sData = ""
                iCodedLength = 0
            End If
        Next
        Return lstResult.ToArray()
    End Function

    Public Shared Function EncodeEmailAddresses(sEmailLine As String) As String
        ' VB's = treats Nothing as an empty string, so Nothing is returned unchanged and
        ' SplitEmailLine's Nothing result is never iterated.
        If sEmailLine = "" Then
            Return sEmailLine
        End If

        ' Semicolons become commas first, so a semicolon inside a quoted name also turns into a
        ' comma.
        sEmailLine = sEmailLine.Replace(";"c, ","c)

        ' splits the addresses in given string an returns a list of splitted addresses
        Dim lstResult As List(Of clsEmailAddress) = SplitEmailLine(sEmailLine)

        Dim sResult As String = ""

        For Each adr In lstResult
            ' Entries without an address are skipped. Each kept entry becomes "name" <address> or
            ' just <address>, and entries are joined by a comma and a space.
            If (adr.EmailAddress <> "") Then
                If (sResult <> "") Then
                    sResult &= ", "
                End If

                If (adr.DisplayName <> "") Then
                    sResult &= """" & EncodeSingleText(adr.DisplayName) & """ "
                End If

                sResult &= "<" & adr.EmailAddress & ">"
            End If
        Next
        Return sResult
    End Function

    Public Shared Function EncodeSingleText(sText As String) As String
        ' Pure ASCII and empty text pass through unchanged. Anything else becomes UTF-8 Q encoded
        ' words built from the pattern below.
        If String.IsNullOrEmpty(sText) OrElse util.IsAscii(sText) Then Return sText

        Dim ptrn As String = "=?{0}?{1}?{2}?="
        Dim sResult As String = ""

        ' Encode with quoted-printable for UTF8
        Dim sEncoding As String = System.Text.Encoding.UTF8.WebName

        For Each s As String In EncodeUTF8TextToQuotedPrintable(sText)
            Dim sChunk As String = s
            ' Underscores are escaped before spaces are turned into underscores, because in this Q
            ' form an underscore decodes as a space. A ? is escaped because it delimits the
            ' encoded word.
            sChunk = sChunk.Replace("_", "=5F")
            sChunk = sChunk.Replace("?", "=3F")
            sChunk = sChunk.Replace(" "c, "_"c)

            If sResult = "" Then
                sResult = String.Format(ptrn, sEncoding, "Q", sChunk)
            Else
                ' Each later chunk becomes a separate encoded word on a folded continuation line
                ' that starts with CRLF and a space, so long text spans several header lines.
                sResult &= vbCrLf & " " & String.Format(ptrn, sEncoding, "Q", sChunk)
            End If
        Next
        Return sResult
    End Function

    ''' <summary>
    ''' Splits the given email-line (one line or many lines, separated with a semikolon or a comma)
    ''' into single email-addresses and returns the list.
    ''' </summary>
    ''' <param name="EmailLine">The line containing the email address(es) </param>
    ''' <returns>List of clsEmailAddress</returns>
    Public Shared Function SplitEmailLine(EmailLine As String) As List(Of clsEmailAddress)
        ' Empty input gives Nothing, not an empty list.
        If String.IsNullOrEmpty(EmailLine) Then
            Return Nothing
        End If
        Dim bInQuotes As Boolean = False
        Dim sEmail As New System.Text.StringBuilder
        Dim lstAddresses As New List(Of clsEmailAddress)
        Dim oAddr As New clsEmailAddress
        Dim iAtCount As Integer = 0

        For iPos As Integer = 0 To EmailLine.Length - 1
            Select Case EmailLine.Chars(iPos)
                ' A double quote toggles quoted mode and is dropped from the output; an apostrophe,
                ' as in a name like O'Brien, is kept as an ordinary character.
                Case """"c
                    'a quote char is found: toggle quote mode
                    bInQuotes = Not bInQuotes
                Case "<"c
                    ' Text before < becomes the display name. With nothing before it, no name is
                    ' set.
                    If sEmail.Length > 0 Then
                        'an opening bracket is found: cut out all before as displayname
                        oAddr.DisplayName = sEmail.ToString.Trim()
                        sEmail = New System.Text.StringBuilder
                    End If
                Case ">"c
                    'a closing bracket is found: ignore this char
                Case "@"c
                    ' Only an @ outside quotes is counted (and, at the end of the line, one after a
                    ' quote left open), and an entry is kept only when it has exactly one.
                    If Not bInQuotes Then
                        iAtCount += 1
                    End If
                    'a @ char is found
                    sEmail.Append(EmailLine.Chars(iPos))
                Case ";"c, ","c
                    If bInQuotes Then
                        'a ; or , char is found but we are currently in quotes and therefore save it
                        sEmail.Append(EmailLine.Chars(iPos))
                    Else
                        If sEmail.Length <= 0 Then
                            'no chars in output buffer, therefore just ignore the separator
                            Continue For
                        End If
                        'a ; or , char is found but this is a separator between two addresses
                        'therefore save the current address and clear all temps
                        If iAtCount = 1 Then
                            'current object contains an address
                            'save the cuurent address
                            oAddr.EmailAddress = sEmail.ToString.Trim
                            ' An address that still contains a space after trimming is dropped.
                            If oAddr.EmailAddress.IndexOf(" ") = -1 Then
                                lstAddresses.Add(oAddr)
                            End If
                        End If
                        oAddr = New clsEmailAddress
                        sEmail = New System.Text.StringBuilder
                        iAtCount = 0

                    End If
                Case Else
                    'a character is found, just save it
                    sEmail.Append(EmailLine.Chars(iPos))
            End Select
        Next

        If sEmail.Length > 0 Then
            'still content in the output; save the current address and clear all temps
            ' A quote still open at the end of the line: the @ after it counts too.
            If bInQuotes Then iAtCount = sEmail.ToString.Split("@"c).Length - 1
            If iAtCount = 1 Then
                'current object contains an address
                'save the cuurent address
                oAddr.EmailAddress = sEmail.ToString.Trim
                If oAddr.EmailAddress.IndexOf(" ") = -1 Then
                    lstAddresses.Add(oAddr)
                End If
            End If

        End If

        ' return the list of addresses
        Return lstAddresses
    End Function


End Class
