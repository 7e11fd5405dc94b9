' Shared helpers for the direct email client: constants, the new-mail and reply enums, a holder
' for the state of an open message, and checks on email lines, addresses, port numbers and file
' names. IsValidEmailLine normalizes a recipient line, splits it with SplitEmailLine, which keeps
' a quoted display name containing commas together, and tests each address with
' IsValidEmailAddress. Two formatters build one-line summaries of a message for the folder
' overview, one with short flag letters for braille and one with spoken words, and both pick the
' shown address according to the folder.
Imports System.IO
Imports DirectMailClient
Imports DirectMailClient.Email.Tools

<CLSCompliant(False)>
Public Module util
    ' specific descripition data path because it may not be stored on storage deice (for this application) 
    ' otherwise the file IO exception doesn't allow the user to access the allowedfile lists. 
    Public EMAILCLIENT_DESCRIPTION_DATA_PATH As String = Pronto.Strings.Pathes.StorageCard & "\Mail\EmailClientMailFoldersDescriptionData.xml"

    Public Const MAXIMUM_NUMBER_OF_MESSAGES As Integer = 1000

    Public Enum eNewEmailType
        NewEmail = 1 'Standard
        Reply = 2
        Forward = 3
    End Enum

    Public Enum eReply
        ToAll = 0
        OnlyToSender = 1
        OnlyTo_ReplyTo = 2
    End Enum

#Region "General Class"
    ''' <summary>
    ''' Holds what the editor tracks for one open message: its editor parameters and previous
    ''' status, the message being edited, an original copy, and flags for which parts changed.
    ''' </summary>
    Public Class OpenEmailInfo
        Public Editor_OpenMailParams As Pronto.Editor.API.FileParameters = Nothing
        Public Editor_PreviousStatus As Pronto.Editor.API.FileParameters.enFileStatus = 2
        Public openEmailMessage As MailMessage = Nothing

        Public originalEmailMessage As MailMessage = Nothing ' alleen message + attachments
        Public isNewEmail As Boolean = False
        Public bAttachmentsModified As Boolean = False
        Public bHeaderDataModified As Boolean = False
        Public bReplied, bForwarded As Boolean
    End Class
