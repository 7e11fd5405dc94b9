Imports DirectMailClient.MailClient
Imports nsoftware.IPWorksSSLCF
Imports Evvelio.Net.Mail

<CLSCompliantAttribute(False)> _
Public Class MailOperation


#Region "Constructors"
    ''' <summary>
    ''' Constructor for mail operation
    ''' </summary>
    ''' <param name="currentOperationMode">Current operation mode as eMailOperationMode</param>
    ''' <param name="subOperation">Sub operation for the email operation</param>
    ''' <param name="currentAccountMailAddress">Current account mail address</param>
    ''' <param name="mail">Mail as MailMessage (There can be Nothing)</param>
    ''' <param name="messagePartID_or_maiboxName2">Message Part ID as Integer (There can be Nothing) or mailbox name</param>
    ''' <param name="mailboxName">MailboxName as String (There can be Nothing)</param>
    Public Sub New(ByVal currentOperationMode As util.eMailOperationMode, ByVal subOperation As Object, _
                   ByVal currentAccountMailAddress As String, ByVal mail As MailMessage, ByVal messagePartID_or_maiboxName2 As String, _
                   ByVal mailboxName As String, Optional ByVal silentOperation As Boolean = False)

        ' No argument is validated; Nothing or empty values are stored as given.
        currentEmailOperationMode = currentOperationMode
        subEmailOperation = subOperation
        sAccountMailAddress = currentAccountMailAddress
        oMailMessage = mail
        sMessagePartID_or_sMailBoxName2 = messagePartID_or_maiboxName2
        sMailBoxName = mailboxName
        bSilentOperation = silentOperation

    End Sub
#End Region

#Region "Attributes"
    Public currentEmailOperationMode As util.eMailOperationMode
    ''' <summary>
    ''' Typed as Object, so any value is stored unchecked and readers must cast it.
    ''' </summary>
    Public subEmailOperation As Object

    Public sAccountMailAddress As String
    Public oMailMessage As MailMessage
    ''' <summary>
    ''' Holds either a message part ID or a second mailbox name, always as a String; which one it is
    ''' depends on the caller.
    ''' </summary>
    Public sMessagePartID_or_sMailBoxName2 As String
    Public sMailBoxName As String
    Public bSilentOperation As Boolean = False
    ''' <summary>
    ''' The constructor never sets this, so every new operation starts with it False.
    ''' </summary>
    Public bProcessingInMA As Boolean = False
#End Region


End Class
