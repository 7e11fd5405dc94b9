Imports System.IO
Imports System.Runtime.InteropServices
Imports Evvelio.Net.Mail
Imports Evvelio.Net.Mail.Imap

''' <summary>
''' What the mail client (011), the mail agent (009) and the e-mail UI (013) share: the operation and
''' error codes that travel on the agent's command line and in its window messages, the window
''' messages themselves, the WM_COPYDATA structures, and small helpers. Where the three parts spell one
''' value differently, each spelling is a name of the same value.
''' </summary>
<CLSCompliant(False)> _
Public Module util

    Public Enum eMailOperationMode
        IMAP = 1
        POP = 2
        SMTP = 3
        LOCAL = 4
        ' Operations the client does itself (013's conversion); they run as LOCAL ones.
        EmailClient = 4
    End Enum

    ''' <summary>011's names, 009's names and 013's names of one operation share its value.</summary>
    Public Enum eIMAPOperations
        LIST_MAILBOXES = 1
        IMAP_LIST_MAILBOX = 1
        ListMailboxesOp = 1
        CheckForNewMessage = 1
        CREATE_DEFAULT_MAILBOXES = 2
        IMAP_CREATE_DEFAULT_FOLDERS = 2
        SetupMailboxesAndfoldersList = 2
        FETCH_FIRST_MESSAGES_INFO = 3
        IMAP_GET_MESSAGES_INFO = 3
        OpenMailboxOp = 3
        SelectMailboxOp = 3
        FETCH_EXISTING_MESSAGES_INFO = 4
        IMAP_REFRESH_MESSAGES_INFO = 4
        UpdateMessagesOp = 4
        FETCH_MORE_MESSAGES_INFO = 5
        MAIL_LIST = 5
        LoadMoreMessagesOp = 5
        FETCH_LAST_MESSAGES_INFO = 6
        FETCH_COMPLETE_ENCODED_MESSAGE = 7
        MAIL_RETRIEVE_FULL = 7
        GetMessageOp = 7
        MAIL_RETRIEVE_MULTIPART = 8
        MAIL_RETRIEVE_PARTID = 9
        IMAP_APPEND = 10
        PostMessageOp = 10
        DELETE_MESSAGE = 11
        IMAP_DELETE = 11
        DeleteMessageOp = 11
        COPY_MESSAGE = 12
        IMAP_COPY_ITEM = 12
        CopyMessageOp = 12
        MOVE_MESSAGE = 13
        IMAP_MOVE_ITEM = 13
        MoveMessageOp = 13
        CREATE_FOLDER = 14
        IMAP_CREATE_FOLDER = 14
        CreateMailboxOp = 14
        RENAME_FOLDER = 15
        IMAP_RENAME_FOLDER = 15
        RenameMailboxOp = 15
        DELETE_FOLDER = 16
        IMAP_DELETE_FOLDER = 16
        DeleteMailboxOp = 16
        SET_MESSAGE_FLAGS = 17
        IMAP_SET_FLAGS_FOR_MESSAGE = 17
    End Enum

    ''' <summary>A local send keeps no copy on the server: the agent moves it to Sent Items.</summary>
    Public Enum eSMTPOperations
        NoCopy = 1
        SEND_LOCAL_MESSAGE = 1
        SEND_IMAP_MESSAGE = 2
    End Enum

    Public Enum eLOCALOperations
        CONVERT_MESSAGES = 1
        ConvertLocalMessagesToNewFormat = 1
        DECODE_MESSAGE = 2
        ENCODE_MESSAGE = 3
        SAVE_ATTACHMENT = 4
        SAVE_ALL_ATTACHMENTS = 5
    End Enum

    ''' <summary>
    ''' Small values, so that one also passes as the agent's exit code; the agent posts the IMAP
    ''' errors as their 500xx numbers.
    ''' </summary>
    Public Enum eMailClientErrors
        NoError = 0
        Success = 0
        UNKNOWN_ERROR = 1
        CANNOT_START_IMAP_OPERATION = 2
        CANNOT_START_POP_OPERATION = 3
        POPconnectionEr = 4
        ReceiveMessageError = 5
        MsgTooBigLineByLineModeSuggested = 6
        ErrorAddingEMessageOnListOfMsgsLeftOnServer = 7
        ErrorSendingMessageInfo = 8
        SendingMessageError = 9
        IMAP_CONNECTION_FAILED = 50006
        IMAP_DISCONNECT_FAILED = 50007
        IMAP_LOGIN_FAILED = 50008
        IMAP_ERROR = 50010
        NOT_ENOUGH_SPACE = 50011
        MESSAGE_LIMIT_EXCEEDED = 50016
        APPEND_FAILED = 50017
        COPY_FAILED = 50018
        MOVE_FAILED = 50019
        DELETE_FAILED = 50020
        FETCHING_FOLDERS_LIST_FAILED = 50021
        FETCHING_FOLDERS_LIST_PARTIALY_RECEIVED = 50022
        FETCHING_MESSAGES_INFO_FAILED = 50023
        FETCHING_MESSAGE_FAILED = 50024
        CREATING_FOLDER_FAILED = 50025
        CREATING_DEFAULT_FOLDERS_FAILED = 50026
        RENAMING_FOLDER_FAILED = 50027
        DELETING_FOLDER_FAILED = 50028
        SETTING_FLAGS_FAILED = 50030
    End Enum

    Public Enum eMessageFormats
        TXT = 0
        HTML = 1
        htmlFormat = 1
        RTF = 2
        RichTextFormat = 2
        MULTIPART = 3
    End Enum

    ''' <summary>Bits of the flag value sent to the agent, together with eIMAPMessageFlags.</summary>
    Public Enum eMessageFlags As Byte
        FLAG_ANSWERED = 4
        FLAG_FORWARDED = 8
    End Enum

    Public Enum eIMAPMessageFlags As Byte
        IMAP_FLAG_FOLLOWUP = 1
        IMAP_FLAG_SEEN = 2
    End Enum

    ''' <summary>A local folder (common to all accounts) or an e-mail account's IMAP folder.</summary>
    Public Enum FolderType
        LOCAL = 0
        iLocal = 0
        LOCAL_FOLDER = 0
        Common = 0
        IMAP_FOLDER = 1
        Imap = 1
        Email = 1
        emailAccount = 1
    End Enum

    Public Enum eUSEROperations
        None = 0
        OpenOrPreviewEmail
        Reply
        ReplyToAll
        ReplyToSender
        Forward
    End Enum

    Public Structure COPYDATASTRUCT
        Public dwData As Integer
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>Folder counts that the agent sends by WM_COPYDATA (dwData 1).</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure IMAPFolderInfoStruct
        Public iMessagesCount As Integer
        Public iRecentMessages As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public sFolderName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public sAccountUID As String
    End Structure

    Public Structure IMAPMessageEntryStruct
        Public iSequenceNumber As Integer
    End Structure

    Public Const WM_COPYDATA As Integer = &H4A

    Public UWM_MA_STARTED As Integer
    Public UWM_MA_EXITED As Integer
    Public UWM_MA_POP_SERVER_CONNECTED As Integer
    Public UWM_MA_POP_DOWNLOAD_PROGRESS As Integer
    Public UWM_MA_POP_DOWNLOAD_COMPLETE As Integer
    Public UWM_MA_POP_ERROR As Integer
    Public UWM_MA_SMTP_SENDING_MESSAGE As Integer
    Public UWM_MA_SMTP_SEND_COMPLETE As Integer
    Public UWM_MA_SMTP_ERROR As Integer
    Public UWM_MA_IMAP_SERVER_CONNECTED As Integer
    Public UWM_MA_IMAP_ERROR As Integer
    Public UWM_MA_LOCAL_ERROR As Integer
    Public UWM_MC_CONVERSION_STARTED As Integer
    Public UWM_MC_CONVERSION_PROGRESS As Integer
    Public UWM_MC_CONVERSION_COMPLETED As Integer
    Public UWM_MC_CONVERSION_ERROR As Integer

    Private Declare Function RegisterWindowMessage Lib "coredll" (ByVal lpString As String) As Integer

    ''' <summary>The same name gives the same message in the client and in the agent.</summary>
    Public Sub RegisterCustomWindowsMessages()
        UWM_MA_STARTED = RegisterWindowMessage("UWM_MA_STARTED")
        UWM_MA_EXITED = RegisterWindowMessage("UWM_MA_EXITED")
        UWM_MA_POP_SERVER_CONNECTED = RegisterWindowMessage("UWM_MA_POP_SERVER_CONNECTED")
        UWM_MA_POP_DOWNLOAD_PROGRESS = RegisterWindowMessage("UWM_MA_POP_DOWNLOAD_PROGRESS")
        UWM_MA_POP_DOWNLOAD_COMPLETE = RegisterWindowMessage("UWM_MA_POP_DOWNLOAD_COMPLETE")
        UWM_MA_POP_ERROR = RegisterWindowMessage("UWM_MA_POP_ERROR")
        UWM_MA_SMTP_SENDING_MESSAGE = RegisterWindowMessage("UWM_MA_SMTP_SENDING_MESSAGE")
        UWM_MA_SMTP_SEND_COMPLETE = RegisterWindowMessage("UWM_MA_SMTP_SEND_COMPLETE")
        UWM_MA_SMTP_ERROR = RegisterWindowMessage("UWM_MA_SMTP_ERROR")
        UWM_MA_IMAP_SERVER_CONNECTED = RegisterWindowMessage("UWM_MA_IMAP_SERVER_CONNECTED")
        UWM_MA_IMAP_ERROR = RegisterWindowMessage("UWM_MA_IMAP_ERROR")
        UWM_MA_LOCAL_ERROR = RegisterWindowMessage("UWM_MA_LOCAL_ERROR")
        UWM_MC_CONVERSION_STARTED = RegisterWindowMessage("UWM_MC_CONVERSION_STARTED")
        UWM_MC_CONVERSION_PROGRESS = RegisterWindowMessage("UWM_MC_CONVERSION_PROGRESS")
        UWM_MC_CONVERSION_COMPLETED = RegisterWindowMessage("UWM_MC_CONVERSION_COMPLETED")
        UWM_MC_CONVERSION_ERROR = RegisterWindowMessage("UWM_MC_CONVERSION_ERROR")
    End Sub

    ''' <summary>
    ''' A device path for starting a program: the start does not map the device's backslash paths as
    ''' file access does where the separator is "/" (Mono on Linux), so they are turned here.
    ''' </summary>
    Public Function DevicePath(ByVal sPath As String) As String
        Return sPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>Largest message the client downloads or sends, in bytes.</summary>
    Public Const MAX_MESSAGE_SIZE As Integer = 10 * 1024 * 1024

    ''' <summary>Characters a file name cannot hold are dropped: "&lt;a/b@c&gt;" gives "ab@c".</summary>
    ''' <summary>Writes an object to a file by XmlSerializer; False (logged) when it can't be written.</summary>
    Public Function SaveXml(ByVal obj As Object, ByVal sPath As String) As Boolean
        Try
            Using fs As Stream = File.Create(sPath)
                Call New Xml.Serialization.XmlSerializer(obj.GetType()).Serialize(fs, obj)
            End Using
            Return True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>The object SaveXml wrote, or Nothing (logged) when it can't be read.</summary>
    Public Function LoadXml(Of T As Class)(ByVal sPath As String) As T
        Try
            Using fs As Stream = File.OpenRead(sPath)
                Return TryCast(New Xml.Serialization.XmlSerializer(GetType(T)).Deserialize(fs), T)
            End Using
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ConvertStringToValidFileName(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In s
            If Array.IndexOf(Path.GetInvalidFileNameChars(), c) < 0 AndAlso "<>:""/\|?*".IndexOf(c) < 0 Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    Public Function IsMessageLimitExceeded(ByVal iSize As Integer) As Boolean
        Return iSize > MAX_MESSAGE_SIZE
    End Function

    ''' <summary>The message is within the limit and twice its size is free on the root's media.</summary>
    Public Function IsMessageDownloadableOrSendable(ByVal iSize As Integer, ByVal sRootDirectory As String) As Boolean
        If IsMessageLimitExceeded(iSize) Then Return False
        Try
            Return New DriveInfo(Path.GetPathRoot(Path.GetFullPath(sRootDirectory))).AvailableFreeSpace > 2L * iSize
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>An RFC 2822 date ("Tue, 15 Dec 2020 10:00:00 +0100 (CET)") in local time.</summary>
    Public Function ParseEmailDateString(ByVal sDate As String) As Date
        If String.IsNullOrEmpty(sDate) Then Return Date.MinValue
        Dim s As String = System.Text.RegularExpressions.Regex.Replace(sDate, "\(.*\)|^\s*[A-Za-z]{3},", "").Trim()
        s = System.Text.RegularExpressions.Regex.Replace(s, "\s+", " ")
        s = System.Text.RegularExpressions.Regex.Replace(s, " ([+-]\d\d)(\d\d)$", " $1:$2")
        s = System.Text.RegularExpressions.Regex.Replace(s, " (GMT|UT|UTC|Z)$", " +00:00")
        Dim d As DateTimeOffset
        If DateTimeOffset.TryParseExact(s, New String() {"d MMM yyyy H:mm:ss zzz", "d MMM yyyy H:mm zzz", "d MMM yyyy H:mm:ss"}, _
                                        Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, d) Then
            Return d.LocalDateTime
        End If
        Return Date.MinValue
    End Function

    ''' <summary>A date as IMAP's SEARCH takes it: "5-Mar-2024".</summary>
    Public Function FormatDateForIMAP(ByVal d As Date) As String
        Return d.ToString("d-MMM-yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function IsValidFolderName(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) OrElse sName.Trim().Length = 0 Then Return False
        Return sName = ConvertStringToValidFileName(sName)
    End Function

    Public Function IsAscii(ByVal s As String) As Boolean
        For Each c As Char In s
            If AscW(c) > 127 Then Return False
        Next
        Return True
    End Function

    Public Function ConvertModifiedUTF7ToUnicode(ByVal s As String) As String
        Return Evvelio.Util.Tools.FromModifiedUTF7(s, Nothing)
    End Function

    Public Function HasInternetConnection() As Boolean
        Return System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
    End Function

    ''' <summary>Server flags of an IMAP message as the client's message fields.</summary>
    Public Sub ProcessMessageFlags(ByVal oFlags As Flags, ByVal oMailMessage As MailMessage)
        oMailMessage.read = (oFlags And Flags.Seen) = Flags.Seen
        oMailMessage.replied = (oFlags And Flags.Answered) = Flags.Answered
        oMailMessage.forwarded = (oFlags And Flags.Forwarded) = Flags.Forwarded
    End Sub

    ''' <summary>The sequence numbers as "1 2 5", the form MessageSequence reads.</summary>
    Public Sub MessageSequenceToFile(ByVal sPath As String, ByVal oSequence As MessageSequence)
        Dim parts As New List(Of String)
        For Each i As Integer In oSequence
            parts.Add(i.ToString())
        Next
        File.WriteAllText(sPath, String.Join(" ", parts.ToArray()))
    End Sub

    Public Function MessageSequenceFromFile(ByVal sPath As String) As MessageSequence
        If Not File.Exists(sPath) Then Return Nothing
        Dim s As String = File.ReadAllText(sPath).Trim()
        If s = "" Then Return New MessageSequence()
        Return New MessageSequence(s)
    End Function

    ''' <summary>
    ''' Reads the envelope of an .eml file: the From address, and every To, CC and BCC address as
    ''' recipients. The BCC header (with its folded lines) is then removed from the file.
    ''' </summary>
    Public Function ReadAddressesAndRemoveBCCFromEmlFile(ByVal sFileName As String, ByVal sDirectory As String, _
                                                         ByRef oFrom As Address, ByRef oTo As AddressCollection) As eMailClientErrors
        Dim sPath As String = Path.Combine(sDirectory, sFileName)
        If Not File.Exists(sPath) Then Return eMailClientErrors.SendingMessageError
        Dim sText As String = File.ReadAllText(sPath, System.Text.Encoding.GetEncoding(28591))
        Dim iEnd As Integer = sText.IndexOf(vbCrLf & vbCrLf)
        If iEnd < 0 Then iEnd = sText.IndexOf(vbLf & vbLf)
        If iEnd < 0 Then iEnd = sText.Length
        Dim lines As String() = sText.Substring(0, iEnd).Replace(vbCr, "").Split(CChar(vbLf))

        Dim kept As New System.Text.StringBuilder
        Dim sName As String = ""
        Dim headers As New Dictionary(Of String, String)
        For Each sLine As String In lines
            If sLine.Length > 0 AndAlso (sLine(0) = " "c OrElse sLine(0) = vbTab) Then
                headers(sName) &= sLine
            Else
                sName = sLine.Split(":"c)(0).Trim().ToUpperInvariant()
                If Not headers.ContainsKey(sName) Then headers(sName) = ""
                headers(sName) &= sLine.Substring(sLine.IndexOf(":"c) + 1)
            End If
            If sName <> "BCC" Then kept.Append(sLine & vbCrLf)
        Next

        oFrom = Nothing
        oTo = New AddressCollection
        For Each sHeader As String In New String() {"FROM", "TO", "CC", "BCC"}
            If Not headers.ContainsKey(sHeader) Then Continue For
            Dim lst As List(Of clsEmailAddress) = DecodingAndEncodingHelper.SplitEmailLine(headers(sHeader))
            If lst Is Nothing Then Continue For
            For Each a As clsEmailAddress In lst
                Dim oAddress As New Address
                oAddress.MailboxName = a.EmailAddress.Substring(0, a.EmailAddress.IndexOf("@"c))
                oAddress.Host = a.EmailAddress.Substring(a.EmailAddress.IndexOf("@"c) + 1)
                If sHeader = "FROM" Then
                    If oFrom Is Nothing Then oFrom = oAddress
                Else
                    oTo.Add(oAddress)
                End If
            Next
        Next
        If oFrom Is Nothing OrElse oTo.Count = 0 Then Return eMailClientErrors.SendingMessageError

        If headers.ContainsKey("BCC") Then
            Dim sRest As String = sText.Substring(iEnd)
            sRest = sRest.Substring(If(sRest.StartsWith(vbCrLf), 2, If(sRest.StartsWith(vbLf), 1, 0)))
            File.WriteAllText(sPath, kept.ToString() & sRest, System.Text.Encoding.GetEncoding(28591))
        End If
        Return eMailClientErrors.Success
    End Function

End Module
