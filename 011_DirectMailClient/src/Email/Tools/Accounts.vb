' Holds mail account configuration as plain public-field objects that XmlSerializer can write and
' read. An Account owns one POP, one IMAP and one SMTP settings object, and Accounts keeps a list
' of Account objects. Each class has a copy constructor that builds new settings objects for the
' three protocols, so editing a copy's nested settings leaves the source's nested objects alone.
' Fields marked XmlIgnore live only in memory and return to their constructor defaults after a
' load. Accounts tracks the default account through the DefaultAccount setter and RemoveAt, raises
' SaveAccounts when the default is set, and filters accounts whose protocol settings are active.
Imports System.Xml.Serialization

Namespace Email.Tools

    <CLSCompliant(False)> Public Class POPSettings
        Public sPOPAddr As String
        Public sPOPPort As String
        Public sPOPUser As String
        Public sPOPPass As String
        Public sPOPSpecialCommands As String
        Public bLeaveReceivedMessagesOnTheServer As Boolean
        Public bActive As Boolean
        Public iPreviewMessagesMaxLines As Integer
        Public ePOPAuthMechanism As nsoftware.IPWorks.PopAuthMechanisms
        ''' <summary>
        ''' POP starts active on port 110 (kept as text) and leaves received messages on the server;
        ''' address, user, password and preview line count stay at Nothing or 0.
        ''' </summary>
        Public Sub New()
            sPOPPort = "110"
            bActive = True
            bLeaveReceivedMessagesOnTheServer = True
        End Sub
        ''' <summary>
        ''' Field-by-field copy. A Nothing source returns early, so the result then has a Nothing
        ''' port and False flags instead of the parameterless defaults.
        ''' </summary>
        Public Sub New(ByVal oPopSettings As POPSettings)
            If oPopSettings Is Nothing Then
                Return
            End If
            With oPopSettings
                Me.sPOPAddr = .sPOPAddr
                Me.sPOPPort = .sPOPPort
                Me.sPOPUser = .sPOPUser
                Me.sPOPPass = .sPOPPass
                Me.sPOPSpecialCommands = .sPOPSpecialCommands
                Me.bLeaveReceivedMessagesOnTheServer = .bLeaveReceivedMessagesOnTheServer
                Me.bActive = .bActive
                Me.iPreviewMessagesMaxLines = .iPreviewMessagesMaxLines
                Me.ePOPAuthMechanism = .ePOPAuthMechanism
            End With
        End Sub
    End Class

    <CLSCompliant(False)> Public Class IMAPSettings
        Public sIMAPAddr As String
        Public sIMAPPort As String
        Public sIMAPUser As String
        Public sIMAPPass As String
        Public sIMAPSpecialCommands As String

        Public bLeaveReceivedMessagesOnTheServer As Boolean
        Public bActive As Boolean
        Public iPreviewMessagesMaxLines As Integer
        Public sUserSelectedInboxFolder As String
        Public sUserSelectedTrashFolder As String
        Public sUserSelectedSentFolder As String
        Public sUserSelectedDraftsFolder As String
        ''' <summary>
        ''' Not written to XML, so after a load this is False whatever it held when saved.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public bUseLocalFolders As Boolean
        Public bUseSSL As Boolean

        ''' <summary>
        ''' Case-sensitive suffix test: "Inbox_IMAP" gives True, while "Inbox_imap" and "Inbox" give
        ''' False. FolderName must not be Nothing, because EndsWith is called on it directly.
        ''' </summary>
        Public Shared Function IsLocalFolder(ByVal FolderName As String) As Boolean
            If FolderName.EndsWith("_IMAP") Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Unlike POP and SMTP, IMAP starts inactive, on port 143 without SSL, and the folder names
        ''' start as empty strings rather than Nothing.
        ''' </summary>
        Public Sub New()
            sIMAPPort = "143"
            bActive = False
            bUseSSL = False
            sUserSelectedInboxFolder = ""
            sUserSelectedDraftsFolder = ""
            sUserSelectedSentFolder = ""
            sUserSelectedTrashFolder = ""
            bUseLocalFolders = False
        End Sub

        ''' <summary>
        ''' Same copy rule as POPSettings: a Nothing source leaves every field at its type default,
        ''' including Nothing folder names.
        ''' </summary>
        Public Sub New(ByVal oIMAPSettings As IMAPSettings)
            If oIMAPSettings Is Nothing Then
                Return
            End If
            Dim oIMAP As IMAPSettings = oIMAPSettings
            With oIMAP
                Me.sIMAPAddr = .sIMAPAddr
                Me.sIMAPPort = .sIMAPPort
                Me.sIMAPUser = .sIMAPUser
                Me.sIMAPPass = .sIMAPPass
                Me.sIMAPSpecialCommands = .sIMAPSpecialCommands
                Me.bLeaveReceivedMessagesOnTheServer = .bLeaveReceivedMessagesOnTheServer
                Me.bActive = .bActive
                Me.iPreviewMessagesMaxLines = .iPreviewMessagesMaxLines
                Me.sUserSelectedInboxFolder = .sUserSelectedInboxFolder
                Me.sUserSelectedDraftsFolder = .sUserSelectedDraftsFolder
                Me.sUserSelectedSentFolder = .sUserSelectedSentFolder
                Me.sUserSelectedTrashFolder = .sUserSelectedTrashFolder
                Me.bUseLocalFolders = .bUseLocalFolders
                Me.bUseSSL = .bUseSSL
            End With
            oIMAP = Nothing
        End Sub
    End Class

    <CLSCompliant(False)> Public Class SMTPSettings
        Public sSMTPAddr As String
        Public sSMTPPort As String
        Public sSMTPUser As String
        Public sSMTPPass As String
        Public bDifferentUserAndPasswordForSMTP As Boolean
        Public sSMTPSpecialCommands As String
        Public bActive As Boolean
        Public bUseSSL As Boolean

        ''' <summary>
        ''' SMTP starts active on port 25 without SSL, with empty special commands; address, user
        ''' and password stay Nothing.
        ''' </summary>
        Public Sub New()
            bActive = True
            bDifferentUserAndPasswordForSMTP = False
            sSMTPPort = "25"
            sSMTPSpecialCommands = ""
            bUseSSL = False
        End Sub

        ''' <summary>
        ''' A Nothing source returns early, so the copy is then inactive with a Nothing port.
        ''' </summary>
        Public Sub New(ByVal oSMTPSettings As SMTPSettings)
            If oSMTPSettings Is Nothing Then
                Return
            End If
            Dim oSMTP As SMTPSettings = oSMTPSettings
            With oSMTP
                Me.sSMTPAddr = .sSMTPAddr
                Me.sSMTPPort = .sSMTPPort
                Me.sSMTPUser = .sSMTPUser
                Me.sSMTPPass = .sSMTPPass
                Me.bDifferentUserAndPasswordForSMTP = .bDifferentUserAndPasswordForSMTP
                Me.sSMTPSpecialCommands = .sSMTPSpecialCommands
                Me.bActive = .bActive
                Me.bUseSSL = .bUseSSL
            End With
            oSMTP = Nothing
        End Sub

    End Class

    <CLSCompliant(False)> Public Class Account
        Public sYourName As String
        Public sEmailAddress As String
        Public sAccountName As String
        Public sAccountUID As String
        Public bDefaultAccount As Boolean
        ''' <summary>
        ''' bTouched, the three display words and the tick count are not serialized. XmlSerializer
        ''' runs the parameterless constructor, so after a load these hold False, empty strings and
        ''' 0 until the caller sets them.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public bTouched As Boolean
        <Xml.Serialization.XmlIgnore()> _
        Public sDefaultWord As String
        <Xml.Serialization.XmlIgnore()> _
        Public sPOPWord As String
        <Xml.Serialization.XmlIgnore()> _
        Public sIMAPWord As String
        <Xml.Serialization.XmlIgnore()> _
            Public iTickCount As Integer

        Public oPOPSettings As POPSettings
        Public oIMAPSettings As IMAPSettings
        Public oSMTPSettings As SMTPSettings

        ''' <summary>
        ''' Polling interval in minutes; both the parameterless and the name constructors set 10.
        ''' </summary>
        Public iCheckForNewMessagesMinutesInterval As Integer
        Public bCheckForNewMessages As Boolean

        ''' <summary>
        ''' Also the constructor XmlSerializer uses. sAccountUID stays empty here; a loaded account
        ''' takes its UID from the XML, and only the name constructor generates a new one.
        ''' </summary>
        Public Sub New()
            Me.sYourName = ""
            Me.sEmailAddress = ""
            Me.sAccountName = ""
            Me.bDefaultAccount = False
            Me.sDefaultWord = ""
            Me.sPOPWord = ""
            Me.sIMAPWord = ""
            Me.sAccountUID = ""
            Me.iTickCount = 0
            Me.oPOPSettings = New POPSettings
            Me.oIMAPSettings = New IMAPSettings
            Me.oSMTPSettings = New SMTPSettings
            Me.bCheckForNewMessages = True
            Me.bTouched = False
            Me.iCheckForNewMessagesMinutesInterval = 10
        End Sub

        ''' <summary>
        ''' Generates a 32-hex-digit GUID without hyphens (format "N") as the UID. bTouched is not
        ''' assigned here, so it keeps False.
        ''' </summary>
        Public Sub New(ByVal sName As String)
            Me.sYourName = ""
            Me.sEmailAddress = ""
            Me.sAccountName = sName
            Me.bDefaultAccount = False
            Me.sDefaultWord = ""
            Me.sPOPWord = ""
            Me.sIMAPWord = ""
            Me.iTickCount = 0
            Me.sAccountUID = System.Guid.NewGuid.ToString("N")
            Me.oPOPSettings = New POPSettings
            Me.oIMAPSettings = New IMAPSettings
            Me.oSMTPSettings = New SMTPSettings
            Me.bCheckForNewMessages = True
            Me.iCheckForNewMessagesMinutesInterval = 10
        End Sub

        ''' <summary>
        ''' The copy keeps the same sAccountUID as the source, so both match the same UID lookup. A
        ''' Nothing nested settings object in the source becomes a new object with type-default
        ''' fields, not Nothing.
        ''' </summary>
        Public Sub New(ByVal oAccount As Account)
            If oAccount Is Nothing Then
                Return
            End If

            Me.sYourName = oAccount.sYourName
            Me.sEmailAddress = oAccount.sEmailAddress
            Me.sAccountName = oAccount.sAccountName
            Me.sAccountUID = oAccount.sAccountUID
            Me.bDefaultAccount = oAccount.bDefaultAccount
            Me.sDefaultWord = oAccount.sDefaultWord
            Me.sPOPWord = oAccount.sPOPWord
            Me.sIMAPWord = oAccount.sIMAPWord
            Me.iTickCount = oAccount.iTickCount

            Me.oPOPSettings = New POPSettings(oAccount.oPOPSettings)
            Me.oIMAPSettings = New IMAPSettings(oAccount.oIMAPSettings)
            Me.oSMTPSettings = New SMTPSettings(oAccount.oSMTPSettings)

            Me.bCheckForNewMessages = oAccount.bCheckForNewMessages
            Me.iCheckForNewMessagesMinutesInterval = oAccount.iCheckForNewMessagesMinutesInterval
            Me.bTouched = oAccount.bTouched
        End Sub

        ''' <summary>
        ''' Builds the display label as the name, then sDefaultWord when this is the default, then
        ''' sIMAPWord if an IMAP address is set, otherwise sPOPWord if a POP address is set.
        ''' Example: name "Work", default, IMAP address set, words " (default)" and " [IMAP]" give
        ''' "Work (default) [IMAP]". Both nested settings objects must be non-Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s As String = Me.sAccountName
            If Me.bDefaultAccount Then
                s = Me.sAccountName & Me.sDefaultWord
            End If
            If Not String.IsNullOrEmpty(Me.oIMAPSettings.sIMAPAddr) Then
                s &= Me.sIMAPWord
            ElseIf Not String.IsNullOrEmpty(Me.oPOPSettings.sPOPAddr) Then
                s &= Me.sPOPWord
            Else
                'leave only account name
            End If
            Return s
        End Function

        Public Function YourNameAndAddress() As String
            ' Puts the display name in double quotes and the address in angle brackets, the
            ' mailbox form used in mail headers. Quotes inside the name are not escaped.
            Return String.Format("""{0}"" <{1}>", Me.sYourName, Me.sEmailAddress)
        End Function

    End Class

    <CLSCompliant(False)> Public Class SortAccountByNameComparer
        Implements IComparer(Of Account)

        ''' <summary>
        ''' Puts Nothing after any account and treats equal names as equal. Otherwise a default
        ''' account comes before a non-default one, and the rest sort by String.CompareTo. Example:
        ''' a default "Zeta" sorts before "Alpha". x.sAccountName must not be Nothing.
        ''' </summary>
        Public Function Compare(ByVal x As Account, ByVal y As Account) As Integer Implements IComparer(Of Account).Compare
            If x Is Nothing Then Return 1
            If y Is Nothing Then Return -1
            If x.sAccountName.Equals(y.sAccountName) Then Return 0
            If x.bDefaultAccount Then Return -1
            If y.bDefaultAccount Then Return 1

            Return x.sAccountName.CompareTo(y.sAccountName)
        End Function

    End Class

    <CLSCompliant(False)> Public Class Accounts
        ''' <summary>
        ''' The only store of accounts. Items hands out this same list, so additions made through it
        ''' are neither sorted nor checked for the default flag.
        ''' </summary>
        Private oAccs As List(Of Account)
        ''' <summary>
        ''' Raised only by the DefaultAccount setter, after it moves the flag.
        ''' </summary>
        Public Event SaveAccounts()

        ''' <summary>
        ''' The getter returns the first flagged account in list order, or Nothing when the list is
        ''' empty or none is flagged.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Public Property DefaultAccount() As Account
            Get
                If oAccs.Count < 1 Then Return Nothing
                For Each o As Account In oAccs
                    If o.bDefaultAccount Then Return o
                Next
                Return Nothing
            End Get
            Set(ByVal value As Account)
                ' The match is by reference (Is), not by UID. A value that is not in the list,
                ' including a copy made with the copy constructor, changes nothing and raises no
                ' event.
                For Each o As Account In oAccs
                    If value Is o Then
                        ' All flags are cleared before the chosen one is set, so after the setter
                        ' only that account is flagged.
                        ClearDefaultAccountFlag()
                        o.bDefaultAccount = True
                        RaiseEvent SaveAccounts()
                    End If
                Next
            End Set
        End Property

        Private Sub ClearDefaultAccountFlag()
            For Each o As Account In oAccs
                o.bDefaultAccount = False
            Next
        End Sub

        Public ReadOnly Property Items() As List(Of Account)
            Get
                Return oAccs
            End Get
        End Property

        ''' <summary>
        ''' Default property, so callers can write accs(i). Get returns Nothing for an out-of-range
        ''' index instead of throwing, while Set uses the List indexer directly and throws for one.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As Account
            Get
                If index < 0 OrElse index >= oAccs.Count Then Return Nothing
                Return oAccs(index)
            End Get
            Set(ByVal value As Account)
                oAccs(index) = value
                ' The whole list is re-sorted after the write, so the account just stored may move
                ' to another index. Find it again by UID rather than by the index used.
                oAccs.Sort(New SortAccountByNameComparer)
            End Set
        End Property

        Public Function ReturnAccountBasedOnAccountUID(ByVal sAccountUID As String) As Account
            ' A Nothing or empty argument returns Nothing before the search, so accounts with an
            ' empty UID (made by the parameterless constructor) cannot be found this way.
            If String.IsNullOrEmpty(sAccountUID) Then Return Nothing
            If oAccs.Count > 0 Then
                For Each o As Account In oAccs
                    If o.sAccountUID = sAccountUID Then Return o
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Linear search that returns the first match in list order, so with duplicate addresses
        ''' the earliest account wins.
        ''' </summary>
        Public Function ReturnAccountBasedOnEmailAddress(ByVal sAccountEmailAddress As String) As Account
            If String.IsNullOrEmpty(sAccountEmailAddress) Then Return Nothing
            If oAccs.Count > 0 Then
                For Each o As Account In oAccs
                    If o.sEmailAddress = sAccountEmailAddress Then Return o
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The list is new, but it holds the same Account objects, so edits to its items change the
        ''' stored accounts.
        ''' </summary>
        Public Function ActiveAccountsForSending() As List(Of Account)
            Dim list As New List(Of Account)
            For Each o As Account In Me.Items
                If o.oSMTPSettings.bActive Then
                    list.Add(o)
                End If
            Next
            Return list
        End Function

        ''' <summary>
        ''' Stops at the first account with SMTP active; an empty collection gives False.
        ''' </summary>
        Public Function IsThereAtLeastOneActiveAccountForSending() As Boolean
            For Each o As Account In Me.Items
                If o.oSMTPSettings.bActive Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Because POP defaults to active, a newly created account appears here unless its POP
        ''' settings are turned off.
        ''' </summary>
        Public Function ActivePOPAccountsForReceiving() As List(Of Account)
            Dim list As New List(Of Account)
            For Each o As Account In Me.Items
                If o.oPOPSettings.bActive Then
                    list.Add(o)
                End If
            Next
            Return list
        End Function

        Public Function IsThereAtLeastOneActivePopAccount() As Boolean
            For Each o As Account In Me.Items
                If o.oPOPSettings.bActive Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Because IMAP defaults to inactive, a new account appears here only once bActive is set
        ''' on its IMAP settings.
        ''' </summary>
        Public Function ActiveIMAPAccounts() As List(Of Account)
            Dim list As New List(Of Account)
            For Each o As Account In Me.Items
                If o.oIMAPSettings.bActive Then
                    list.Add(o)
                End If
            Next
            Return list
        End Function

        Public Function IsThereAtLeastOneActiveIMAPAccount() As Boolean
            For Each o As Account In Me.Items
                If o.oIMAPSettings.bActive Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' An out-of-range index is ignored. After a removal, if no remaining account is flagged,
        ''' the first one becomes default: removing the default A from [A, B, C] makes B default. No
        ''' SaveAccounts event is raised here.
        ''' </summary>
        Public Sub RemoveAt(ByVal nIndex As Integer)
            If nIndex >= 0 AndAlso nIndex < Me.oAccs.Count Then
                Me.oAccs.RemoveAt(nIndex)
                If oAccs.Count < 1 Then Return
                For Each o As Account In Me.oAccs
                    If o.bDefaultAccount Then
                        Return
                    End If
                Next
                oAccs(0).bDefaultAccount = True
            End If
        End Sub

        ''' <summary>
        ''' Leaves no default account and raises no event.
        ''' </summary>
        Public Sub Clear()
            oAccs.Clear()
        End Sub

        Public Sub Dump()
            Dim oAccount As Account
            For nIndex As Integer = 0 To Me.oAccs.Count - 1
                oAccount = Me.oAccs(nIndex)
            Next
        End Sub

        ''' <summary>
        ''' Every member uses oAccs without a Nothing check, so this list must exist before any
        ''' other call.
        ''' </summary>
        Public Sub New()
            oAccs = New List(Of Account)
        End Sub

    End Class

End Namespace
