''' <summary>
''' Drives a modem through a queue of AT commands and turns the text the modem sends back into
''' events and stored results. Callers build commands with InitATCommandStruct and queue them with
''' AddATCommand. A periodic call to OnATCommandTimeoutTimerTick sends the queue head through
''' CarryOutATCommand, leaves it queued while the manager waits for an answer, and drops it with
''' ATCommandDone once its timeout runs out. Incoming serial text goes to OnResponse, which appends
''' it to a shared buffer and calls ParseATCommandAnswer until the buffer is empty or incomplete.
''' The parser finds every known reply token and dispatches on the earliest one, and each handler
''' cuts what it consumed off the buffer, raises events and usually calls ATCommandDone to retire
''' the head. All of this shares class-level state: the queue, the send status, the buffer, the
''' token position table and the SMS listing state behind propATCommandCMGLState, which blocks
''' sending while a listing runs.
''' </summary>
Public Class vsclsATCommandManager
    ''' <summary>
    ''' One queued AT command. It is a value type, so the queue holds boxed copies, and a struct
    ''' taken from Peek or Dequeue is a copy; changing it does not alter the queued entry.
    ''' </summary>
    Public Structure ATCOMMAND_STRUCT

        ''' <summary>
        ''' Holds an enCOMMAND_ID value as a plain Integer. AddATCommand, CarryOutATCommand,
        ''' ATCommandDone and the bare OK/ERROR handlers switch on it.
        ''' </summary>
        Dim intCommandID As Integer
        ''' <summary>
        ''' Queue identity, set by AddATCommand from intIDDistribute (1, 2, 3 and so on after Init).
        ''' ATCommandDone dequeues a head only when its intID is at most intIDLastSend, the ID of
        ''' the command last sent.
        ''' </summary>
        Dim intID As Integer
        Dim intSequenceID As Integer
        ''' <summary>
        ''' Text handed unchanged to objclsphoneDeviceLevel.ModemATCommand when this entry is at the
        ''' head and gets sent.
        ''' </summary>
        Dim strATCommand As String
        Dim strResponseAwait As String
        Dim strResponse As String
        ''' <summary>
        ''' Milliseconds the manager waits after sending before OnATCommandTimeoutTimerTick retires
        ''' the entry. For COMMAND_ID_CMGL it also selects the listing variant, because
        ''' CarryOutATCommand compares it with the C_ATCOMMAND_CMGL_*_WAITTIME constants.
        ''' </summary>
        Dim intTimeout1 As Integer


    End Structure
    ''' <summary>
    ''' Command identifiers stored in ATCOMMAND_STRUCT.intCommandID. Values count from 0 in declared
    ''' order, so COMMAND_ID_IDLE is 0, which is the value Init_vsclsATCommandManager writes into
    ''' structATCommandLast. A bare OK or ERROR retires the head only for ATZ, ATE, ATV1, CMGF,
    ''' CLIP_SET and CNMI. Other commands are retired by the handler for their own reply token or by
    ''' the timeout.
    ''' </summary>
    Public Enum enCOMMAND_ID
        COMMAND_ID_IDLE

        '' these commands do not necessarily require an answer
        COMMAND_ID_ATZ
        COMMAND_ID_ATE
        COMMAND_ID_ATV1
        COMMAND_ID_CLIP_SET
        COMMAND_ID_CLIP_INCOMMING
        COMMAND_ID_CMGF
        COMMAND_ID_CNMI

        COMMAND_ID_CSQ
        COMMAND_ID_CBC

        '' these commands imply an answer from the modem
        COMMAND_ID_CPMS
        COMMAND_ID_CMGR
        COMMAND_ID_CMGR_ALL
        COMMAND_ID_CMGS
        COMMAND_ID_CMGS_TXT

        '' reading sms is handled in the init sms reader thread.
        COMMAND_ID_CMGL
        COMMAND_ID_CMGD
        COMMAND_ID_CCLK
        COMMAND_ID_LAST


    End Enum

    ''' <summary>
    ''' Progress of an SMS listing, kept as an Integer in propATCommandCMGLState. While it holds one
    ''' of the three EN_REQUEST_* values, CarryOutATCommand sends nothing. EN_NOT_RUNNING (0) and
    ''' the EN_ERROR_ON_* values let sending continue. The listing handlers move a request state to
    ''' EN_NOT_RUNNING on success, or to the matching EN_ERROR_ON_* value on failure.
    ''' </summary>
    Public Enum enATCMGLStatus
        EN_NOT_RUNNING
        EN_REQUEST_UNREAD_SMS
        EN_REQUEST_READ_SMS
        EN_REQUEST_ALL_SMS

        EN_ERROR_ON_REQUEST_UNREAD_SMS
        EN_ERROR_ON_REQUEST_READ_SMS
        EN_ERROR_ON_REQUEST_ALL_SMS
    End Enum


    ''' <summary>
    ''' Result codes of the parser and its handlers. EN_ERROR is 0 and EN_OK is 1. These values are
    ''' also passed as Integers to ATCommand_OnSMSSend, ATCommand_OnSMSReadAllFinished and
    ''' structATCommandIDStatus.intCMGL, so listeners see 1 for success and 0 for failure.
    ''' OnResponse treats EN_INCOMPLETE as "wait for more text" and every other value as "parse the
    ''' buffer again".
    ''' </summary>
    Public Enum enRETVAL
        EN_ERROR
        EN_OK
        EN_EXCEPTION
        EN_INCOMPLETE
        EN_TIMEOUT

        EN_LAST
    End Enum

    ''' <summary>
    ''' Values run from 0 to 4 in declared order. The read and listing parsers below pass a status
    ''' of 4 when a record's status field cannot be read.
    ''' </summary>
    Public Enum enSMSStatus
        EN_REC_UNREAD
        EN_REC_READ
        EN_STO_UNSENT
        EN_STO_SENT
        EN_ALL
    End Enum

    ''' <summary>
    ''' Last outcome per command family, written by the reply handlers: 1 after OK, 0 after ERROR or
    ''' an unexpected following token, and 3 while the reply is still incomplete.
    ''' ResetAtCommandIDStatus puts the fields it lists back to -1.
    ''' </summary>
    Public Structure ATCOMMANDID_STATUS_STRUCT
        Dim intATZ As Integer
        Dim intATE As Integer
        Dim intATV1 As Integer

        Dim intCLIP_Set As Integer
        Dim intCMGF As Integer
        Dim intCNMI As Integer
        Dim intCSQ As Integer
        Dim intCBC As Integer



        Dim intCPMS As Integer
        Dim intCMGR As Integer
        Dim intCMGS As Integer

        Dim intCMGL As Integer
        Dim intCMGD As Integer

        Dim intCCLK As Integer

    End Structure

    ''' <summary>
    ''' Reply tokens the parser recognises. Each value indexes intarrayPosition, and COMPONENT_LAST
    ''' is both the table size and the "nothing found" result of
    ''' FindNextCommandResponsComponentPosition. When two tokens start at the same index, the one
    ''' declared later wins, because that search also replaces its minimum on equal positions.
    ''' </summary>
    Public Enum enCOMMANDRESPONSECOMPONENT
        COMPONENT_OK

        COMPONENT_ERROR
        COMPONENT_CBC
        COMPONENT_CSQ
        COMPONENT_CPMS
        COMPONENT_CMGL
        COMPONENT_CMGL_NOENTRY

        COMPONENT_CMGR
        COMPONENT_CMGS
        COMPONENT_CMTI
        COMPONENT_CMT
        COMPONENT_CLIP_INCOMING
        COMPONENT_CCLK
        COMPONENT_CMGD
        COMPONENT_LAST
    End Enum

    ''' <summary>
    ''' Send state. EN_WAIT_RESPONSE is set when the head is sent and blocks further sends.
    ''' EN_WAIT_TIMEOUT is set while a timed-out head is being retired, and it stays set if
    ''' ATCommandDone declines to dequeue. Both EN_IDLE and EN_WAIT_TIMEOUT let the next tick send.
    ''' </summary>
    Public Enum enATCOMMANDMANAGER_STATUS
        EN_IDLE
        EN_WAIT_RESPONSE
        EN_WAIT_TIMEOUT

        EN_ATCOMMANDMANAGER_STATUS_LAST
    End Enum

    ''' <summary>
    ''' Tokens are found with String.IndexOf, which is case-sensitive, so the modem text must carry
    ''' them in upper case; only the CMGR echo search upper-cases the buffer first. Only the first
    ''' occurrence of each token in the buffer is recorded.
    ''' </summary>
    Private Const C_RESPONSECOMPONENT_OK As String = "OK"
    Private Const C_RESPONSECOMPONENT_ERROR As String = "ERROR"

    Private Const C_RESPONSECOMPONENT_CBC As String = "CBC:"
    Private Const C_RESPONSECOMPONENT_CSQ As String = "CSQ:"
    Private Const C_RESPONSECOMPONENT_CPMS As String = "CPMS:"

    Private Const C_RESPONSECOMPONENT_CMGL As String = "+CMGL:"
    Private Const C_RESPONSECOMPONENT_CMGL_NOENTRY As String = "+CMGL="

    ''' <summary>
    ''' "CMGR:" marks the read reply line. "CMGR=" below matches the command's own echo, which
    ''' ProcessResponseComponentCMGR uses to recover the message index.
    ''' </summary>
    Private Const C_RESPONSECOMPONENT_CMGR As String = "CMGR:"
    Private Const C_RESPONSECOMPONENT_CMGR_ECHO As String = "CMGR="
    ''' <summary>
    ''' With no colon or equals sign, this matches the name wherever it first appears, in the echoed
    ''' command as well as in the reply line.
    ''' </summary>
    Private Const C_RESPONSECOMPONENT_CMGS As String = "CMGS"
    ''' <summary>
    ''' Prompt the modem shows before it takes the message body. ProcessResponseComponentCMGS
    ''' removes only the '&gt;' character of it.
    ''' </summary>
    Private Const C_RESPONSECOMPONENT_CMGS_PHONENO As String = "> "
    ''' <summary>
    ''' Matches the echoed delete command. ProcessResponseComponentCMGD collects the digits between
    ''' it and the closing OK.
    ''' </summary>
    Private Const C_RESPONSECOMPONENT_CMGD As String = "CMGD="
    Private Const C_RESPONSECOMPONENT_CMTI As String = "CMTI:"
    Private Const C_RESPONSECOMPONENT_CMT As String = "CMT:"
    Private Const C_RESPONSECOMPONENT_CLIP_INCOMING As String = "CLIP:"
    ''' <summary>
    ''' No separator here either, so it matches at the first place the name appears, echo or reply.
    ''' </summary>
    Private Const C_RESPONSECOMPONENT_CCLK As String = "CCLK"

    ''' <summary>
    ''' Same value that String.IndexOf returns for a missing substring, so search results are stored
    ''' in intarrayPosition without translation.
    ''' </summary>
    Private Const C_POSITION_INDEX_NOTFOUND As Integer = -1

    ''' <summary>
    ''' Milliseconds an unparseable partial reply may sit in strComResponse before OnResponse
    ''' discards it. The check only runs when new text arrives.
    ''' </summary>
    Private Const C_TIME_INCOMPLETERESPONSEHANGING As Integer = 20000
    ''' <summary>
    ''' Milliseconds without any serial text after which CheckSerialTrafficBreakdown reports a
    ''' breakdown.
    ''' </summary>
    Private Const C_SERIALTRAFFICBREAKDOWNTIMEOUT As Integer = 45000
    ''' <summary>
    ''' These CMGL timeouts double as a tag: CarryOutATCommand reads 2000 as an unread listing, 2500
    ''' as a read listing and any other value as an all-messages listing. A CMGL command must
    ''' therefore be queued with exactly one of these values.
    ''' </summary>
    Public Const C_ATCOMMAND_CMGL_UNREAD_SMS_WAITTIME As Integer = 2000
    Public Const C_ATCOMMAND_CMGL_READ_SMS_WAITTIME As Integer = 2500
    Public Const C_ATCOMMAND_CMGL_ALL_SMS_WAITTIME As Integer = 3000
    Public Const C_ATCOMMAND_CMGL_WAIT_ANSWER_TIMEOUT As Integer = 30000


    ''' <summary>
    ''' Pending commands as boxed ATCOMMAND_STRUCT values. The head stays queued while it is sent
    ''' and answered, and only ATCommandDone removes it.
    ''' </summary>
    Private Shared queueATCommand As New Queue
    ''' <summary>
    ''' Last ID handed out by AddATCommand. Init resets it, so the next command gets ID 1.
    ''' </summary>
    Private Shared intIDDistribute As Integer = 0
    ''' <summary>
    ''' ID of the command most recently passed to the modem. ATCommandDone refuses to dequeue a head
    ''' with a larger ID, that is, one not sent yet.
    ''' </summary>
    Private Shared intIDLastSend As Integer = 0
    ''' <summary>
    ''' Copy of the command most recently dequeued by ATCommandDone.
    ''' </summary>
    Private Shared structATCommandLast As ATCOMMAND_STRUCT

    Private Shared structATCommandIDStatus As ATCOMMANDID_STATUS_STRUCT

    ''' <summary>
    ''' Start index of each reply token in the current buffer, or -1 when absent. The upper bound
    ''' COMPONENT_LAST - 1 gives one slot per token. It is refilled by ParseATCommandAnswer on every
    ''' pass and read by all handlers.
    ''' </summary>
    Private Shared intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST - 1) As Integer
    Private Shared intCommandResponseComponentOnMinPosition As enCOMMANDRESPONSECOMPONENT = enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
    ''' <summary>
    ''' Tick of the last non-empty text passed to OnResponse. A value of 0 means no text since Init,
    ''' which CheckSerialTrafficBreakdown treats as no breakdown.
    ''' </summary>
    Private Shared intLastOnResponseTime As Integer

    Private Shared enStatusAtCommandManager As enATCOMMANDMANAGER_STATUS = enATCOMMANDMANAGER_STATUS.EN_IDLE

    ''' <summary>
    ''' Receive buffer. OnResponse appends to it, and the handlers cut consumed text off its front
    ''' through their ByRef strResponse parameter.
    ''' </summary>
    Private Shared strComResponse As String = ""
    ''' <summary>
    ''' Tick at which the buffer first parsed as incomplete. A value of 0 means no such wait is
    ''' running.
    ''' </summary>
    Private Shared intStartTimeComResponseIncomplete As Integer = 0

    ''' <summary>
    ''' Tick at which the current head was sent. The head's intTimeout1 is measured from here.
    ''' </summary>
    Private Shared intStartTimeSendingATCommand As Integer = 0

    ''' <summary>
    ''' Set while a CBC or CSQ command is queued, so AddATCommand drops a second one of the same
    ''' kind. Cleared when ATCommandDone dequeues that command or the queue is reset.
    ''' </summary>
    Private Shared boATCommandCBCInQueue As Boolean = False
    Private Shared boATCommandCSQInQueue As Boolean = False

    ''' <summary>
    ''' RaiseEvent runs the handlers synchronously, on whatever thread is calling OnResponse, the
    ''' timer tick or the method raising the event.
    ''' </summary>
    Public Event ATCommand_Done()
    Public Event ATCommand_Info(ByVal strInfo As String)
    Public Event ATCommand_RawResponse(ByVal strInfo As String)

    Public Event ATCommand_Signalquality(ByVal strSignalQuality As String)
    Public Event ATCommand_BatteryCharge(ByVal strBatteryCharge As String)
    Public Event ATCommand_OnIncomingCall(ByVal strPhoneNO As String)

    ''' <summary>
    ''' Raised by CarryOutATCommand with the storage counter each time that counter reaches a
    ''' multiple of 20 while sending whole-storage reads.
    ''' </summary>
    Public Event ATCommand_StartSMSRead(ByVal intCounter As Integer)
    ''' <summary>
    ''' Carries an enRETVAL value as an Integer. The listing handlers raise it with 0 on ERROR, and
    ''' the clock handler raises it with 1 after either OK or ERROR.
    ''' </summary>
    Public Event ATCommand_OnSMSReadAllFinished(ByVal intSuccess As Integer)

    ''' <summary>
    ''' Receives 1 (EN_OK) after the send reply's OK, and 0 (EN_ERROR) after ERROR or an unexpected
    ''' token.
    ''' </summary>
    Public Event ATCommand_OnSMSSend(ByVal intErrorCode As Integer)
    Public Event ATCommand_CheckPhoneStorageDone()
    Public Event ATCommand_OnDeleteSMS(ByVal strSMSIndex As String)
    Public Event ATCommand_PhoneReady()
    Public Event ATCommand_OnSMSReceived(ByVal strStorage As String, ByVal strSMSIndex As String)

    ''' <summary>
    ''' Entry point for text read from the modem. It appends the chunk to strComResponse and lets
    ''' ParseATCommandAnswer consume one reply at a time until the buffer is empty or the parser
    ''' reports EN_INCOMPLETE. Each pass may dequeue the head through ATCommandDone. A partial reply
    ''' is kept across calls. If it is still incomplete when text arrives more than
    ''' C_TIME_INCOMPLETERESPONSEHANGING ms after the first incomplete result, the whole buffer is
    ''' dropped.
    ''' </summary>
    Public Sub OnResponse(ByVal strResponsePara As String)
        Try
            Dim boFinish As Boolean
            Dim intRetval As enRETVAL

            '' this is for charging
            If strResponsePara.Length = 0 Then
                ' An empty chunk does not count as traffic, so neither the raw event nor
                ' intLastOnResponseTime is touched.
                Exit Sub
            End If

            ' Listeners get every chunk as received, before any parsing happens.
            RaiseEvent ATCommand_RawResponse(strResponsePara)
            ' Refreshes the timestamp that CheckSerialTrafficBreakdown compares against.
            intLastOnResponseTime = GetTickTime()
            ' A reply may arrive split across several calls, so the new chunk is joined to
            ' whatever earlier passes left unparsed.
            strComResponse = strComResponse & strResponsePara
            boFinish = False

            ' Each pass handles the earliest reply token. A buffer holding several replies, such
            ' as a CSQ answer followed by an unsolicited CMTI line, is worked off in successive
            ' passes within one call.
            Do Until boFinish

                If strComResponse.Length = 0 Then
                    boFinish = True
                    Exit Do
                End If
                '' ===================================
                intRetval = ParseATCommandAnswer(strComResponse)

                ' Only EN_INCOMPLETE stops the loop; EN_OK, EN_ERROR and EN_EXCEPTION all parse
                ' again. A handler returning those values has to have shortened the buffer for the
                ' loop to move on. Any result other than incomplete also clears the hang timer.
                If intRetval = enRETVAL.EN_INCOMPLETE Then

                    '' set flag for exit loop
                    boFinish = True

                    '' start timer otherwise clear
                    If intStartTimeComResponseIncomplete = 0 Then
                        ' On the first incomplete result, the hang timer starts and nothing is
                        ' dropped yet.
                        intStartTimeComResponseIncomplete = GetTickTime()
                    Else
                        ' Example: the first incomplete pass is at tick 1000. An incomplete pass
                        ' at tick 21001 exceeds 1000 + 20000, so the buffer and timer are cleared;
                        ' a pass at 21000 keeps waiting.
                        If GetTickTime() > intStartTimeComResponseIncomplete + C_TIME_INCOMPLETERESPONSEHANGING Then
                            intStartTimeComResponseIncomplete = 0
                            strComResponse = ""
                        End If
                    End If
                Else

                    '' reset timer for incomplete strComResponse
                    intStartTimeComResponseIncomplete = 0
                End If

            Loop ' Until boFinish


        Catch exc As Exception
            ' Any exception in the loop discards all buffered text, so the next chunk starts
            ' fresh.
            strComResponse = ""
        End Try

    End Sub

    ''' <summary>
    ''' Sends the queue head if nothing blocks it. It does nothing while an SMS listing is in a
    ''' request state, sets the manager idle when the queue is empty, and does nothing while a reply
    ''' is awaited. The head is only peeked, so it stays queued until ATCommandDone removes it.
    ''' </summary>
    Private Sub CarryOutATCommand(ByRef ph As PhoneDeviceLevel)
        Dim ACOMMANDLocal As ATCOMMAND_STRUCT

        Try
            ' A running listing blocks every other send. These states are left only by the CMGL
            ' handlers or by ResetATCommandCMGL.
            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then Exit Sub
            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS Then Exit Sub
            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then Exit Sub


            '' is there anything to do
            If queueATCommand.Count = 0 Then
                ' With an empty queue the manager becomes idle even if it was waiting, so a late
                ' reply finds nothing to retire.
                enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_IDLE
                Exit Sub
            End If

            '' if stauts = busy do nothing
            If enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_WAIT_RESPONSE Then Exit Sub

            '' at given point the com manager can only handle one command description
            '' check if it is handling all sms command

            '' take command from queue
            ACOMMANDLocal = queueATCommand.Peek


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Select Case ACOMMANDLocal.intCommandID

                ' Each send attempt of a whole-storage read counts one in StorageCounterCurrent.
                ' When the counter reaches a multiple of 20, for example 39 becoming 40, listeners
                ' get ATCommand_StartSMSRead(40). A failed send leaves the head queued, so the
                ' next attempt counts again.
                Case enCOMMAND_ID.COMMAND_ID_CMGR_ALL

                    objclsPhoneSettingData.StorageCounterCurrent += 1
                    If objclsPhoneSettingData.StorageCounterCurrent Mod 20 = 0 Then
                        RaiseEvent ATCommand_StartSMSRead(objclsPhoneSettingData.StorageCounterCurrent)
                    End If

                Case enCOMMAND_ID.COMMAND_ID_CMGL
                    ' The listing type is read back from the timeout: 2000 means unread, 2500
                    ' means read, and anything else means all messages. The state set here blocks
                    ' further sends until a CMGL handler moves it on.
                    If CType(queueATCommand.Peek, ATCOMMAND_STRUCT).intTimeout1 = C_ATCOMMAND_CMGL_UNREAD_SMS_WAITTIME Then
                        propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS
                    Else
                        If CType(queueATCommand.Peek, ATCOMMAND_STRUCT).intTimeout1 = C_ATCOMMAND_CMGL_READ_SMS_WAITTIME Then
                            propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS
                        Else
                            propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS

                        End If
                    End If

                    '' update comm manager tick timer
                    objclsphoneDeviceLevel.ComPollingTimer_Enable(True, GetTickTime)

                    ' Besides setting the state and enabling the polling timer with the current
                    ' tick, a listing send also advances the storage counter by one.
                    objclsPhoneSettingData.StorageCounterCurrent += 1


                ' Sending the clock query ends any listing state, including an error state left by
                ' a failed listing.
                Case enCOMMAND_ID.COMMAND_ID_CCLK
                    propATCommandCMGLState = enATCMGLStatus.EN_NOT_RUNNING
            End Select

            ' The state is marked as waiting, and the send time and head ID are recorded, before
            ' the text goes out. The timeout tick measures from intStartTimeSendingATCommand, and
            ' ATCommandDone checks intIDLastSend.
            enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_WAIT_RESPONSE
            intStartTimeSendingATCommand = GetTickTime()
            intIDLastSend = CType(queueATCommand.Peek, ATCOMMAND_STRUCT).intID

            ' When the device layer reports EN_ERROR, the state returns to idle while the head
            ' stays queued, so the next timer tick tries the same command again.
            If objclsphoneDeviceLevel.ModemATCommand(CType(queueATCommand.Peek, ATCOMMAND_STRUCT).strATCommand) = enRETVAL.EN_ERROR Then
                enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_IDLE
            End If


            '' any exc leaves thw routine
        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Puts the manager back to its starting state: empty queue and dedupe flags, a blank last
    ''' command, cleared result codes and token table, no listing running with polling off, idle
    ''' state, IDs restarting at 1, and no buffered text or running timers. All steps share one Try,
    ''' so an exception from any step, for example the polling timer call inside ResetATCommandCMGL,
    ''' skips the steps after it.
    ''' </summary>
    Public Shared Sub Init_vsclsATCommandManager()

        Try

            ResetATCommandQueue()
            ' Command ID 0 is COMMAND_ID_IDLE, with no timeout and no text.
            InitATCommandStruct(0, 0, "", "", structATCommandLast)
            ResetAtCommandIDStatus()
            ResetATCommandResponsePosition()

            ' This runs before the scalar resets below and needs objclsphoneDeviceLevel to exist.
            ResetATCommandCMGL()

            enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_IDLE
            intIDDistribute = 0
            intStartTimeSendingATCommand = 0
            intStartTimeComResponseIncomplete = 0
            intLastOnResponseTime = 0
            strComResponse = ""

        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marks each field it lists as -1, meaning no result yet, which is distinct from 0 (error), 1
    ''' (OK) and 3 (incomplete).
    ''' </summary>
    Private Shared Sub ResetAtCommandIDStatus()
        structATCommandIDStatus.intATV1 = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intATZ = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCLIP_Set = C_POSITION_INDEX_NOTFOUND

        structATCommandIDStatus.intCMGF = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCNMI = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCSQ = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCBC = C_POSITION_INDEX_NOTFOUND

        structATCommandIDStatus.intCPMS = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCMGR = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCMGS = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCMGL = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCMGD = C_POSITION_INDEX_NOTFOUND
        structATCommandIDStatus.intCCLK = C_POSITION_INDEX_NOTFOUND
    End Sub

    ''' <summary>
    ''' A state of 0 is EN_NOT_RUNNING, which unblocks CarryOutATCommand. The polling timer is
    ''' switched off at the same time.
    ''' </summary>
    Private Shared Sub ResetATCommandCMGL()
        propATCommandCMGLState = 0
        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
    End Sub

    ''=========================================
    Private Shared Sub ResetATCommandQueue()
        ' The CBC and CSQ flags are cleared along with the queue. Otherwise AddATCommand would
        ' keep rejecting those commands after a reset.
        boATCommandCBCInQueue = False
        boATCommandCSQInQueue = False
        queueATCommand.Clear()
    End Sub
    ''=========================================
    Public Shared Sub InitATCommandStruct(ByVal CommandID As Integer, ByVal intTimeout1 As Integer, ByVal strATCommand As String, ByVal strResponseAwait As String, ByRef structATCommand As ATCOMMAND_STRUCT)

        ' Fills a command ready for AddATCommand. intID is zeroed because AddATCommand assigns the
        ' real one. CommandID takes an enCOMMAND_ID value, and intTimeout1 is in milliseconds; the
        ' CMGL timeout values also carry the listing type.
        structATCommand.intCommandID = CommandID
        structATCommand.intID = 0
        structATCommand.intSequenceID = 0
        structATCommand.strResponse = ""
        structATCommand.intTimeout1 = intTimeout1
        structATCommand.strATCommand = strATCommand
        structATCommand.strResponseAwait = strResponseAwait

    End Sub

    ''' <summary>
    ''' Clears every token slot to -1 before a new search, so a token absent from the current buffer
    ''' cannot keep a position from an earlier pass.
    ''' </summary>
    Private Shared Sub ResetATCommandResponsePosition()
        Dim intLoop As Integer
        For intLoop = 0 To CInt(enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST) - 1
            intarrayPosition(intLoop) = C_POSITION_INDEX_NOTFOUND
        Next
        intCommandResponseComponentOnMinPosition = enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST

    End Sub

    ''' <summary>
    ''' Appends a command with the next ID, which is also written back to the caller's struct
    ''' because it is passed ByRef. A CSQ or CBC command is dropped silently while another of the
    ''' same kind is still queued, and its intID is then left as the caller set it. Example: after
    ''' Init, queuing ATZ, CSQ, CSQ gives IDs 1 and 2, and the second CSQ is not queued.
    ''' </summary>
    Public Shared Sub AddATCommand(ByRef structATCommand As ATCOMMAND_STRUCT)

        Try

            If structATCommand.intCommandID = enCOMMAND_ID.COMMAND_ID_CSQ Then
                If boATCommandCSQInQueue = True Then Exit Sub
                boATCommandCSQInQueue = True
            End If

            If structATCommand.intCommandID = enCOMMAND_ID.COMMAND_ID_CBC Then
                If boATCommandCBCInQueue = True Then Exit Sub
                boATCommandCBCInQueue = True
            End If

            ' IDs grow by one per accepted command and only restart when Init resets the counter.
            intIDDistribute += 1
            structATCommand.intID = intIDDistribute
            queueATCommand.Enqueue(structATCommand)

        Catch exc As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Periodic driver. While a reply is awaited, it checks the head's timeout; once that has
    ''' expired, it retires the head through ATCommandDone and sends the next command at once. In
    ''' any other state it sends the head if there is one. Example: a head with intTimeout1 2000
    ''' sent at tick 50000 is retired on the first tick after 52000.
    ''' </summary>
    Public Sub OnATCommandTimeoutTimerTick(ByRef ph As PhoneDeviceLevel)


        Try
            Dim intTickTime As Integer
            Select Case enStatusAtCommandManager
                Case enATCOMMANDMANAGER_STATUS.EN_WAIT_RESPONSE
                    intTickTime = GetTickTime()

                    ' The comparison is strictly greater, so at exactly send time plus timeout the
                    ' command still counts as pending.
                    If intTickTime > CType(queueATCommand.Peek, ATCOMMAND_STRUCT).intTimeout1 + intStartTimeSendingATCommand Then

                        ' Leaving EN_WAIT_RESPONSE lets CarryOutATCommand send again even if
                        ' ATCommandDone declines to dequeue the head.
                        enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_WAIT_TIMEOUT

                        ' The head is removed without any reply having been parsed. A reply that
                        ' arrives later is handled against whatever is then at the head.
                        ATCommandDone(enRETVAL.EN_INCOMPLETE)
                        ' The next command goes out on this same tick rather than waiting for the
                        ' following one.
                        If queueATCommand.Count <> 0 Then
                            CarryOutATCommand(ph)
                        End If

                    End If

                ' In the idle or EN_WAIT_TIMEOUT state, start the head if the queue is not empty.
                Case Else
                    If queueATCommand.Count = 0 Then
                        Exit Sub
                    Else
                        CarryOutATCommand(ph)
                    End If

            End Select


        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reports True when serial text has been seen at some point but none within the last
    ''' C_SERIALTRAFFICBREAKDOWNTIMEOUT ms. Example: with the last chunk at tick 100000, the result
    ''' is False at 144999 and True from 145000 on. Before any text since Init, it returns False.
    ''' </summary>
    Public Function CheckSerialTrafficBreakdown() As Boolean

        Dim intTime1 As Integer
        Dim boReturnValue As Boolean

        If intLastOnResponseTime = 0 Then
            boReturnValue = False
            Return (boReturnValue)
        End If

        intTime1 = GetTickTime()

        '' serial port is working no break down
        If (intLastOnResponseTime > intTime1 - C_SERIALTRAFFICBREAKDOWNTIMEOUT) Then
            boReturnValue = False
        Else
            boReturnValue = True
        End If

        Return (boReturnValue)

    End Function

    ''' <summary>
    ''' Visual Basic only lets an event be raised from inside its declaring class, so other code
    ''' uses this method to fire ATCommand_OnSMSReadAllFinished. Exceptions thrown by handlers are
    ''' swallowed here.
    ''' </summary>
    Public Sub MakeEvent_ATCommand_OnSMSReadAllFinished(ByVal intStatus As Integer)
        Try
            RaiseEvent ATCommand_OnSMSReadAllFinished(intStatus)
        Catch exc As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Milliseconds since system start from Environment.TickCount, an Int32 that wraps to a
    ''' negative value after about 24.9 days. Every timer in this class compares these raw values.
    ''' </summary>
    Public Shared Function GetTickTime() As Integer
        Dim intCountTicks As Integer

        intCountTicks = Environment.TickCount
        GetTickTime = intCountTicks

    End Function

    ''' <summary>
    ''' Retires the head after its reply or timeout: dequeues it into structATCommandLast, clears
    ''' its CSQ or CBC flag, and returns to idle. If the head's ID is larger than intIDLastSend, the
    ''' head has not been sent yet, so it stays and the state is left unchanged. Example: CSQ with
    ''' ID 4 times out and ID 5 becomes head but a running listing keeps it unsent; a late CSQ reply
    ''' then calls this and ID 5 stays queued.
    ''' </summary>
    Public Sub ATCommandDone(ByVal intDoneStatus As Integer)

        ' With nothing queued, the manager simply becomes idle.
        If queueATCommand.Count = 0 Then
            enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_IDLE
            Exit Sub
        End If
        '' check if the id of the command to be dequeued does not exceed the last sent command id
        If CType(queueATCommand.Peek, ATCOMMAND_STRUCT).intID > intIDLastSend Then
            Exit Sub
        End If

        ' Dequeue returns an Object; assigning it unboxes a copy into structATCommandLast.
        structATCommandLast = queueATCommand.Dequeue()

        '' for each AT command set a flag for done (boolean)
        If structATCommandLast.intCommandID = enCOMMAND_ID.COMMAND_ID_CSQ Then boATCommandCSQInQueue = False
        ' Clearing the dedupe flag lets AddATCommand accept the next CSQ or CBC request.
        If structATCommandLast.intCommandID = enCOMMAND_ID.COMMAND_ID_CBC Then boATCommandCBCInQueue = False

        enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_IDLE

    End Sub

    ''' <summary>
    ''' Handles one reply from the front of strResponse, which is passed ByRef, so strComResponse
    ''' itself changes. It returns EN_INCOMPLETE in three cases: an empty buffer; a buffer with no
    ''' letters or digits, which it also empties (for example a leftover of only CR LF); and a
    ''' buffer with no known token, whose text stays for later passes. Otherwise it records where
    ''' every token starts, picks the earliest and lets ProcessResponse handle it.
    ''' </summary>
    Private Function ParseATCommandAnswer(ByRef strResponse As String) As enRETVAL

        Dim intLoop As Integer
        Dim carsingle As Char
        Dim boContainsAtLeastOneAlphaDigit As Boolean
        Dim enCommandResponsComponent_InResponsePosition1Local As enCOMMANDRESPONSECOMPONENT


        Try

            If strResponse.Length = 0 Then
                ParseATCommandAnswer = enRETVAL.EN_INCOMPLETE
                Exit Function
            End If

            '' check if the string response contains at least one letter or digit
            boContainsAtLeastOneAlphaDigit = False
            For intLoop = 0 To strResponse.Length - 1
                carsingle = strResponse.Chars(intLoop)
                If Char.IsLetterOrDigit(carsingle) = True Then
                    boContainsAtLeastOneAlphaDigit = True
                    Exit For
                End If
            Next

            '' if the response does not countain letters or digts 
            '' then there is probably something wrong. maybe the device connected is not a modem
            If boContainsAtLeastOneAlphaDigit = False Then
                ' Clearing here ends the OnResponse loop and stops whitespace or punctuation left
                ' between replies from piling up.
                strResponse = ""
                ParseATCommandAnswer = enRETVAL.EN_INCOMPLETE
                Exit Function
            End If

            ' Positions from an earlier pass would point into text that has already been cut off,
            ' so the table is cleared first.
            ResetATCommandResponsePosition()

            '' get the position or the indexOf of every resposeComponent in strResponse
            FindOutATCommandResponsePosition(strResponse)
            ' A start of -1 lets every found position qualify, so the earliest token in the buffer
            ' is chosen whatever command is pending.
            enCommandResponsComponent_InResponsePosition1Local = FindNextCommandResponsComponentPosition(C_POSITION_INDEX_NOTFOUND)

            '''============================================================================='''

            '' exit if there is no response component to process
            If enCommandResponsComponent_InResponsePosition1Local = enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST Then
                ' No token yet, so the text is kept; it waits for more input or for the hang timer
                ' in OnResponse.
                ParseATCommandAnswer = enRETVAL.EN_INCOMPLETE
                Exit Function
            End If
            ParseATCommandAnswer = ProcessResponse(strResponse, enCommandResponsComponent_InResponsePosition1Local)

        Catch exc As Exception
            ' The buffer is left as it is here.
            ParseATCommandAnswer = enRETVAL.EN_EXCEPTION
        End Try

    End Function

    ''' <summary>
    ''' Dispatches on the earliest token. The handlers below share a pattern: find the next token
    ''' after this one, and return EN_INCOMPLETE if there is none yet. A following OK or ERROR is
    ''' consumed through that token. Any other following token makes the handler cut the buffer up
    ''' to it and return EN_ERROR, so that token is parsed on the next pass.
    ''' </summary>
    Private Function ProcessResponse(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL

        Try
            Select Case enCommandResponsComponent_InResponsePosition1Para

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                    ProcessResponse = ProcessResponseComponentOK(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                    ProcessResponse = ProcessResponseComponentError(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CSQ
                    ProcessResponse = ProcessResponseComponentCSQ(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CBC
                    ProcessResponse = ProcessResponseComponentCBC(strResponse, enCommandResponsComponent_InResponsePosition1Para)


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CLIP_INCOMING
                    ProcessResponse = ProcessResponseComponentCLIPIncoming(strResponse, enCommandResponsComponent_InResponsePosition1Para)


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CPMS
                    ProcessResponse = ProcessResponseComponentCPMS(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGL
                    ProcessResponse = ProcessResponseComponentCMGL(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGL_NOENTRY
                    ProcessResponse = ProcessResponseComponentCMGLNoEntry(strResponse, enCommandResponsComponent_InResponsePosition1Para)


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGR
                    ProcessResponse = ProcessResponseComponentCMGR(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGS
                    ProcessResponse = ProcessResponseComponentCMGS(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGD
                    ProcessResponse = ProcessResponseComponentCMGD(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                    '' new incomming sms
                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CMTI
                    ProcessResponse = ProcessResponseComponentCMTI(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CMT
                    ProcessResponse = ProcessResponseComponentCMT(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_CCLK
                    ProcessResponse = ProcessResponseComponentCCLK(strResponse, enCommandResponsComponent_InResponsePosition1Para)

                Case Else
                    ProcessResponse = enRETVAL.EN_ERROR
            End Select

        Catch exc As Exception
            ProcessResponse = enRETVAL.EN_EXCEPTION
        End Try

    End Function

    ''' <summary>
    ''' Parses a signal-quality reply. With OK following, the text from "CSQ:" to OK is cut at its
    ''' last comma, and the one or two digits ending it are raised as ATCommand_Signalquality; the
    ''' buffer is then cut past OK and the head retired. If no comma is present, nothing is raised,
    ''' but the reply is still consumed. This function has no Try, so exceptions go to
    ''' ProcessResponse.
    ''' </summary>
    Private Function ProcessResponseComponentCSQ(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT
        Dim strSignalQuality As String
        Dim intPosLast As Integer

        enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

        Select Case enCommandResponsComponent_InResponsePosition2

            '' something went wrong
            '' reading value of signal quality can not be done
            '' therefore there is nothing to display
            '' result in error

            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
                ' A value of 3 marks the reply as started but not yet closed by another token.
                structATCommandIDStatus.intCSQ = 3
                ProcessResponseComponentCSQ = enRETVAL.EN_INCOMPLETE


            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                structATCommandIDStatus.intCSQ = 1
                ''====================================================================
                strSignalQuality = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para), intarrayPosition(enCommandResponsComponent_InResponsePosition2) - intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))
                ' Example: "CSQ: 23,99" plus line ends. The last comma sits before 99, leaving
                ' "CSQ: 23", whose two trailing digits give "23". "CSQ: 5,99" gives "5".
                intPosLast = strSignalQuality.LastIndexOf(",")

                '' if last comma is found trim the string up to intPosLast
                If intPosLast >= 0 Then

                    strSignalQuality = strSignalQuality.Substring(0, intPosLast)
                    ' If the text before the comma does not end in a digit, it is raised
                    ' unchanged, including the "CSQ:" prefix.
                    If Char.IsNumber(strSignalQuality.Chars(strSignalQuality.Length - 1)) = True Then
                        If Char.IsNumber(strSignalQuality.Chars(strSignalQuality.Length - 2)) = True Then
                            strSignalQuality = strSignalQuality.Substring(strSignalQuality.Length - 2)
                        Else
                            strSignalQuality = strSignalQuality.Substring(strSignalQuality.Length - 1)
                        End If

                    End If

                    If strSignalQuality.Length > 0 Then
                        RaiseEvent ATCommand_Signalquality(strSignalQuality)
                    End If

                End If

                '' strip end of response from current response
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)
                ' Retires the current head if it has been sent; when that head is the CSQ command,
                ' its dedupe flag is cleared too.
                ATCommandDone(enRETVAL.EN_OK)
                ProcessResponseComponentCSQ = enRETVAL.EN_OK

            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                ' ERROR is consumed, but ATCommandDone is not called, so the head stays until
                ' OnATCommandTimeoutTimerTick retires it.
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                structATCommandIDStatus.intCSQ = 0
                ProcessResponseComponentCSQ = enRETVAL.EN_OK

            Case Else
                structATCommandIDStatus.intCSQ = 0
                ' The following token is kept in the buffer, so the next pass in OnResponse
                ' handles it.
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                ProcessResponseComponentCSQ = enRETVAL.EN_ERROR
        End Select


    End Function


    ''' <summary>
    ''' Parses a storage reply between "CPMS:" and OK into objclsPhoneSettingData. Text containing
    ''' ')' is read as a list of supported storages, and only the part before the first ')' is
    ''' checked for MT, ME and SM to set each StorageExist flag. Text without ')' makes the storage
    ''' name appearing first the CURRENTPHONEREADSTORAGE, and its maximum index comes from
    ''' GetStorageIndexMax. An exception clears the whole buffer.
    ''' </summary>
    Private Function ProcessResponseComponentCPMS(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL

        Try
            Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT
            Dim strCPMSSupportStorage As String
            Dim intPosition As Integer
            Dim intPosMT As Integer, intPosSM As Integer, intPosME As Integer
            Dim boFound As Boolean = False


            enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

            Select Case enCommandResponsComponent_InResponsePosition2

                '' something went wrong
                '' the storage answer is not complete yet

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
                    ' A value of 3 marks the storage reply as still incomplete.
                    structATCommandIDStatus.intCPMS = 3
                    ProcessResponseComponentCPMS = enRETVAL.EN_INCOMPLETE
                    Exit Function


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                    structATCommandIDStatus.intCPMS = 1

                    boFound = False

                    ''====================================================================
                    strCPMSSupportStorage = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para), intarrayPosition(enCommandResponsComponent_InResponsePosition2) - intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))
                    ' Example: text up to OK reading CPMS: ("SM","ME"),(...) is cut to CPMS:
                    ' ("SM","ME". MT is then marked absent, and SM and ME present; later groups
                    ' are never examined.
                    intPosition = strCPMSSupportStorage.IndexOf(")")

                    If intPosition < 0 Then

                        intPosMT = strCPMSSupportStorage.IndexOf("MT")
                        intPosSM = strCPMSSupportStorage.IndexOf("SM")
                        intPosME = strCPMSSupportStorage.IndexOf("ME")

                        ' A value of 65536 stands for "not present" and exceeds any index in the
                        ' text, so a missing name never wins the earliest-position comparison.
                        If intPosMT < 0 Then intPosMT = 65536
                        If intPosSM < 0 Then intPosSM = 65536
                        If intPosME < 0 Then intPosME = 65536


                        ' MT wins ties. If no name is present, all three are 65536; MT wins the
                        ' comparison, but the check inside skips any update, so nothing changes.
                        ' Example: SM at 7 and ME at 12 with MT absent: MT is 65536, so the test
                        ' below picks SM, since ME at 12 is not <= SM at 7.
                        If intPosMT <= intPosSM AndAlso intPosMT <= intPosME Then
                            boFound = True
                            If intPosMT < 65536 Then
                                objclsPhoneSettingData.CURRENTPHONEREADSTORAGE = "MT"
                                objclsPhoneSettingData.StorageIndexMax_MT = GetStorageIndexMax(strCPMSSupportStorage)
                            End If
                        End If

                        ' Between ME and SM the earlier one is chosen, and ME wins on equal
                        ' positions.
                        If boFound = False Then
                            If intPosME <= intPosSM Then
                                objclsPhoneSettingData.CURRENTPHONEREADSTORAGE = "ME"
                                objclsPhoneSettingData.StorageIndexMax_ME = GetStorageIndexMax(strCPMSSupportStorage)
                            Else
                                objclsPhoneSettingData.CURRENTPHONEREADSTORAGE = "SM"
                                objclsPhoneSettingData.StorageIndexMax_SM = GetStorageIndexMax(strCPMSSupportStorage)
                            End If
                        End If

                    Else
                        strCPMSSupportStorage = strCPMSSupportStorage.Substring(0, intPosition)
                        intPosition = strCPMSSupportStorage.IndexOf("MT")
                        If intPosition < 0 Then
                            objclsPhoneSettingData.StorageExist_MT = PhoneSettingData.enAVAILABLE.EN_NO
                        Else
                            objclsPhoneSettingData.StorageExist_MT = PhoneSettingData.enAVAILABLE.EN_YES
                        End If

                        intPosition = strCPMSSupportStorage.IndexOf("ME")
                        If intPosition < 0 Then
                            objclsPhoneSettingData.StorageExist_ME = PhoneSettingData.enAVAILABLE.EN_NO
                        Else
                            objclsPhoneSettingData.StorageExist_ME = PhoneSettingData.enAVAILABLE.EN_YES
                        End If

                        intPosition = strCPMSSupportStorage.IndexOf("SM")
                        If intPosition < 0 Then
                            objclsPhoneSettingData.StorageExist_SM = PhoneSettingData.enAVAILABLE.EN_NO
                        Else
                            objclsPhoneSettingData.StorageExist_SM = PhoneSettingData.enAVAILABLE.EN_YES
                        End If

                    End If

                    ' Consumed through OK, and the head is retired.
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)
                    ATCommandDone(enRETVAL.EN_OK)
                    ProcessResponseComponentCPMS = enRETVAL.EN_OK
                    Exit Function

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                    ' ERROR is consumed with code 0, and the head is left for the timeout.
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                    structATCommandIDStatus.intCPMS = 0
                    ProcessResponseComponentCPMS = enRETVAL.EN_OK
                    Exit Function

                Case Else
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                    structATCommandIDStatus.intCPMS = 0

                    ProcessResponseComponentCPMS = enRETVAL.EN_ERROR
                    Exit Function
            End Select

        Catch exc As Exception

            structATCommandIDStatus.intCPMS = 0
            ' Any exception drops the whole buffer, not just this reply.
            strResponse = ""
            ProcessResponseComponentCPMS = enRETVAL.EN_EXCEPTION
        End Try

    End Function


    ''' <summary>
    ''' Returns the fourth field of the text split at every comma and every space, with empty fields
    ''' counted, converted by CInt. It returns 0 when there are fewer than four fields or the fourth
    ''' is not numeric. Example: CPMS: "SM",3,30 splits into CPMS:, "SM", 3 and 30, and yields 30.
    ''' </summary>
    Private Function GetStorageIndexMax(ByVal strWork As String) As Integer
        Dim intWork As Integer
        Dim strArray As String()
        Dim strDelimiter As String
        Dim arCharDelimiters As Char()
        Dim newString As System.Text.StringBuilder

        strDelimiter = ", "
        arCharDelimiters = strDelimiter.ToCharArray()
        newString = New System.Text.StringBuilder
        Try
            strArray = strWork.Split(arCharDelimiters)

            intWork = CInt(strArray(3))
            Return (intWork)

        Catch exc As Exception
            Return (0)
        End Try
    End Function

    ''' <summary>
    ''' Tracks a send through the prompt step and the final reply. A following OK raises
    ''' ATCommand_OnSMSSend(1), ERROR raises it with 0, and any other token also raises 0 after the
    ''' buffer is cut up to that token. In all three cases ATCommandDone retires the head if it has
    ''' been sent.
    ''' </summary>
    Private Function ProcessResponseComponentCMGS(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT

        Try
            '''' check the '> ' sign. if it exist strip it as that is the end text from the other side

            Dim intIntermediatePromptPos As Integer
            ' The prompt is searched for across the whole buffer, not only after the CMGS token.
            intIntermediatePromptPos = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CMGS_PHONENO)

            enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

            Select Case enCommandResponsComponent_InResponsePosition2

                '' something went wrong
                '' cmgs is not complete

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST

                    ' No token follows CMGS, but the prompt is present: the prompt step is treated
                    ' as this command's answer.
                    If intIntermediatePromptPos >= 0 Then
                        structATCommandIDStatus.intCMGS = 3
                        ' Only the '>' is removed, so the prompt cannot match again. The re-parse
                        ' that follows finds CMGS with nothing after it and stops with
                        ' EN_INCOMPLETE until the final reply arrives.
                        strResponse = strResponse.Remove(intIntermediatePromptPos, 1)
                        ' Retiring the head now lets the next timer tick send the following queued
                        ' command while the final reply is still outstanding.
                        ATCommandDone(enRETVAL.EN_OK)
                        ProcessResponseComponentCMGS = enRETVAL.EN_OK
                        Exit Function
                    End If
                    ' Neither a closing token nor a prompt yet, so the text waits.
                    ProcessResponseComponentCMGS = enRETVAL.EN_INCOMPLETE

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                    structATCommandIDStatus.intCMGS = 1
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)
                    ' If the item sent after the prompt is now the head, this call retires it.
                    ATCommandDone(enRETVAL.EN_OK)
                    RaiseEvent ATCommand_OnSMSSend(enRETVAL.EN_OK)
                    ProcessResponseComponentCMGS = enRETVAL.EN_OK
                    Exit Function


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                    structATCommandIDStatus.intCMGS = 0
                    ATCommandDone(enRETVAL.EN_OK)
                    RaiseEvent ATCommand_OnSMSSend(enRETVAL.EN_ERROR)
                    ProcessResponseComponentCMGS = enRETVAL.EN_OK
                    Exit Function

                Case Else
                    structATCommandIDStatus.intCMGS = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                    ATCommandDone(enRETVAL.EN_ERROR)
                    RaiseEvent ATCommand_OnSMSSend(enRETVAL.EN_ERROR)
                    ProcessResponseComponentCMGS = enRETVAL.EN_ERROR
                    Exit Function
            End Select

        Catch exc As Exception
            structATCommandIDStatus.intCMGS = 0
            strResponse = ""
            ProcessResponseComponentCMGS = enRETVAL.EN_EXCEPTION
        End Try

    End Function

    ''' <summary>
    ''' Reads one stored message. With OK following, it splits the text at ':', '=', ',', CR and LF,
    ''' decodes the PDU field through objclsPDUSMSCoding.DecodeIncomingPDUSMS, and stores the result
    ''' with objvsclsSMS.SMSReadAdd under CURRENTPHONEREADSTORAGE. If the active profile uses text
    ''' mode, the reply is consumed without storing. The message index comes from the echo when
    ''' "CMGR=" appears before "CMGR:"; otherwise "1" is used. An exception clears the buffer.
    ''' </summary>
    Private Function ProcessResponseComponentCMGR(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT
        Dim boCMGRFoundEcho As Boolean
        Dim intCMGREchoPosition As Integer
        Dim strws As String
        Dim strdelimiters As String
        Dim arCharsDelimiters As Char()
        Dim arDelimitedStrings As String()
        Dim strSMSCoded As String
        Dim intStatusSMS As Integer
        Dim intNoOctets As Integer
        Dim strPhoneNO As String, strSMS As String, strPhoneSoft As String
        Dim intSMSCSAddrTypeOfAddress As Integer
        Dim boAccepted As Boolean
        Dim enSMSCodeModus As ConnectionConfigData.enSMSCODEMODUS

        Try

            boCMGRFoundEcho = False


            enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))
            ' The echo is searched for in an upper-cased copy, so a lower-case echo also counts,
            ' while "CMGR:" itself is still matched case-sensitively.
            intCMGREchoPosition = FindStringPositionInText(strResponse.ToUpper, C_RESPONSECOMPONENT_CMGR_ECHO)

            Select Case enCommandResponsComponent_InResponsePosition2


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
                    ''' if we have incoming sms the cmgr=1 is not there, and we will not get a reply and this gets stuck.
                    structATCommandIDStatus.intCMGR = 3
                    ProcessResponseComponentCMGR = enRETVAL.EN_INCOMPLETE
                    Exit Function


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                    structATCommandIDStatus.intCMGR = 1
                    ' The echo only counts when it comes before the "CMGR:" line.
                    If intCMGREchoPosition >= 0 Then
                        If intCMGREchoPosition < intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGR) Then
                            boCMGRFoundEcho = True
                        End If
                    End If

                    arDelimitedStrings = Nothing
                    strdelimiters = ":=," & vbCrLf
                    arCharsDelimiters = strdelimiters.ToCharArray
                    If boCMGRFoundEcho = True Then
                        ' Example with echo: CMGR=3, CR CR LF, +CMGR: 0,,25, CR LF, then the PDU
                        ' line. This splits into CMGR, 3, '', '', +CMGR, ' 0', '', 25, '', PDU.
                        ' Field 1 is the index 3, field 5 is the status 0 and field 9 is the PDU.
                        strws = strResponse.Substring(intCMGREchoPosition, intarrayPosition(enCommandResponsComponent_InResponsePosition2) - intCMGREchoPosition)
                        arDelimitedStrings = strws.Split(arCharsDelimiters)

                        If objConnectionConfigData.ProfileActiveSMSCodeMode <> ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_TEXT Then
                            strPhoneNO = ""
                            strPhoneSoft = ""
                            strSMSCoded = ""
                            intStatusSMS = 4
                            boAccepted = True
                            strSMS = ""
                            intNoOctets = 0
                            intSMSCSAddrTypeOfAddress = 0

                            Try
                                ' Val skips the leading space and reads the digits, so " 0" gives
                                ' 0. A missing field throws, and the status stays at 4.
                                intStatusSMS = Val(arDelimitedStrings(5))
                            Catch exc As Exception
                                '' do nothing at this stage
                                intStatusSMS = 4
                            End Try
                            ' The variables after the PDU field are passed to the decoder and
                            ' then, together with the index and status, to SMSReadAdd.
                            objclsphoneDeviceLevel.objclsPDUSMSCoding.DecodeIncomingPDUSMS(arDelimitedStrings(9), strPhoneNO, strPhoneSoft, strSMSCoded, enSMSCodeModus, boAccepted, strSMS, intNoOctets, intSMSCSAddrTypeOfAddress)
                            objvsclsSMS.SMSReadAdd(arDelimitedStrings(1), strPhoneNO, strPhoneSoft, strSMSCoded, intStatusSMS, objclsPhoneSettingData.CURRENTPHONEREADSTORAGE, enSMSCodeModus, boAccepted, strSMS, intNoOctets, intSMSCSAddrTypeOfAddress)
                        End If
                    Else
                        ' Example without echo: CMGR: 0,,25, CR LF, then the PDU gives CMGR, ' 0',
                        ' '', 25, '', PDU. The status is field 1 and the PDU is field 5.
                        strws = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para), intarrayPosition(enCommandResponsComponent_InResponsePosition2) - intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

                        arDelimitedStrings = strws.Split(arCharsDelimiters)

                        If objConnectionConfigData.ProfileActiveSMSCodeMode <> ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_TEXT Then
                            strPhoneNO = ""
                            strPhoneSoft = ""
                            strSMSCoded = ""
                            intStatusSMS = 4
                            boAccepted = True
                            strSMS = ""
                            intNoOctets = 0
                            intSMSCSAddrTypeOfAddress = 0

                            Try
                                intStatusSMS = Val(arDelimitedStrings(1))
                            Catch exc As Exception
                                '' do nothing at this stage
                                intStatusSMS = 4
                            End Try
                            '' no echo with the index, the sms index is taken as 1
                            objclsphoneDeviceLevel.objclsPDUSMSCoding.DecodeIncomingPDUSMS(arDelimitedStrings(5), strPhoneNO, strPhoneSoft, strSMSCoded, enSMSCodeModus, boAccepted, strSMS, intNoOctets, intSMSCSAddrTypeOfAddress)
                            objvsclsSMS.SMSReadAdd("1", strPhoneNO, strPhoneSoft, strSMSCoded, intStatusSMS, objclsPhoneSettingData.CURRENTPHONEREADSTORAGE, enSMSCodeModus, boAccepted, strSMS, intNoOctets, intSMSCSAddrTypeOfAddress)
                        End If
                    End If
                    ' Consumed through OK, and the head is retired, whichever coding mode is
                    ' active.
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)
                    ATCommandDone(enRETVAL.EN_OK)
                    '' no other atcommand are allowed when sms are read.
                    ProcessResponseComponentCMGR = enRETVAL.EN_OK
                    Exit Function


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                    ' ERROR is consumed with code 0, and the head is left for the timeout.
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                    structATCommandIDStatus.intCMGR = 0
                    ProcessResponseComponentCMGR = enRETVAL.EN_OK
                    Exit Function

                Case Else
                    structATCommandIDStatus.intCMGR = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                    ProcessResponseComponentCMGR = enRETVAL.EN_ERROR
                    Exit Function
            End Select

            '''''
        Catch exc As Exception

            structATCommandIDStatus.intCMGR = 0
            strResponse = ""
            ProcessResponseComponentCMGR = enRETVAL.EN_EXCEPTION
        End Try

    End Function


    ''' <summary>
    ''' Handles "+CMGL=" when the buffer holds no "+CMGL:" record. On a following OK, the head is
    ''' retired, and any request state, or EN_ERROR_ON_REQUEST_ALL_SMS, becomes EN_NOT_RUNNING with
    ''' polling off, which unblocks CarryOutATCommand. On ERROR it raises
    ''' ATCommand_OnSMSReadAllFinished(0) and moves a request state to its error state. Another
    ''' token or an exception does the same mapping without the event. The ERROR path does not
    ''' retire the head.
    ''' </summary>
    Private Function ProcessResponseComponentCMGLNoEntry(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT

        Try
            enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

            Select Case enCommandResponsComponent_InResponsePosition2
                ' conditions that allows a cmgl ok, to mean 
                ' done some cmgl read all or read unread etc. probably time to read time
                ' call into serial 
                ' clause 1. CBC, CMGR (read first missed call) CMGL READ ALL / UNREAD (response No entry)
                ' clause 2. CSQ CCLK
                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
                    ' A value of 3 marks the listing reply as still incomplete.
                    structATCommandIDStatus.intCMGL = 3
                    ProcessResponseComponentCMGLNoEntry = enRETVAL.EN_INCOMPLETE
                    Exit Function


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                    structATCommandIDStatus.intCMGL = 1

                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)
                    ATCommandDone(enRETVAL.EN_OK)
                    ' Unlike ProcessResponseComponentCMGL, this also finishes an unread listing.
                    If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS Then
                        propATCommandCMGLState = enATCMGLStatus.EN_NOT_RUNNING
                        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                    Else
                        If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then
                            propATCommandCMGLState = enATCMGLStatus.EN_NOT_RUNNING
                            objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                        Else
                            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then
                                propATCommandCMGLState = enATCMGLStatus.EN_NOT_RUNNING
                                objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                            Else
                                If propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS Then
                                    propATCommandCMGLState = enATCMGLStatus.EN_NOT_RUNNING
                                    objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)

                                End If
                            End If
                        End If
                    End If
                    ProcessResponseComponentCMGLNoEntry = enRETVAL.EN_OK
                    Exit Function

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                    RaiseEvent ATCommand_OnSMSReadAllFinished(enRETVAL.EN_ERROR)
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                    ' enRETVAL.EN_ERROR is 0, the same failure code the other handlers write.
                    structATCommandIDStatus.intCMGL = enRETVAL.EN_ERROR
                    If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS Then
                        propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_UNREAD_SMS
                        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                    Else
                        If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then
                            propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_READ_SMS
                            objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                        Else
                            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then
                                propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS
                                objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                            Else
                                ' Already in the all-messages error state, so the state is kept
                                ' and only the polling timer is switched off.
                                If propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS Then
                                    propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS
                                    objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                                End If
                            End If
                        End If
                    End If

                    ProcessResponseComponentCMGLNoEntry = enRETVAL.EN_OK
                    Exit Function

                Case Else
                    ' Cut up to the following token, which the next pass handles.
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                    structATCommandIDStatus.intCMGL = enRETVAL.EN_ERROR
                    If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS Then
                        propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_UNREAD_SMS
                        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                    Else
                        If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then
                            propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_READ_SMS
                            objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                        Else
                            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then
                                propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS
                                objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                            End If
                        End If
                    End If

                    ProcessResponseComponentCMGLNoEntry = enRETVAL.EN_ERROR
                    Exit Function
            End Select


        Catch exc As Exception
            ' The exception path applies the same state mapping as an unexpected token, but drops
            ' the whole buffer.
            structATCommandIDStatus.intCMGL = enRETVAL.EN_ERROR
            strResponse = ""
            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS Then
                propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_UNREAD_SMS
                objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
            Else
                If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then
                    propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_READ_SMS
                    objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                Else
                    If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then
                        propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS
                        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                    End If
                End If
            End If

            ProcessResponseComponentCMGLNoEntry = enRETVAL.EN_EXCEPTION
        End Try

    End Function


    ''' <summary>
    ''' Stores every message record of a listing reply. The text from the first "+CMGL:" to OK is
    ''' cut into records at each later "+CMGL:". Each record is split at ':', '=', ',', CR and LF,
    ''' its PDU decoded, and the message stored with SMSReadAdd under CURRENTPHONEREADSTORAGE. The
    ''' buffer is then cut past OK and the head retired. ERROR, other tokens and exceptions move a
    ''' request state to its error state, and an exception also clears the whole buffer.
    ''' </summary>
    Private Function ProcessResponseComponentCMGL(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT
        Dim boOK As Boolean
        Dim strws As String
        Dim strdelimiters As String
        Dim arCharsDelimiters As Char()
        Dim arDelimitedStrings As String()
        Dim strSMSCoded As String
        Dim intNoOctets As Integer
        Dim strPhoneNO As String, strSMS As String, strPhoneSoft As String
        Dim intSMSCSAddrTypeOfAddress As Integer
        Dim boAccepted As Boolean
        Dim enSMSCodeModus As ConnectionConfigData.enSMSCODEMODUS
        Dim intStatusSMS As Integer
        Dim intCMGLPatternFound As Integer
        Dim strSMSRecord As String
        Dim intStringPositionResponseBegin As Integer


        Try
            enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

            Select Case enCommandResponsComponent_InResponsePosition2

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
                    ' A value of 3 marks the listing as still incomplete; records are only read
                    ' once OK has arrived.
                    structATCommandIDStatus.intCMGL = 3
                    ProcessResponseComponentCMGL = enRETVAL.EN_INCOMPLETE
                    Exit Function


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                    structATCommandIDStatus.intCMGL = 1
                    boOK = False
                    arDelimitedStrings = Nothing
                    strdelimiters = ":=," & vbCrLf
                    arCharsDelimiters = strdelimiters.ToCharArray

                    '' read all sms records contained in buffer
                    strSMSRecord = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para), intarrayPosition(enCommandResponsComponent_InResponsePosition2) - intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

                    ' Records are always cut from the front of strSMSRecord, so each search starts
                    ' at 1 to skip the "+CMGL:" that the current record begins with.
                    intStringPositionResponseBegin = 0

                    Do While boOK = False

                        '' get the next cmgl= response
                        intCMGLPatternFound = FindStringPositionInTextFromPosition(strSMSRecord, C_RESPONSECOMPONENT_CMGL, intStringPositionResponseBegin + 1)

                        '' if cmgl not found then we are at the end of the record
                        '' the end of record is signalled by size of strSMSRecord
                        If intCMGLPatternFound < 0 Then
                            ' Last record: it runs to the end of the text minus its final
                            ' character, and the loop ends after it.
                            intCMGLPatternFound = strSMSRecord.Length - 1
                            boOK = True
                        End If

                        strws = strSMSRecord.Substring(intStringPositionResponseBegin, intCMGLPatternFound - intStringPositionResponseBegin)

                        arDelimitedStrings = Nothing
                        ' Example: +CMGL: 1,0,,25, CR LF, then the PDU splits into +CMGL, ' 1', 0,
                        ' '', 25, '', PDU. Field 1 is the index, kept with its leading space,
                        ' field 2 is the status and field 6 is the PDU. A record with fewer than
                        ' seven fields throws at the decoder call, and the outer Catch clears the
                        ' whole buffer.
                        arDelimitedStrings = strws.Split(arCharsDelimiters)
                        strPhoneNO = ""
                        strPhoneSoft = ""
                        strSMSCoded = ""
                        intStatusSMS = 4
                        boAccepted = True
                        strSMS = ""
                        intNoOctets = 0
                        intSMSCSAddrTypeOfAddress = 0

                        Try
                            ' The record status goes into intStatusSMS and is passed on as
                            ' the status argument; it is 4 when the field is missing.
                            intStatusSMS = Val(arDelimitedStrings(2))
                        Catch exc As Exception
                            '' do nothing at this stage
                            intStatusSMS = 4
                        End Try
                        objclsphoneDeviceLevel.objclsPDUSMSCoding.DecodeIncomingPDUSMS(arDelimitedStrings(6), strPhoneNO, strPhoneSoft, strSMSCoded, enSMSCodeModus, boAccepted, strSMS, intNoOctets, intSMSCSAddrTypeOfAddress)
                        objvsclsSMS.SMSReadAdd(arDelimitedStrings(1), strPhoneNO, strPhoneSoft, strSMSCoded, intStatusSMS, objclsPhoneSettingData.CURRENTPHONEREADSTORAGE, enSMSCodeModus, boAccepted, strSMS, intNoOctets, intSMSCSAddrTypeOfAddress)
                        '' adjust strSMSRecord to read  next cmgl record
                        strSMSRecord = strSMSRecord.Substring(intCMGLPatternFound)
                        ' strSMSRecord has just been cut at the next record, which now starts at
                        ' index 0.
                        intStringPositionResponseBegin = 0

                    Loop

                    '' remove record from response stream
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)
                    ' Retires the head once all records are stored.
                    ATCommandDone(enRETVAL.EN_OK)
                    ' Only read and all-messages listings end here. An EN_REQUEST_UNREAD_SMS state
                    ' stays set, and CarryOutATCommand keeps refusing to send while it does.
                    If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then
                        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                        propATCommandCMGLState = enATCMGLStatus.EN_NOT_RUNNING
                    Else
                        If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then
                            objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                            propATCommandCMGLState = enATCMGLStatus.EN_NOT_RUNNING
                        End If
                    End If
                    ProcessResponseComponentCMGL = enRETVAL.EN_OK
                    Exit Function


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                    ' Listeners get 0 (EN_ERROR). The head is not retired here and waits for the
                    ' timeout.
                    RaiseEvent ATCommand_OnSMSReadAllFinished(enRETVAL.EN_ERROR)
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                    structATCommandIDStatus.intCMGL = 0
                    If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS Then
                        propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_UNREAD_SMS
                        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                    Else
                        If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then
                            propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_READ_SMS
                            objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                        Else
                            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then
                                propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS
                                objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                            Else
                                If propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS Then
                                    propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS
                                    objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                                End If
                            End If
                        End If
                    End If

                    ProcessResponseComponentCMGL = enRETVAL.EN_OK
                    Exit Function

                Case Else
                    ' Cut up to the following token, which the next pass handles; any request
                    ' state becomes its error state.
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                    structATCommandIDStatus.intCMGL = 0
                    If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS Then
                        propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_UNREAD_SMS
                        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                    Else
                        If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then
                            propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_READ_SMS
                            objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                        Else
                            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then
                                propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS
                                objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                            End If
                        End If
                    End If

                    ProcessResponseComponentCMGL = enRETVAL.EN_ERROR
                    Exit Function
            End Select


        Catch exc As Exception
            structATCommandIDStatus.intCMGL = 0
            strResponse = ""
            If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_UNREAD_SMS Then
                propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_UNREAD_SMS
                objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
            Else
                If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_READ_SMS Then
                    propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_READ_SMS
                    objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                Else
                    If propATCommandCMGLState = enATCMGLStatus.EN_REQUEST_ALL_SMS Then
                        propATCommandCMGLState = enATCMGLStatus.EN_ERROR_ON_REQUEST_ALL_SMS
                        objclsphoneDeviceLevel.ComPollingTimer_Enable(False, 0)
                    End If
                End If
            End If

            ProcessResponseComponentCMGL = enRETVAL.EN_EXCEPTION
        End Try

    End Function

    ''' <summary>
    ''' Reports an incoming caller: the first double-quoted string after "CLIP:" is raised as
    ''' ATCommand_OnIncomingCall. Without both quotes it returns EN_INCOMPLETE and keeps the text,
    ''' and it never retires the queue head. Example: for CLIP: "123",145,,,,0 the quotes sit at 6
    ''' and 10, and the number is the 3 characters from 7. The buffer keeps ",145,,,,0 from index
    ''' 10, which the replace below reduces to a lone quote.
    ''' </summary>
    Private Function ProcessResponseComponentCLIPIncoming(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL

        Try
            Dim intPos1 As Integer
            Dim intPos2 As Integer
            Dim strPhoneNo As String
            ' strPhoneNo starts at the "CLIP:" token, so the quote positions found below are
            ' relative to that token.
            strPhoneNo = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

            intPos1 = strPhoneNo.IndexOf("""")

            If intPos1 < 0 Then
                ProcessResponseComponentCLIPIncoming = enRETVAL.EN_INCOMPLETE
                Exit Function
            End If

            Try
                intPos2 = strPhoneNo.IndexOf("""", intPos1 + 1)
            Catch exc As Exception
                '' incomplete
                ProcessResponseComponentCLIPIncoming = enRETVAL.EN_INCOMPLETE
                Exit Function

            End Try

            If intPos2 < 0 Then
                '' incomplete
                ProcessResponseComponentCLIPIncoming = enRETVAL.EN_INCOMPLETE
                Exit Function
            End If

            Try
                strPhoneNo = strPhoneNo.Substring(intPos1 + 1, intPos2 - (intPos1 + 1))
            Catch exc As Exception
                strResponse = ""
                ProcessResponseComponentCLIPIncoming = enRETVAL.EN_ERROR
                Exit Function

            End Try

            RaiseEvent ATCommand_OnIncomingCall(strPhoneNo)
            ' Everything before the closing quote is dropped, including any text ahead of "CLIP:";
            ' the quote itself stays.
            strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + intPos2)
            ' The exact text ",145,,,,0" is removed wherever it occurs in the rest of the buffer.
            ' A lone quote left over has no letter or digit, so the next pass clears it.
            strResponse = strResponse.Replace(",145,,,,0", "")
            ProcessResponseComponentCLIPIncoming = enRETVAL.EN_OK

        Catch exc As Exception
            strResponse = ""
            ProcessResponseComponentCLIPIncoming = enRETVAL.EN_EXCEPTION
        End Try


    End Function

    ''' <summary>
    ''' Reports a new stored message from an unsolicited CMTI line. The whole buffer, not just the
    ''' part after the token, is split at ':', ',' and '"', and fields 2 and 4 are raised as storage
    ''' and index through ATCommand_OnSMSReceived. Example: +CMTI: "SM",3 splits into +CMTI, ' ',
    ''' SM, '', 3, giving SM and 3. Field 4 runs to the next delimiter, so line ends or later text
    ''' stay attached. Fewer than five fields return EN_INCOMPLETE, and the queue head is never
    ''' retired.
    ''' </summary>
    Private Function ProcessResponseComponentCMTI(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Try
            Dim strArray As String()
            Dim strDelimiter As String
            Dim arCharDelimiters As Char()
            Dim newString As System.Text.StringBuilder

            strArray = Nothing
            strDelimiter = ":,"""
            arCharDelimiters = strDelimiter.ToCharArray()
            newString = New System.Text.StringBuilder
            strArray = strResponse.Split(arCharDelimiters)
            Try
                '' strArray(0)="+cmti
                '' strArray(1)="SM"
                '' strArray(2)="1"
                '' strArray(3)=""
                '' strArray(4)="55"
                RaiseEvent ATCommand_OnSMSReceived(strArray(2), strArray(4))

            Catch exc As Exception
                ProcessResponseComponentCMTI = enRETVAL.EN_INCOMPLETE
                Exit Function
            End Try

            ' Only the text through "CMTI:" is removed; the storage and index text stays in the
            ' buffer for later passes.
            strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_CMTI.Length)
            ProcessResponseComponentCMTI = enRETVAL.EN_OK
        Catch exc As Exception
            ProcessResponseComponentCMTI = enRETVAL.EN_EXCEPTION
        End Try

    End Function


    ''' <summary>
    ''' Handles an unsolicited CMT line by raising ATCommand_Info with the buffer text in front of
    ''' the "CMT:" token, for example "AB+" for AB+CMT: ... It then removes the text through the
    ''' token. The message content after the token stays in the buffer for later passes, and the
    ''' queue head is untouched.
    ''' </summary>
    Private Function ProcessResponseComponentCMT(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Try
            Try
                RaiseEvent ATCommand_Info(strResponse.Substring(0, intarrayPosition(enCommandResponsComponent_InResponsePosition1Para)))

            Catch exc As Exception
                '' condition not removed from the buffer
                ProcessResponseComponentCMT = enRETVAL.EN_INCOMPLETE
                Exit Function
            End Try

            strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_CMT.Length)

            ProcessResponseComponentCMT = enRETVAL.EN_OK
        Catch exc As Exception
            ProcessResponseComponentCMT = enRETVAL.EN_EXCEPTION
        End Try

    End Function

    ''' <summary>
    ''' Treats the clock reply as the end of an SMS read cycle. OK raises
    ''' ATCommand_OnSMSReadAllFinished(1), cuts past OK and retires the head. ERROR raises the same
    ''' event, also with 1, consumes through ERROR, and leaves the head for the timeout. The clock
    ''' value itself is not parsed. This function has no Try, so exceptions go to ProcessResponse.
    ''' </summary>
    Private Function ProcessResponseComponentCCLK(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT

        enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

        Select Case enCommandResponsComponent_InResponsePosition2

            '' something went wrong
            '' the clock answer is not complete yet

            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
                ' A value of 3 marks the clock reply as still incomplete.
                structATCommandIDStatus.intCCLK = 3
                ProcessResponseComponentCCLK = enRETVAL.EN_INCOMPLETE

            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                structATCommandIDStatus.intCCLK = 1
                ''====================================================================
                RaiseEvent ATCommand_OnSMSReadAllFinished(enRETVAL.EN_OK)
                ''''================================================================
                '' strip end of response from current response
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)
                ATCommandDone(enRETVAL.EN_OK)
                ProcessResponseComponentCCLK = enRETVAL.EN_OK

            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                RaiseEvent ATCommand_OnSMSReadAllFinished(enRETVAL.EN_OK)
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                structATCommandIDStatus.intCCLK = 0
                ProcessResponseComponentCCLK = enRETVAL.EN_OK

            Case Else
                structATCommandIDStatus.intCCLK = 0
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                ProcessResponseComponentCCLK = enRETVAL.EN_ERROR
        End Select


    End Function

    ''' <summary>
    ''' Parses a battery reply: from the text between "CBC:" and OK, it takes up to three digits
    ''' right after the first comma and raises them as ATCommand_BatteryCharge. It then cuts past OK
    ''' and retires the head. ERROR is consumed without retiring the head, and any other token is
    ''' left for the next pass.
    ''' </summary>
    Private Function ProcessResponseComponentCBC(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT


        enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

        Select Case enCommandResponsComponent_InResponsePosition2

            '' something went wrong
            '' the battery charge answer is not complete yet

            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
                structATCommandIDStatus.intCBC = 3
                ProcessResponseComponentCBC = enRETVAL.EN_INCOMPLETE

            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                structATCommandIDStatus.intCBC = 1
                Dim strBatteryCharge As String

                Dim intLoop As Integer
                Dim intPosLast As Integer
                Dim boSuccess As Boolean
                ''===================
                strBatteryCharge = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para), intarrayPosition(enCommandResponsComponent_InResponsePosition2) - intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))
                intPosLast = strBatteryCharge.IndexOf(",")

                boSuccess = False

                '' if the comma is found take up to three digits after it
                If intPosLast >= 0 Then

                    ' Example: CBC: 0,85 followed by CR LF has its comma at 6. Digits are read
                    ' from 7 and stop at the CR at 9, giving "85". CBC: 0,100 stops after three
                    ' digits at 10 and gives "100". A non-digit right after the comma gives an
                    ' empty string and no event.
                    intPosLast = intPosLast + 1

                    intLoop = intPosLast
                    Do Until boSuccess = True

                        If strBatteryCharge.Length > intLoop Then
                            If Char.IsNumber(strBatteryCharge.Chars(intLoop)) = True Then
                                intLoop += 1
                            Else
                                boSuccess = True
                            End If
                        Else
                            boSuccess = True
                        End If

                        ' Caps the value at three digits even if more digits follow.
                        If intLoop >= intPosLast + 3 Then
                            boSuccess = True
                        End If

                    Loop
                    strBatteryCharge = strBatteryCharge.Substring(intPosLast, intLoop - intPosLast)

                    If strBatteryCharge.Length > 0 Then
                        RaiseEvent ATCommand_BatteryCharge(strBatteryCharge)
                    End If
                End If

                ''strip end of response from current response
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)
                ATCommandDone(enRETVAL.EN_OK)
                ProcessResponseComponentCBC = enRETVAL.EN_OK

            Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                structATCommandIDStatus.intCBC = 0

                ProcessResponseComponentCBC = enRETVAL.EN_OK

            Case Else
                structATCommandIDStatus.intCBC = 0
                strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                ProcessResponseComponentCBC = enRETVAL.EN_ERROR

        End Select

    End Function


    ''' <summary>
    ''' Confirms a deletion: every digit between the echoed "CMGD=" and the following OK is
    ''' concatenated, with separators dropped, and raised as ATCommand_OnDeleteSMS when any digit
    ''' was found. The buffer is then cut past OK and the head retired. Example: CMGD=12, CR CR LF,
    ''' before OK gives "12". ERROR is consumed without retiring the head.
    ''' </summary>
    Private Function ProcessResponseComponentCMGD(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL

        Try
            Dim enCommandResponsComponent_InResponsePosition2 As enCOMMANDRESPONSECOMPONENT
            Dim strDeletedIndex As String
            Dim strDeletedIndex_work As String
            Dim n As Integer

            enCommandResponsComponent_InResponsePosition2 = FindNextCommandResponsComponentPosition(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))

            Select Case enCommandResponsComponent_InResponsePosition2

                '' something went wrong
                '' the delete answer is not complete yet

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST
                    ' A value of 3 marks the delete reply as still incomplete.
                    structATCommandIDStatus.intCMGD = 3
                    ProcessResponseComponentCMGD = enRETVAL.EN_INCOMPLETE

                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_OK
                    structATCommandIDStatus.intCMGD = 1
                    strDeletedIndex = ""
                    strDeletedIndex_work = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para), intarrayPosition(enCommandResponsComponent_InResponsePosition2) - intarrayPosition(enCommandResponsComponent_InResponsePosition1Para))
                    For n = 0 To strDeletedIndex_work.Length - 1
                        If Char.IsNumber(strDeletedIndex_work.Chars(n)) Then
                            strDeletedIndex = strDeletedIndex & strDeletedIndex_work.Chars(n)
                        End If
                    Next n

                    If strDeletedIndex.Length > 0 Then

                        RaiseEvent ATCommand_OnDeleteSMS(strDeletedIndex)

                    End If

                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_OK.Length)

                    ATCommandDone(enRETVAL.EN_OK)

                    ProcessResponseComponentCMGD = enRETVAL.EN_OK


                Case enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2) + C_RESPONSECOMPONENT_ERROR.Length)
                    structATCommandIDStatus.intCMGD = 0
                    ProcessResponseComponentCMGD = enRETVAL.EN_OK

                Case Else
                    structATCommandIDStatus.intCMGD = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition2))
                    ProcessResponseComponentCMGD = enRETVAL.EN_ERROR
            End Select


        Catch exc As Exception
            structATCommandIDStatus.intCMGD = 0
            ProcessResponseComponentCMGD = enRETVAL.EN_ERROR
        End Try

    End Function

    ''' <summary>
    ''' Handles a bare OK that is the earliest token. The head's command ID only matters while a
    ''' reply is awaited. For ATZ, ATE, ATV1, CMGF, CLIP_SET and CNMI, the status is set to 1, the
    ''' buffer cut past OK and the head retired; CNMI also raises ATCommand_PhoneReady. For any
    ''' other head, or when no reply is awaited, the OK is discarded with EN_ERROR and the head
    ''' stays queued.
    ''' </summary>
    Private Function ProcessResponseComponentOK(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim structATCommandInQue As ATCOMMAND_STRUCT


        If enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_WAIT_RESPONSE Then

            ' Peek returns a copy of the head, and the queue does not change until ATCommandDone.
            structATCommandInQue = queueATCommand.Peek

            Select Case structATCommandInQue.intCommandID
                Case enCOMMAND_ID.COMMAND_ID_ATZ
                    structATCommandIDStatus.intATZ = 1
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_OK.Length)
                    ATCommandDone(enRETVAL.EN_OK)
                    ProcessResponseComponentOK = enRETVAL.EN_OK

                Case enCOMMAND_ID.COMMAND_ID_ATE
                    structATCommandIDStatus.intATE = 1
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_OK.Length)
                    ATCommandDone(enRETVAL.EN_OK)
                    ProcessResponseComponentOK = enRETVAL.EN_OK

                Case enCOMMAND_ID.COMMAND_ID_ATV1
                    structATCommandIDStatus.intATV1 = 1
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_OK.Length)
                    ATCommandDone(enRETVAL.EN_OK)
                    ProcessResponseComponentOK = enRETVAL.EN_OK

                Case enCOMMAND_ID.COMMAND_ID_CMGF
                    structATCommandIDStatus.intCMGF = 1
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_OK.Length)
                    ATCommandDone(enRETVAL.EN_OK)
                    ProcessResponseComponentOK = enRETVAL.EN_OK
                Case enCOMMAND_ID.COMMAND_ID_CLIP_SET
                    structATCommandIDStatus.intCLIP_Set = 1
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_OK.Length)
                    ATCommandDone(enRETVAL.EN_OK)
                    ProcessResponseComponentOK = enRETVAL.EN_OK
                Case enCOMMAND_ID.COMMAND_ID_CNMI
                    structATCommandIDStatus.intCNMI = 1
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_OK.Length)
                    ' PhoneReady is raised before the head is retired.
                    RaiseEvent ATCommand_PhoneReady()
                    ATCommandDone(enRETVAL.EN_OK)
                    ProcessResponseComponentOK = enRETVAL.EN_OK

                Case Else
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_OK.Length)
                    ProcessResponseComponentOK = enRETVAL.EN_ERROR
            End Select

        Else
            '' not waiting for a response
            strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_OK.Length)
            ' With no pending command, a stray OK is simply thrown away.
            ProcessResponseComponentOK = enRETVAL.EN_ERROR
        End If


    End Function

    ''' <summary>
    ''' Mirror of ProcessResponseComponentOK for a bare ERROR. For the same six commands it sets the
    ''' status to 0, cuts past ERROR, retires the head and returns EN_OK. For other heads, or when
    ''' no reply is pending, it discards the ERROR and returns EN_ERROR.
    ''' </summary>
    Private Function ProcessResponseComponentError(ByRef strResponse As String, ByRef enCommandResponsComponent_InResponsePosition1Para As enCOMMANDRESPONSECOMPONENT) As enRETVAL
        Dim structATCommandInQue As ATCOMMAND_STRUCT

        If enStatusAtCommandManager = enATCOMMANDMANAGER_STATUS.EN_WAIT_RESPONSE Then

            structATCommandInQue = queueATCommand.Peek

            Select Case structATCommandInQue.intCommandID
                Case enCOMMAND_ID.COMMAND_ID_ATZ
                    structATCommandIDStatus.intATZ = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_ERROR.Length)
                    ATCommandDone(enRETVAL.EN_ERROR)
                    ProcessResponseComponentError = enRETVAL.EN_OK

                Case enCOMMAND_ID.COMMAND_ID_ATE
                    structATCommandIDStatus.intATE = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_ERROR.Length)
                    ATCommandDone(enRETVAL.EN_ERROR)
                    ProcessResponseComponentError = enRETVAL.EN_OK

                Case enCOMMAND_ID.COMMAND_ID_ATV1
                    structATCommandIDStatus.intATV1 = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_ERROR.Length)
                    ATCommandDone(enRETVAL.EN_ERROR)
                    ProcessResponseComponentError = enRETVAL.EN_OK

                Case enCOMMAND_ID.COMMAND_ID_CMGF
                    structATCommandIDStatus.intCMGF = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_ERROR.Length)
                    ATCommandDone(enRETVAL.EN_ERROR)
                    ProcessResponseComponentError = enRETVAL.EN_OK
                Case enCOMMAND_ID.COMMAND_ID_CLIP_SET
                    structATCommandIDStatus.intCLIP_Set = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_ERROR.Length)
                    ATCommandDone(enRETVAL.EN_ERROR)
                    ProcessResponseComponentError = enRETVAL.EN_OK
                Case enCOMMAND_ID.COMMAND_ID_CNMI
                    structATCommandIDStatus.intCNMI = 0
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_ERROR.Length)
                    ' PhoneReady is raised even though the CNMI command failed.
                    RaiseEvent ATCommand_PhoneReady()
                    ATCommandDone(enRETVAL.EN_ERROR)
                    ProcessResponseComponentError = enRETVAL.EN_OK
                Case Else
                    strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_ERROR.Length)
                    ProcessResponseComponentError = enRETVAL.EN_ERROR
            End Select
        Else
            strResponse = strResponse.Substring(intarrayPosition(enCommandResponsComponent_InResponsePosition1Para) + C_RESPONSECOMPONENT_ERROR.Length)
            ProcessResponseComponentError = enRETVAL.EN_ERROR
        End If

    End Function

    ''' <summary>
    ''' Fills intarrayPosition with the first index of each token in strResponse. The search for
    ''' "+CMGL=" runs only when no "+CMGL:" is present, so a buffer with listing records always goes
    ''' to ProcessResponseComponentCMGL.
    ''' </summary>
    Private Shared Function FindOutATCommandResponsePosition(ByRef strResponse As String) As Integer


        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_OK) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_OK)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_ERROR) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_ERROR)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CBC) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CBC)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CSQ) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CSQ)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CPMS) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CPMS)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGR) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CMGR)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGS) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CMGS)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMTI) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CMTI)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMT) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CMT)

        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CLIP_INCOMING) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CLIP_INCOMING)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CCLK) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CCLK)
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGD) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CMGD)


        ''+cmgl
        intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGL) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CMGL)
        ''if unread or read sms are not found we can have a pattern like +cmgl = 1, this can be found after cmgl= some sms have been read and subsequently deleted in the par AT+cmgl

        If intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGL) < 0 Then
            intarrayPosition(enCOMMANDRESPONSECOMPONENT.COMPONENT_CMGL_NOENTRY) = FindStringPositionInText(strResponse, C_RESPONSECOMPONENT_CMGL_NOENTRY)
        End If

    End Function

    ''' <summary>
    ''' Case-sensitive first index of strToFind, or -1 when absent.
    ''' </summary>
    Private Shared Function FindStringPositionInText(ByRef strText As String, ByRef strToFind As String) As Integer

        Return (strText.IndexOf(strToFind))

    End Function
    ''' <summary>
    ''' Same search from intStartPosition; a start beyond the text length makes IndexOf throw.
    ''' </summary>
    Private Shared Function FindStringPositionInTextFromPosition(ByRef strText As String, ByRef strToFind As String, ByVal intStartPosition As Integer) As Integer

        Return (strText.IndexOf(strToFind, intStartPosition))

    End Function

    ''' <summary>
    ''' Returns the token whose recorded position is the smallest one strictly greater than
    ''' intPositionStart, or COMPONENT_LAST if there is none. Example: with OK at 20, CSQ at 2 and
    ''' the rest at -1, a start of -1 gives CSQ, 2 gives OK, and 20 gives COMPONENT_LAST. Equal
    ''' positions go to the later enum value because of &lt;=. Since only first occurrences are
    ''' recorded, a second copy of a token never counts as next.
    ''' </summary>
    Private Shared Function FindNextCommandResponsComponentPosition(ByVal intPositionStart As Integer) As enCOMMANDRESPONSECOMPONENT
        Dim intPositionMin As Integer = C_POSITION_INDEX_NOTFOUND
        Dim intLoop As Integer
        Dim enCommandResponsComponentMin As enCOMMANDRESPONSECOMPONENT = enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST

        For intLoop = 0 To CInt(enCOMMANDRESPONSECOMPONENT.COMPONENT_LAST) - 1
            If intarrayPosition(intLoop) <> C_POSITION_INDEX_NOTFOUND Then
                If intarrayPosition(intLoop) > intPositionStart Then
                    If intPositionMin = C_POSITION_INDEX_NOTFOUND Then
                        intPositionMin = intarrayPosition(intLoop)
                        enCommandResponsComponentMin = intLoop
                    Else
                        If intarrayPosition(intLoop) <= intPositionMin Then
                            intPositionMin = intarrayPosition(intLoop)
                            enCommandResponsComponentMin = intLoop
                        End If
                    End If
                End If
            End If
        Next intLoop

        FindNextCommandResponsComponentPosition = enCommandResponsComponentMin
    End Function

    ''' <summary>
    ''' Listing state shared by every instance, holding an enATCMGLStatus value as an Integer.
    ''' CarryOutATCommand reads it to block sends, and the CMGL handlers and ResetATCommandCMGL
    ''' write it.
    ''' </summary>
    Public Shared Property propATCommandCMGLState() As Integer
        Get

            propATCommandCMGLState = intATCommandCMGLState
        End Get
        Set(ByVal value As Integer)
            intATCommandCMGLState = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, which is EN_NOT_RUNNING.
    ''' </summary>
    Private Shared intATCommandCMGLState As Integer = 0
End Class