#End Region

    ''' <summary>Writes a line to the mail client's error log (011's LogEC).</summary>
    Public Sub DebugLog(ByVal sText As String)
        LogEC.LogIt(sText)
    End Sub

    ''' <summary>
    ''' Counts occurrences of one character, giving 0 for an empty string.
    ''' </summary>
    Public Function CountChar(ByVal strLine As String, ByVal chrSpecificChar As Char) As Integer
        Dim iCount As Integer = 0
        Dim I As Integer = 0
        Dim intEmailAddressCount As Integer = 0
        For Each ch As Char In strLine
            If ch = chrSpecificChar Then iCount += 1
        Next
        I = iCount
        Return I
    End Function
    ''' <summary>
    ''' Splits on commas but rejoins pieces while a double quote is open, so "A, B" &lt;x&gt;, y
    ''' becomes two entries: the first piece has one quote and opens a run, the second has one quote
    ''' and brings the total to two, so the joined text is added, and the third has no quote and is
    ''' added alone.
    ''' </summary>
    Private Function SplitEmailLine(ByVal strEmailLine As String) As String()
        Dim bMultipleEmailAddress As Boolean = False
        Dim iCount As Integer
        Dim DoubleQuoteCount As Integer = 0
        Dim strEmailAddress As String = ""
        Dim straEmailAddress() As String

        Dim strCurrentEmailAddress As String
        DoubleQuoteCount = 0
        iCount = 0

        Dim delim(0) As Char
        delim(0) = ","
        straEmailAddress = strEmailLine.Split(delim)

        Dim listEmailAddresses As New List(Of String)
        For Each strCurrentEmailAddress In straEmailAddress
            iCount = CountChar(strCurrentEmailAddress, """")
            If iCount Mod 2 <> 0 Then
                If bMultipleEmailAddress Then
                    ' Inside an open run, an odd piece closes the run only if the running quote
                    ' total becomes even; otherwise it is appended and the total grows.
                    If ((iCount + DoubleQuoteCount) Mod 2) <> 0 Then
                        strEmailAddress = strEmailAddress & "," & strCurrentEmailAddress
                        DoubleQuoteCount += iCount
                    Else
                        listEmailAddresses.Add(strEmailAddress & "," & strCurrentEmailAddress)
                        strEmailAddress = ""
                        bMultipleEmailAddress = False
                    End If
                Else
                    ' An odd piece outside a run starts one and records its quote count.
                    DoubleQuoteCount = iCount
                    bMultipleEmailAddress = True
                    strEmailAddress = strCurrentEmailAddress
                End If
            Else
                ' A piece with an even quote count is output alone outside a run, or appended to
                ' the open run.
                If bMultipleEmailAddress = False Then
                    listEmailAddresses.Add(strCurrentEmailAddress)
                Else
                    strEmailAddress = strEmailAddress & "," & strCurrentEmailAddress
                End If
            End If
        Next
        ' A quote still open at the end of the line: the buffered pieces are the last entry.
        If bMultipleEmailAddress Then listEmailAddresses.Add(strEmailAddress)
        Return listEmailAddresses.ToArray()
    End Function

    ''' <summary>
    ''' True when the string parses as a date in the device culture; any parse exception gives
    ''' False.
    ''' </summary>
    Public Function IsProntoDate(ByVal strDateString As String) As Boolean
        Try
            Dim dDate As Date = Date.Parse(strDateString, Pronto.Strings.MyCultureInfo)
            Return True
        Catch ex As System.Exception

        End Try
        Return False

    End Function
    Public Function IsValidEmailLine(ByVal strEmailLine As String) As Boolean
        Dim strEmailAddress As String
        Dim iIndex As Integer
        Dim strCurrentEmailAddress As String
        If strEmailLine = "" Then Return False
        ' Doubled quotes collapse to one, and semicolons become commas, so both work as separators
        ' before splitting.
        strEmailLine = strEmailLine.Replace("""""", """")
        strEmailLine = strEmailLine.Replace(";"c, ","c)

        Dim straEmailAddress() As String = SplitEmailLine(strEmailLine)

        For Each strCurrentEmailAddress In straEmailAddress
            ' With angle brackets, only the text between the first < and the first > is checked
            ' and the display name is ignored; a > that is missing (index -1) or comes before <
            ' makes the line invalid.
            iIndex = strCurrentEmailAddress.IndexOf("<"c)
            If iIndex > -1 Then
                Dim iEndIndex As Integer = strCurrentEmailAddress.IndexOf(">"c)
                If iEndIndex < iIndex Then Return False
                strEmailAddress = strCurrentEmailAddress.Substring(iIndex + 1, iEndIndex - iIndex - 1)
                If IsValidEmailAddress(strEmailAddress) = False Then Return False
            Else
                If IsValidEmailAddress(strCurrentEmailAddress) = False Then Return False
            End If
        Next
        ' Reached only if every entry passed; an empty entry, such as one from a trailing comma,
        ' fails in IsValidEmailAddress because it has no @.
        Return True

    End Function
    Public Function IsValidEmailAddress(ByVal strEmailAddress As String) As Boolean
        Dim CC As Integer = 0
        Dim DC As Integer = 0
        ' Only leading spaces are trimmed, so a trailing space fails the character check below.
        strEmailAddress = strEmailAddress.TrimStart()
        If strEmailAddress.StartsWith("@") Then Return False
        If strEmailAddress.EndsWith(".") Or strEmailAddress.EndsWith("@") Then Return False
        Dim Pointer As Integer
        For Pointer = 0 To strEmailAddress.Length - 1
            Select Case strEmailAddress.Chars(Pointer)
                Case " "c, """"c, ":"c, ";"c, "<"c, ">"c : Return False
                Case "@"c : CC += 1
                Case "."c : DC += 1
            End Select
        Next
        If CC <> 1 Then Return False
        If DC < 1 Then Return False
        Return True
    End Function
    Public Function IsValidPortNumber(ByVal Text As String) As Boolean
        Dim IsValid As Boolean = False
        Try
            ' Accepts 0 through 65535; IsNumeric screens the text first, and the Try turns a
            ' conversion failure, such as a value beyond Integer range, into False.
            If IsNumeric(Text) AndAlso (CInt(Text) > -1 _
               And CInt(Text) < 65536) Then
                IsValid = True
            End If
        Catch ex As System.Exception

        End Try
        Return IsValid
    End Function


    ''' <summary>
    ''' Returns the name unchanged when it is already usable; otherwise it strips the platform's
    ''' invalid path characters plus : * ? \ / and cuts the result to 128 characters. Nothing gives
    ''' Nothing, and a name made only of invalid characters becomes empty.
    ''' </summary>
    Public Function GenerateFileName(ByVal strName As String) As String
        If strName Is Nothing Then Return Nothing
        Dim invalidPath() As Char = Path.GetInvalidPathChars
        Dim invalidFile() As Char = {":"c, "*"c, "?"c, "\"c, "/"c}
        If strName.IndexOfAny(invalidPath) = -1 AndAlso strName.IndexOfAny(invalidFile) = -1 AndAlso strName.Length <= 128 Then
            Return strName
        End If

        For Each invalid As Char In invalidPath
            strName = strName.Replace(invalid, "")
        Next

        For Each invalid As Char In invalidFile
            strName = strName.Replace(invalid, "")
        Next

        If strName.Length > 128 Then
            strName = strName.Substring(0, 128)
        End If
        Return strName
    End Function
#Region "Mailfolder Overview - new"
    ' digits may not exceed display
    Public Function MessageInfoForBraille(ByVal oMailMessage As MailMessage, ByVal oFolder As MailFolder, ByVal oMailClient As MailClient) As String
        ' Returns an empty string when any argument is missing.
        Dim sLetterFlags As String = ""
        If oMailMessage Is Nothing OrElse oFolder Is Nothing Then Return sLetterFlags
        If oMailClient Is Nothing Then Return sLetterFlags
        Dim ls As clsEmailClientStrings = frmDirectEmailClient.localization
        ' Flag letters are joined without spaces in a fixed order: marked, search result, header
        ' only, read or unread, forwarded, answered, attachments; exactly one of read or unread is
        ' always added.
        If oMailMessage.marked Then sLetterFlags = ls.msg_MarkedLetter
        If oFolder.filterMode Then sLetterFlags = sLetterFlags & ls.msg_SearchResultLetter
        If oMailMessage.headersOnly Then sLetterFlags = sLetterFlags & ls.msg_HeaderOnlyLetter
        If oMailMessage.read Then sLetterFlags = sLetterFlags & ls.msg_ReadLetter Else sLetterFlags = sLetterFlags & ls.msg_UnreadLetter
        If oMailMessage.forwarded Then sLetterFlags = sLetterFlags & ls.msg_ForwardedLetter
        If oMailMessage.replied Then sLetterFlags = sLetterFlags & ls.msg_AnsweredLetter
        If oMailMessage.hasAttachments Then sLetterFlags = sLetterFlags & ls.msg_HasAttachmentsLetter

        Dim acc As Account = oMailClient.accounts.ReturnAccountBasedOnEmailAddress(oMailMessage.sCurrentAccountMailAddress)
        ' In a common folder the account is dropped, so the Drafts and Sent lookups below receive
        ' Nothing as the account.
        If oFolder.type = DirectMailClient.util.FolderType.Common Then acc = Nothing
        Dim clAdr As List(Of clsEmailAddress)

        ' Drafts, Outbox and Sent show the first recipient, and any other folder shows the sender;
        ' the first address's display name is preferred, falling back to the bare address.
        If oFolder Is oMailClient.folders.Drafts(acc) OrElse oFolder Is oMailClient.folders.Outbox Then
            clAdr = DirectMailClient.DecodingAndEncodingHelper.SplitEmailLine(oMailMessage.toField)
        ElseIf oFolder Is oMailClient.folders.Sent(acc) Then
            clAdr = DirectMailClient.DecodingAndEncodingHelper.SplitEmailLine(oMailMessage.toField)
        Else
            clAdr = DirectMailClient.DecodingAndEncodingHelper.SplitEmailLine(oMailMessage.from)
        End If
        Dim Address As String = ""
        If Not clAdr Is Nothing AndAlso clAdr.Count > 0 Then
            Address = IIf(clAdr(0).DisplayName = "", clAdr(0).EmailAddress, clAdr(0).DisplayName)
        End If

        ' Size is in kilobytes with one decimal, so 1536 bytes gives 1.5, followed directly by the
        ' kilobyte symbol with no space.
        MessageInfoForBraille = String.Format("{0} {1} {2} {3} {4} {5}{6}", sLetterFlags, Address, oMailMessage.subject, Pronto.DateTime.Date2Str(oMailMessage.dateMsg), Pronto.DateTime.Time2HMSStr(oMailMessage.dateMsg), (oMailMessage.sizeInBytes / 1024).ToString("0.0"), ls.msg_KiloBytesSymbol)
        ls = Nothing
    End Function
    ''' <summary>
    ''' Builds the same summary as the braille version but with spoken words, each flag followed by
    ''' a space and a space before the kilobyte word.
    ''' </summary>
    Public Function MessageInfoForSpeech(ByVal oMailMessage As MailMessage, ByVal oFolder As MailFolder, ByVal oMailClient As MailClient) As String
        Dim sLetterFlags As String = ""
        If oMailMessage Is Nothing OrElse oFolder Is Nothing Then Return sLetterFlags
        If oMailClient Is Nothing Then Return sLetterFlags
        Dim ls As clsEmailClientStrings = frmDirectEmailClient.localization

        Dim acc As Account = oMailClient.accounts.ReturnAccountBasedOnEmailAddress(oMailMessage.sCurrentAccountMailAddress)
        If oFolder.type = DirectMailClient.util.FolderType.Common Then acc = Nothing
        Dim clAdr As List(Of clsEmailAddress)
        If oFolder Is oMailClient.folders.Drafts(acc) OrElse oFolder Is oMailClient.folders.Outbox Then
            clAdr = DirectMailClient.DecodingAndEncodingHelper.SplitEmailLine(oMailMessage.toField)
        ElseIf oFolder Is oMailClient.folders.Sent(acc) Then
            clAdr = DirectMailClient.DecodingAndEncodingHelper.SplitEmailLine(oMailMessage.toField)
        Else
            clAdr = DirectMailClient.DecodingAndEncodingHelper.SplitEmailLine(oMailMessage.from)
        End If

        If oMailMessage.marked Then sLetterFlags = ls.msg_Marked & " "
        If oFolder.filterMode Then sLetterFlags = sLetterFlags & ls.msg_SearchResult & " "
        If oMailMessage.headersOnly Then sLetterFlags = sLetterFlags & ls.msg_HeaderOnly & " "


        If oMailMessage.read Then sLetterFlags = sLetterFlags & ls.msg_Read & " " Else sLetterFlags = sLetterFlags & ls.msg_Unread & " "
        If oMailMessage.forwarded Then sLetterFlags = sLetterFlags & ls.msg_Forwarded & " "

        If oMailMessage.replied Then
            sLetterFlags = sLetterFlags & ls.msg_Answered & " "
        End If

        If oMailMessage.hasAttachments Then sLetterFlags = sLetterFlags & ls.msg_HasAttachments & " "

        Dim Address As String = ""
        If Not clAdr Is Nothing AndAlso clAdr.Count > 0 Then
            Address = IIf(clAdr(0).DisplayName = "", clAdr(0).EmailAddress, clAdr(0).DisplayName)
        End If


        MessageInfoForSpeech = String.Format("{0}{1} {2} {3} {4} {5} {6}", sLetterFlags, Address, oMailMessage.subject, Pronto.DateTime.Date2Str(oMailMessage.dateMsg), Pronto.DateTime.Time2HMSStr(oMailMessage.dateMsg), (oMailMessage.sizeInBytes / 1024).ToString("0.0"), ls.msg_KiloBytes)
        ls = Nothing
    End Function
#End Region


End Module
