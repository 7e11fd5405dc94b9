Imports DirectMailClient
Imports Microsoft.WindowsCE.Forms

''' <summary>
''' What every worker of the agent has: the client window it answers (clWnd), the account it works
''' for (read from the accounts file the client keeps), and the writing end of the queue "maP2PDQ" on
''' which it hands messages to the client.
''' </summary>
<CLSCompliant(False)> Public MustInherit Class Client

    ''' <summary>The modes as the client numbers them on the command line.</summary>
    Public Enum MailOperationMode
        IMAP = util.eMailOperationMode.IMAP
        POP = util.eMailOperationMode.POP
        SMTP = util.eMailOperationMode.SMTP
        LOCAL = util.eMailOperationMode.LOCAL
    End Enum

    Protected ReadOnly mode As MailOperationMode
    Protected ReadOnly clientWnd As IntPtr
    Protected ReadOnly sAccountsData As String = Pronto.Strings.Pathes.User & "\EmailAccountsDataAndSettings.xml"
    Protected oSettings As Email.Tools.Settings
    Protected oAcc As Email.Tools.Account
    Protected oEmailMessage As MailMessage
    Protected ReadOnly omaP2PQueue As OpenNETCF.WindowsCE.Messaging.P2PMessageQueue

    Public Sub New(ByVal eMode As MailOperationMode, ByVal clWnd As IntPtr)
        mode = eMode
        clientWnd = clWnd
        omaP2PQueue = New OpenNETCF.WindowsCE.Messaging.P2PMessageQueue(False, "maP2PDQ", 131072, 1)
    End Sub

    Public MustOverride Sub Work()
    Public MustOverride Function SetAccount(ByVal sAccountEmalAddress As String) As Boolean
    Public MustOverride Function SetAdditionalParameters(ByVal param1 As String, ByVal param2 As String, ByVal param3 As String, ByVal param4 As String) As Boolean

    ''' <summary>Waits (at most 10 s) until the client has read what was queued for it.</summary>
    Public Sub WaitUntilQueueIsRead()
        Dim until As Date = Now.AddSeconds(10)
        While omaP2PQueue.MessagesInQueueNow > 0 AndAlso Now < until
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Protected Shared Sub PostMessage(ByVal m As Message)
        MessageWindow.PostMessage(m)
    End Sub
End Class
