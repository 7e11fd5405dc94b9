' Builds the email client's main window: one menu tree under a top-level "Menu" entry, a folder
' list box, a read-only text box, a caption label and a 300 ms timer, all placed at fixed pixel
' positions in a 287 by 178 client area that scales with screen DPI. InitializeComponent creates
' every object first, then nests the submenus and sets their captions, then adds the three
' controls between SuspendLayout and ResumeLayout. The fields after the designer region hold the
' state of open emails and of a message waiting to be saved.
Imports DirectMailClient.util
Imports Pronto.Skin
Imports Pronto.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.CLSCompliant(False)> _
Partial Public Class frmDirectEmailClient
    Inherits System.Windows.Forms.Form

#Region " Windows CE Form Designer generated code "

    ''' <summary>
    ''' The base call runs whether or not disposing is True, so it must stay outside the If.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components stays Nothing unless a container is assigned to it, so this check keeps
        ' Dispose from throwing.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' The only top-level entry is the "Menu" item, and every command is nested under it. The order
    ''' of the MenuItems.Add calls sets the order in which items are shown.
    ''' </summary>
    Private mmDEC As System.Windows.Forms.MainMenu
    ''' <summary>
    ''' Its six submenus appear in the order File, Edit, Actions, Tools, Email Navigation, Email,
    ''' which is the order of the MenuItems.Add calls on it.
    ''' </summary>
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The list box sits at y 49 and is 101 pixels tall, so it ends at y 150. That leaves a 2 pixel
    ''' gap above txtEmailMessages at y 152, and it starts just below lblMailFolders, which covers y
    ''' 32 to 48.
    ''' </summary>
    Friend WithEvents lstFolders As System.Windows.Forms.ListBox
    Friend WithEvents miFile As System.Windows.Forms.MenuItem
    Friend WithEvents miNew As System.Windows.Forms.MenuItem
    Friend WithEvents miNewEmail As System.Windows.Forms.MenuItem
    Friend WithEvents miNewFolder As System.Windows.Forms.MenuItem
    Friend WithEvents miOpen As System.Windows.Forms.MenuItem
    Friend WithEvents miFolderRename As System.Windows.Forms.MenuItem
    Friend WithEvents miEdit As System.Windows.Forms.MenuItem
    Friend WithEvents miCopyMessage As System.Windows.Forms.MenuItem
    Friend WithEvents miMoveMessage As System.Windows.Forms.MenuItem
    Friend WithEvents miDelete As System.Windows.Forms.MenuItem
    Friend WithEvents miActions As System.Windows.Forms.MenuItem
    Friend WithEvents miReceive As System.Windows.Forms.MenuItem
    Friend WithEvents miTools As System.Windows.Forms.MenuItem
    Friend WithEvents miAccounts As System.Windows.Forms.MenuItem
    Friend WithEvents miNumberOfMessages As System.Windows.Forms.MenuItem
    Friend WithEvents miEmailNavigation As System.Windows.Forms.MenuItem
    Friend WithEvents miNextEmail As System.Windows.Forms.MenuItem
    Friend WithEvents miPreviousEmail As System.Windows.Forms.MenuItem
    Friend WithEvents miFirstEmail As System.Windows.Forms.MenuItem
    Friend WithEvents miLastEmail As System.Windows.Forms.MenuItem
    Friend WithEvents miMail As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The Email submenu lists New email, Header, Send, Send later, Close, Reply, Reply_to_all,
    ''' Reply_only_to_sender, Forward and Save a copy to file, in that order.
    ''' </summary>
    Friend WithEvents mi_email_Header As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_ReplyToAll As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_Forward As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_ReplyOnlyToSender As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_CloseEmail As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_Send As System.Windows.Forms.MenuItem
    Friend WithEvents miSelectAll As System.Windows.Forms.MenuItem
    Friend WithEvents miSelectUnselectCurrentItem As System.Windows.Forms.MenuItem
    Friend WithEvents miSelectionReverse As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_Reply As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The text box is read-only and 23 pixels tall at y 152, so its bottom edge at y 175 fits
    ''' inside the 178 pixel client height. Growing it would push it past the visible area, and
    ''' AutoScroll would then add a scroll bar.
    ''' </summary>
    Friend WithEvents txtEmailMessages As Pronto.Controls.TextBox
    ''' <summary>
    ''' Under Actions, the IMAP, POP and SMTP submenus hold the reload, receive and send-all
    ''' commands.
    ''' </summary>
    Friend WithEvents miIMAP As System.Windows.Forms.MenuItem
    Friend WithEvents miReloadFoldersListForCurrentAccount As System.Windows.Forms.MenuItem
    Friend WithEvents miReloadMessagesInfoForSelectedFolder As System.Windows.Forms.MenuItem
    Friend WithEvents lblMailFolders As System.Windows.Forms.Label
    Friend WithEvents miPOP As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Ticks every 300 ms once enabled. A Windows Forms timer starts disabled and raises Tick on
    ''' the UI thread.
    ''' </summary>
    Friend WithEvents tOperation As System.Windows.Forms.Timer
    Friend WithEvents miSMTP As System.Windows.Forms.MenuItem
    Friend WithEvents miSendAllMessages As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_Send_Later As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_Save_A_Copy_To_File As System.Windows.Forms.MenuItem
    Friend WithEvents mi_convertOldMessages As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Switch to holds exactly two items, Inbox and Outbox.
    ''' </summary>
    Friend WithEvents miSwitchTo As System.Windows.Forms.MenuItem
    Friend WithEvents miInbox As System.Windows.Forms.MenuItem
    Friend WithEvents miOutbox As System.Windows.Forms.MenuItem
    Friend WithEvents miDeleteCompletely As System.Windows.Forms.MenuItem
    Friend WithEvents mi_email_New As System.Windows.Forms.MenuItem
    Friend WithEvents miSearch As System.Windows.Forms.MenuItem
    Friend WithEvents miEmailActions As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' These reply and forward items sit under Actions &gt; Email and repeat the mi_email_ items in
    ''' the Email menu, so a change to one set usually needs the same change in the other.
    ''' </summary>
    Friend WithEvents miReply As System.Windows.Forms.MenuItem
    Friend WithEvents miReplyToAll As System.Windows.Forms.MenuItem
    Friend WithEvents miReplyOnlyToSender As System.Windows.Forms.MenuItem
    Friend WithEvents miForward As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.mmDEC = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.miFile = New System.Windows.Forms.MenuItem
        Me.miNew = New System.Windows.Forms.MenuItem
        Me.miNewEmail = New System.Windows.Forms.MenuItem
        Me.miNewFolder = New System.Windows.Forms.MenuItem
        Me.miOpen = New System.Windows.Forms.MenuItem
        Me.miFolderRename = New System.Windows.Forms.MenuItem
        Me.miEdit = New System.Windows.Forms.MenuItem
        Me.miCopyMessage = New System.Windows.Forms.MenuItem
        Me.miMoveMessage = New System.Windows.Forms.MenuItem
        Me.miDelete = New System.Windows.Forms.MenuItem
        Me.miDeleteCompletely = New System.Windows.Forms.MenuItem
        Me.miSelectAll = New System.Windows.Forms.MenuItem
        Me.miSelectUnselectCurrentItem = New System.Windows.Forms.MenuItem
        Me.miSelectionReverse = New System.Windows.Forms.MenuItem
        Me.miSearch = New System.Windows.Forms.MenuItem
        Me.miActions = New System.Windows.Forms.MenuItem
        Me.miIMAP = New System.Windows.Forms.MenuItem
        Me.miReloadFoldersListForCurrentAccount = New System.Windows.Forms.MenuItem
        Me.miReloadMessagesInfoForSelectedFolder = New System.Windows.Forms.MenuItem
        Me.miPOP = New System.Windows.Forms.MenuItem
        Me.miReceive = New System.Windows.Forms.MenuItem
        Me.miSMTP = New System.Windows.Forms.MenuItem
        Me.miSendAllMessages = New System.Windows.Forms.MenuItem
        Me.miSwitchTo = New System.Windows.Forms.MenuItem
        Me.miInbox = New System.Windows.Forms.MenuItem
        Me.miOutbox = New System.Windows.Forms.MenuItem
        Me.miTools = New System.Windows.Forms.MenuItem
        Me.miAccounts = New System.Windows.Forms.MenuItem
        Me.miNumberOfMessages = New System.Windows.Forms.MenuItem
        Me.mi_convertOldMessages = New System.Windows.Forms.MenuItem
        Me.miEmailNavigation = New System.Windows.Forms.MenuItem
        Me.miNextEmail = New System.Windows.Forms.MenuItem
        Me.miPreviousEmail = New System.Windows.Forms.MenuItem
        Me.miFirstEmail = New System.Windows.Forms.MenuItem
        Me.miLastEmail = New System.Windows.Forms.MenuItem
        Me.miMail = New System.Windows.Forms.MenuItem
        Me.mi_email_New = New System.Windows.Forms.MenuItem
        Me.mi_email_Header = New System.Windows.Forms.MenuItem
        Me.mi_email_Send = New System.Windows.Forms.MenuItem
        Me.mi_email_Send_Later = New System.Windows.Forms.MenuItem
        Me.mi_email_CloseEmail = New System.Windows.Forms.MenuItem
        Me.mi_email_Reply = New System.Windows.Forms.MenuItem
        Me.mi_email_ReplyToAll = New System.Windows.Forms.MenuItem
        Me.mi_email_ReplyOnlyToSender = New System.Windows.Forms.MenuItem
        Me.mi_email_Forward = New System.Windows.Forms.MenuItem
        Me.mi_email_Save_A_Copy_To_File = New System.Windows.Forms.MenuItem
        Me.lstFolders = New System.Windows.Forms.ListBox
        Me.txtEmailMessages = New Pronto.Controls.TextBox
        Me.lblMailFolders = New System.Windows.Forms.Label
        Me.tOperation = New System.Windows.Forms.Timer
        Me.miEmailActions = New System.Windows.Forms.MenuItem
        Me.miReply = New System.Windows.Forms.MenuItem
        Me.miReplyToAll = New System.Windows.Forms.MenuItem
        Me.miReplyOnlyToSender = New System.Windows.Forms.MenuItem
        Me.miForward = New System.Windows.Forms.MenuItem
        Me.SuspendLayout()
        '
        'mmDEC
        '
        Me.mmDEC.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.MenuItems.Add(Me.miFile)
        Me.MenuItem1.MenuItems.Add(Me.miEdit)
        Me.MenuItem1.MenuItems.Add(Me.miActions)
        Me.MenuItem1.MenuItems.Add(Me.miTools)
        Me.MenuItem1.MenuItems.Add(Me.miEmailNavigation)
        Me.MenuItem1.MenuItems.Add(Me.miMail)
        Me.MenuItem1.Text = "Menu"
        '
        'miFile
        '
        Me.miFile.MenuItems.Add(Me.miNew)
        Me.miFile.MenuItems.Add(Me.miOpen)
        Me.miFile.MenuItems.Add(Me.miFolderRename)
        Me.miFile.Text = "File"
        '
        'miNew
        '
        Me.miNew.MenuItems.Add(Me.miNewEmail)
        Me.miNew.MenuItems.Add(Me.miNewFolder)
        Me.miNew.Text = "New"
        '
        'miNewEmail
        '
        Me.miNewEmail.Text = "Email..."
        '
        'miNewFolder
        '
        Me.miNewFolder.Text = "Folder..."
        '
        'miOpen
        '
        Me.miOpen.Text = "Open"
        '
        'miFolderRename
        '
        Me.miFolderRename.Text = "Folder rename..."
        '
        'miEdit
        '
        Me.miEdit.MenuItems.Add(Me.miCopyMessage)
        Me.miEdit.MenuItems.Add(Me.miMoveMessage)
        Me.miEdit.MenuItems.Add(Me.miDelete)
        Me.miEdit.MenuItems.Add(Me.miDeleteCompletely)
        Me.miEdit.MenuItems.Add(Me.miSelectAll)
        Me.miEdit.MenuItems.Add(Me.miSelectUnselectCurrentItem)
        Me.miEdit.MenuItems.Add(Me.miSelectionReverse)
        Me.miEdit.MenuItems.Add(Me.miSearch)
        Me.miEdit.Text = "Edit"
        '
        'miCopyMessage
        '
        Me.miCopyMessage.Text = "Copy message..."
        '
        'miMoveMessage
        '
        Me.miMoveMessage.Text = "Move message..."
        '
        'miDelete
        '
        Me.miDelete.Text = "Delete"
        '
        'miDeleteCompletely
        '
        Me.miDeleteCompletely.Text = "Delete completely"
        '
        'miSelectAll
        '
        Me.miSelectAll.Text = "Select all"
        '
        'miSelectUnselectCurrentItem
        '
        Me.miSelectUnselectCurrentItem.Text = "Select/unselect current item"
        '
        'miSelectionReverse
        '
        Me.miSelectionReverse.Text = "Selection reverse"
        '
        'miSearch
        '
        Me.miSearch.Text = "Search..."
        '
        'miActions
        '
        Me.miActions.MenuItems.Add(Me.miIMAP)
        Me.miActions.MenuItems.Add(Me.miPOP)
        Me.miActions.MenuItems.Add(Me.miSMTP)
        Me.miActions.MenuItems.Add(Me.miSwitchTo)
        Me.miActions.MenuItems.Add(Me.miEmailActions)
        Me.miActions.Text = "Actions"
        '
        'miIMAP
        '
        Me.miIMAP.MenuItems.Add(Me.miReloadFoldersListForCurrentAccount)
        Me.miIMAP.MenuItems.Add(Me.miReloadMessagesInfoForSelectedFolder)
        Me.miIMAP.Text = "IMAP"
        '
        'miReloadFoldersListForCurrentAccount
        '
        Me.miReloadFoldersListForCurrentAccount.Text = "Reload folders list for current account"
        '
        'miReloadMessagesInfoForSelectedFolder
        '
        Me.miReloadMessagesInfoForSelectedFolder.Text = "Reload messages info for the selected folder"
        '
        'miPOP
        '
        Me.miPOP.MenuItems.Add(Me.miReceive)
        Me.miPOP.Text = "POP"
        '
        'miReceive
        '
        Me.miReceive.Text = "Receive messages"
        '
        'miSMTP
        '
        Me.miSMTP.MenuItems.Add(Me.miSendAllMessages)
        Me.miSMTP.Text = "SMTP"
        '
        'miSendAllMessages
        '
        Me.miSendAllMessages.Text = "Send all messages"
        '
        'miSwitchTo
        '
        Me.miSwitchTo.MenuItems.Add(Me.miInbox)
        Me.miSwitchTo.MenuItems.Add(Me.miOutbox)
        Me.miSwitchTo.Text = "Switch to"
        '
        'miInbox
        '
        Me.miInbox.Text = "Inbox"
        '
        'miOutbox
        '
        Me.miOutbox.Text = "Outbox"
        '
        'miTools
        '
        Me.miTools.MenuItems.Add(Me.miAccounts)
        Me.miTools.MenuItems.Add(Me.miNumberOfMessages)
        Me.miTools.MenuItems.Add(Me.mi_convertOldMessages)
        Me.miTools.Text = "Tools"
        '
        'miAccounts
        '
        Me.miAccounts.Text = "Accounts..."
        '
        'miNumberOfMessages
        '
        Me.miNumberOfMessages.Text = "Number of messges"
        '
        'mi_convertOldMessages
        '
        Me.mi_convertOldMessages.Text = "Convert old messages"
        '
        'miEmailNavigation
        '
        Me.miEmailNavigation.MenuItems.Add(Me.miNextEmail)
        Me.miEmailNavigation.MenuItems.Add(Me.miPreviousEmail)
        Me.miEmailNavigation.MenuItems.Add(Me.miFirstEmail)
        Me.miEmailNavigation.MenuItems.Add(Me.miLastEmail)
        Me.miEmailNavigation.Text = "Email Navigation"
        '
        'miNextEmail
        '
        Me.miNextEmail.Text = "Next Email"
        '
        'miPreviousEmail
        '
        Me.miPreviousEmail.Text = "Previous Email"
        '
        'miFirstEmail
        '
        Me.miFirstEmail.Text = "First Email"
        '
        'miLastEmail
        '
        Me.miLastEmail.Text = "Last Email"
        '
        'miMail
        '
        Me.miMail.MenuItems.Add(Me.mi_email_New)
        Me.miMail.MenuItems.Add(Me.mi_email_Header)
        Me.miMail.MenuItems.Add(Me.mi_email_Send)
        Me.miMail.MenuItems.Add(Me.mi_email_Send_Later)
        Me.miMail.MenuItems.Add(Me.mi_email_CloseEmail)
        Me.miMail.MenuItems.Add(Me.mi_email_Reply)
        Me.miMail.MenuItems.Add(Me.mi_email_ReplyToAll)
        Me.miMail.MenuItems.Add(Me.mi_email_ReplyOnlyToSender)
        Me.miMail.MenuItems.Add(Me.mi_email_Forward)
        Me.miMail.MenuItems.Add(Me.mi_email_Save_A_Copy_To_File)
        Me.miMail.Text = "Email"
        '
        'mi_email_New
        '
        Me.mi_email_New.Text = "New email"
        '
        'mi_email_Header
        '
        Me.mi_email_Header.Text = "Header"
        '
        'mi_email_Send
        '
        Me.mi_email_Send.Text = "Send"
        '
        'mi_email_Send_Later
        '
        Me.mi_email_Send_Later.Text = "Send later"
        '
        'mi_email_CloseEmail
        '
        Me.mi_email_CloseEmail.Text = "Close"
        '
        'mi_email_Reply
        '
        Me.mi_email_Reply.Text = "Reply"
        '
        'mi_email_ReplyToAll
        '
        Me.mi_email_ReplyToAll.Text = "Reply_to_all"
        '
        'mi_email_ReplyOnlyToSender
        '
        Me.mi_email_ReplyOnlyToSender.Text = "Reply_only_to_sender"
        '
        'mi_email_Forward
        '
        Me.mi_email_Forward.Text = "Forward"
        '
        'mi_email_Save_A_Copy_To_File
        '
        Me.mi_email_Save_A_Copy_To_File.Text = "Save a copy to file"
        '
        'lstFolders
        '
        Me.lstFolders.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lstFolders.Location = New System.Drawing.Point(3, 49)
        Me.lstFolders.Name = "lstFolders"
        Me.lstFolders.Size = New System.Drawing.Size(280, 101)
        Me.lstFolders.TabIndex = 1
        '
        'txtEmailMessages
        '
        Me.txtEmailMessages.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtEmailMessages.Location = New System.Drawing.Point(2, 152)
        Me.txtEmailMessages.Name = "txtEmailMessages"
        Me.txtEmailMessages.ReadOnly = True
        Me.txtEmailMessages.Size = New System.Drawing.Size(281, 23)
        Me.txtEmailMessages.TabIndex = 2
        '
        'lblMailFolders
        '
        Me.lblMailFolders.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblMailFolders.Location = New System.Drawing.Point(3, 32)
        Me.lblMailFolders.Name = "lblMailFolders"
        Me.lblMailFolders.Size = New System.Drawing.Size(67, 16)
        Me.lblMailFolders.Text = "Mail Folders"
        '
        'tOperation
        '
        Me.tOperation.Interval = 300
        '
        'miEmailActions
        '
        Me.miEmailActions.MenuItems.Add(Me.miReply)
        Me.miEmailActions.MenuItems.Add(Me.miReplyToAll)
        Me.miEmailActions.MenuItems.Add(Me.miReplyOnlyToSender)
        Me.miEmailActions.MenuItems.Add(Me.miForward)
        Me.miEmailActions.Text = "Email"
        '
        'miReply
        '
        Me.miReply.Text = "Reply"
        '
        'miReplyToAll
        '
        Me.miReplyToAll.Text = "Reply to all"
        '
        'miReplyOnlyToSender
        '
        Me.miReplyOnlyToSender.Text = "Reply only to sender"
        '
        'miForward
        '
        Me.miForward.Text = "Forward"
        '
        'frmDirectEmailClient
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(287, 178)
        Me.Controls.Add(Me.lblMailFolders)
        Me.Controls.Add(Me.txtEmailMessages)
        Me.Controls.Add(Me.lstFolders)
        Me.Menu = Me.mmDEC
        Me.Name = "frmDirectEmailClient"
        Me.Text = "frmDirectEmailClient"
        Me.ResumeLayout(False)

    End Sub

#End Region

    ''' <summary>
    ''' This field is Nothing until it is assigned. It has the same type as the entries of
    ''' openEmailsList.
    ''' </summary>
    Private currentlyEditedEmail As util.OpenEmailInfo
    ''' <summary>
    ''' Declared without WithEvents, so no Handles clause can subscribe to this form's events.
    ''' </summary>
    Private formAccountSettings As frmAccountSettings

    Private Const sAppName As String = "Email Client"
    Private Const sLocFile As String = "EmailClientLoc.xml"

    ''' <summary>
    ''' The list is declared without New, so it stays Nothing until a list is assigned. Calling Add
    ''' or For Each on it before then throws a NullReferenceException.
    ''' </summary>
    Private openEmailsList As List(Of util.OpenEmailInfo)
    ''' <summary>
    ''' messageToSave and messageDestinationPathAndFileName are a pair: the message and the full
    ''' path it is meant to be written to. Both start as Nothing.
    ''' </summary>
    Private messageToSave As DirectMailClient.MailMessage
    Private messageDestinationPathAndFileName As String

#Region "user created variables"

#End Region
End Class
