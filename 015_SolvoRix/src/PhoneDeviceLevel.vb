' Drives a mobile phone with AT commands over a serial port or a Bluetooth virtual COM port.
' PortSetting opens the link, and PortReady then queues the initialisation sequence. The SMS,
' storage and status methods build ATCOMMAND_STRUCT records and hand them to
' vsclsATCommandManager.AddATCommand, while Answer, HangUp, Dial and the two raw-command methods
' write straight to the port. Received text reaches the manager's OnResponse through
' PhoneSerialPort_OnCommEvent, which the polling-timer tick also calls. PhoneStatus is the shared
' gate: it becomes PS_READY at the end of PortReady and PS_IDLE in ClosePhonePort, and most public
' command methods throw or return 0 outside PS_READY.
Imports ProntoLib

Public Class PhoneDeviceLevel
    ''' <summary>
    ''' Each value is a COM port number. It is passed with the prefix "COM" to PhoneSerialPort.Open,
    ''' BluetoothEx.CreatePort and DestroyPort. NONE marks that no port is in use, and
    ''' ClosePhonePort returns early on it.
    ''' </summary>
    Enum COM_PORTS As Short
        NONE = 0
        SERIAL_COM_PORT = 1
        IRDA_COM_PORT = 3
        BLUETOOTH_COM_PORT7 = 7
        BLUETOOTH_COM_PORT8 = 8
    End Enum

    ''' <summary>
    ''' PS_READY is set only at the end of a successful PortReady and cleared by ClosePhonePort.
    ''' ComStatusOpen and the guards of the public command methods test it.
    ''' </summary>
    Private Enum PHONE_STATES
        PS_IDLE
        PS_READY
    End Enum

    Enum ErrorCodes
        PHERR_NOERROR
        PHERR_TIMEOUT
        PHERR_ERROR_RESPONSE
        PHERR_TEXT_PROMP_MISSING
        PHERR_SMS_ERROR
    End Enum

    ''' <summary>What a caller of the dial service (AppConnectionDial) asks for.</summary>
    Public Enum enDialTyp
        EN_DIALTYP_DIALDIRECT
        EN_DIALTYP_DIALDIALOG
        EN_DIALTYP_SMSSEND
    End Enum

    ''' <summary>What the dial service reports back to its caller.</summary>
    Public Enum enProcessState
        EN_PROCESSSTATE_WAIT_FINISHED
        EN_PROCESSSTATE_READY
        EN_PROCESSSTATE_FAULT
    End Enum


#Region "General vars and declarations"

    Private Const C_ATCOMMAND_CKECKCOMCONNECTION As String = "+creg"
    Public Event OnPhoneLostConnection()
    Public Event OnPortError(ByVal strError As String)
    Public Event OnConnectionDislayStatusChange(ByVal ConnectionDisplayStatus As Integer)
    Public Event OnComPollingTimerEnable(ByVal boEnable As Boolean)
    Public Event OnInfoDial(ByVal strPhoneNumber As String)
    Private Declare Function GetTickCount Lib "coredll" () As Integer
    ''' <summary>
    ''' Declared WithEvents so that PhoneSerialPort_OnCommEvent receives its comm events. The same
    ''' instance is reopened on each PortSetting change rather than recreated.
    ''' </summary>
    Private WithEvents PhoneSerialPort As New ProntoLib.SerialPort

    Public objclsPDUSMSCoding As New PDUSMSCoding
    ''' <summary>
    ''' Selected port of the current connection. PortSetting sets it before PortReady runs, and
    ''' ClosePhonePort resets it to NONE. SerialPortOpen reads it to choose between profile settings
    ''' and the fixed Bluetooth settings.
    ''' </summary>
    Private PhoneModemPort As COM_PORTS
    Private PhoneModelTyp As ConnectionConfigData.PhoneModel
    Private intComPollingTimerStartTime As Integer = 0

    Private objclsBTSettings As clsBTSettings

    Dim BTPhone As BluetoothEx.BluetoothDevice
    Dim BTPhoneChannel As Integer
    Dim BTPhoneChannelChoice As String
    Dim CreateBTPReq As Boolean
    ''' <summary>
    ''' COM number used for the Bluetooth virtual port. Port creation, destruction and the Bluetooth
    ''' checks in PortReady and ClosePhonePort all compare against or pass this field, so changing
    ''' it while a port exists changes which port ClosePhonePort destroys.
    ''' </summary>
    Public Used_BLUETOOTH_COM_PORT As COM_PORTS = COM_PORTS.BLUETOOTH_COM_PORT8

    Public boIsBTPortCreated As Boolean = False

    ''' <summary>
    ''' True while SendSMS queues a PDU message. CheckSignalQuality and CheckPhoneBattery return
    ''' without queuing while it is set, so their polls do not land between the parts of an SMS.
    ''' PortSetting clears it on every reconnect.
    ''' </summary>
    Private m_boPhoneBusy As Boolean = False

    Private m_boReadAllSMS As Boolean = False

    ''' <summary>
    ''' Reference number shared by all parts of one concatenated SMS. SendSMS increments it before
    ''' each multi-part message and keeps it within 1..254.
    ''' </summary>
    Private m_intConcatenatedSMSSendID As Integer = 1

    Private PhoneStatus As PHONE_STATES = PHONE_STATES.PS_IDLE

    Private Shared m_boLastCharH1b As Boolean = False

    ''' <summary>
    ''' Shape of the BLUETOOTHPHONE section in Phone.XML. The constructor values are the defaults
    ''' when nothing has been stored: address "0", channel 1, mode "automatic".
    ''' </summary>
    Private Class clsBTSettings
        Public DeviceAddress As String
        Public Channel As Integer
        Public ChannelChoice As String
        Public Sub New()
            DeviceAddress = "0"
            Channel = 1
            ChannelChoice = "automatic"
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Opens the port selected in PhoneModemPort, raises the control lines and queues the phone's
    ''' initialisation commands. It returns False with strError set only when opening fails. Queuing
    ''' itself reports no error here, so True means the port opened and the sequence was handed to
    ''' the command manager.
    ''' </summary>
    Private Function PortReady(ByRef strError As String) As Boolean

        If PhoneModemPort = Used_BLUETOOTH_COM_PORT Then
            RaiseEvent OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_BLUETOOTH_AUTHORIZE) 'connect-BT
        End If

        Dim i As Integer


        ' An open failure is reported through the display-status event and strError; the caller
        ' decides whether to destroy a Bluetooth port and raise OnPortError.
        Try
            SerialPortOpen()
        Catch ex As Exception
            strError = ex.Message
            RaiseEvent OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_SERIALINTERFACE_INIT) 'Error - phone
            Return False
        End Try

        ' Pause after opening, before RTS/DTR are raised and the first command is queued.
        System.Threading.Thread.Sleep(300)
        Dim objConnectionTypeXML_phone = PhoneModelTyp
        Dim objConnectionTypeXML_SMSCodeMode As Integer

        ' Many phones ignore AT commands until DTR is asserted, so this runs before any command is
        ' queued.
        SerialPortSetRTSDTR()

        'Nach Port open
        'N-----------------------------------------------------------------------------------------------------

        Dim objATCommChecked1 As vsclsATCommandManager.ATCOMMAND_STRUCT
        Dim strCommand As String
        objATCommChecked1 = New vsclsATCommandManager.ATCOMMAND_STRUCT()

        ' Clears stored phone settings from the previous connection, so the storage checkout
        ' queued below starts from reset values.
        clsPhoneGlobal.objclsPhoneSettingData.ResetOnConnect_PhoneSettingData()

        ' ATZ resets the phone profile. It is queued only when the user file
        ' Phone_Init_ATCommand_No_ATZ.xml is absent and the ATZ bit is set in ATCommandFlags; if
        ' either condition fails, the phone keeps its current profile.
        If IO.File.Exists(Pronto.Strings.Pathes.User & "\Phone_Init_ATCommand_No_ATZ.xml") = False AndAlso PhoneSettingData.CheckBit(clsPhoneGlobal.objclsPhoneSettingData.ATCommandFlags, PhoneSettingData.enATCOMMANDFLAGS.EN_ACTOMMANDFLAG_USE_ATZ) Then
            'ATZ= AutoAnswer auschalten, Nachricht anzeige auschalten, Echo ausschalten, ResetProfile
            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_ATZ, 4000, "ATZ" & vbCr, vbCrLf, objATCommChecked1)
            Call vsclsATCommandManager.AddATCommand(objATCommChecked1)
        End If
        'verbose
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_ATV1, 2000, "ATV1" & vbCr, vbCrLf, objATCommChecked1)
        ' ATV1 makes the phone answer with text result codes such as OK and ERROR rather than
        ' digits. The following commands are queued with vbCrLf as their expected response
        ' terminator.
        Call vsclsATCommandManager.AddATCommand(objATCommChecked1)


        'SMS-text-modus setzen
        Make_SMSCodeModus(clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode)

        'Caller-Id aktivieren
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CLIP_SET, 2000, "AT+CLIP=1" & vbCr, vbCrLf, objATCommChecked1)
        Call vsclsATCommandManager.AddATCommand(objATCommChecked1)

        'Meldung neuer SMS einstellen
        If (clsPhoneGlobal.objclsPhoneSettingData.ATCNMIParamPart.Length = 0) Then
            ' AT+CNMI sets how the phone announces new SMS. An empty ATCNMIParamPart falls back to
            ' "1,1"; otherwise the stored parameters are appended as they are, for example
            ' "2,1,0,0,0" gives "AT+CNMI=2,1,0,0,0".
            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CNMI, 2000, "AT+CNMI=1,1" & vbCr, vbCrLf, objATCommChecked1)
        Else
            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CNMI, 2000, "AT+CNMI=" & clsPhoneGlobal.objclsPhoneSettingData.ATCNMIParamPart & vbCr, vbCrLf, objATCommChecked1)
        End If
        Call vsclsATCommandManager.AddATCommand(objATCommChecked1)

        'leitet die Pruefung der Speichername und Speichergrösse ein
        StartPhoneStorageCheckout()

        'echo an
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_ATE, 2000, "ATE1" & vbCr, vbCrLf, objATCommChecked1)
        ' After the storage checkout (SM, ME and MT selected in turn, then AT+CPMS=?), echo is
        ' switched on with ATE1.
        Call vsclsATCommandManager.AddATCommand(objATCommChecked1)

        ''------------------------------------------------------------------------------------------------------
        'pruefe signalqualiat
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CSQ, 2000, "AT+CSQ" & vbCr, "", objATCommChecked1)
        ' AT+CSQ and AT+CBC, queued here and by CheckSignalQuality and CheckPhoneBattery, pass an
        ' empty string instead of vbCrLf as the expected response terminator, unlike the other
        ' init commands.
        Call vsclsATCommandManager.AddATCommand(objATCommChecked1)

        'pruefe batterizustand
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CBC, 2000, "AT+CBC" & vbCr, "", objATCommChecked1)
        Call vsclsATCommandManager.AddATCommand(objATCommChecked1)

        ''------------------------------------------------------------------------------------------------------
        PhoneStatus = PHONE_STATES.PS_READY
        ' The state becomes PS_READY once the commands have been handed over, and the display
        ' shows a connection. From here on SendSMS, ReadSMS, Dial and the other guarded methods
        ' accept calls.
        RaiseEvent OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_CONNECTION_YES) 'HYP_AT_Ready
        Return True


    End Function

    ''' <summary>
    ''' Returns True only when the address parses, a device with that address is known to
    ''' BluetoothEx, and that device has a non-empty PIN. Any exception, including a malformed
    ''' address, returns False.
    ''' </summary>
    Public Function IsBTDeviceRegistered(ByVal strBTAddress As String) As Boolean

        Dim btAddr As BluetoothEx.BT_ADDR
        Try
            btAddr = New BluetoothEx.BT_ADDR(strBTAddress)
            Dim dev As BluetoothEx.BluetoothDevice = BluetoothEx.Devices.FindDeviceFromAddress(btAddr)

            If dev Is Nothing Then Return False

            ' A device that is known but has an empty PIN counts as not registered.
            If dev.PIN.Length > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Selects the Bluetooth phone and channel for later PortSetting("Bluetooth") calls and
    ''' persists them to the BLUETOOTHPHONE section of Phone.XML. All exceptions are swallowed.
    ''' </summary>
    Public Sub SetBluetoothPhone(ByVal strBTAddress As String, ByVal strChannelChoicePara As String, ByVal intChannelPara As Integer)

        Dim btAddr As BluetoothEx.BT_ADDR

        Try
            btAddr = New BluetoothEx.BT_ADDR(strBTAddress)
            BTPhoneChannel = intChannelPara
            BTPhoneChannelChoice = strChannelChoicePara

            BTPhone = BluetoothEx.Devices.FindDeviceFromAddress(btAddr)

            objclsBTSettings.Channel = BTPhoneChannel
            objclsBTSettings.ChannelChoice = BTPhoneChannelChoice
            ' If the lookup yields Nothing, reading BTPhone.Address throws. The catch then skips
            ' WriteUserData, so BTPhoneChannel and BTPhoneChannelChoice change in memory but
            ' Phone.XML keeps the previous values.
            objclsBTSettings.DeviceAddress = BTPhone.Address.ToString

            Pronto.FormReader.WriteUserData(objclsBTSettings, "Phone.XML", "BLUETOOTHPHONE")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Tears down the current connection. Setting PS_IDLE first makes the guarded public methods
    ''' refuse work even when no port was open.
    ''' </summary>
    Private Sub ClosePhonePort()

        PhoneStatus = PHONE_STATES.PS_IDLE

        ' With no port selected there is nothing to close or destroy; the state has still become
        ' idle.
        If PhoneModemPort = PhoneDeviceLevel.COM_PORTS.NONE Then Return

        SerialPortClose()

        ' Pause after closing the serial handle, before the Bluetooth virtual port is destroyed.
        System.Threading.Thread.Sleep(300)

        ' For Bluetooth the virtual COM port created in PortSetting is destroyed as well, and
        ' boIsBTPortCreated is cleared so it matches that.
        If PhoneModemPort = Used_BLUETOOTH_COM_PORT Then
            BluetoothEx.DestroyPort(CInt(Used_BLUETOOTH_COM_PORT), "COM")
            boIsBTPortCreated = False
        End If

        PhoneModemPort = PhoneDeviceLevel.COM_PORTS.NONE


    End Sub

    Public Function Get_IsBluetoothRunning() As Boolean

        Try
            Return BluetoothEx.IsBluetoothRunning()
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prefers a user-assigned name stored in the device's UserData under "username" and falls back
    ''' to the device name. When BTPhone is Nothing or any lookup throws, it returns an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property BTPhoneName() As String
        Get
            Try
                If BTPhone.UserData("username") <> "" Then Return BTPhone.UserData("username")
                Return BTPhone.Name
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

#Region "Phone interface"

    ''' <summary>
    ''' Get maps PhoneModemPort to "None", "Bluetooth" or "Serial". IRDA_COM_PORT and any other
    ''' value fall into the Else branch and read as "None".
    ''' </summary>
    Public Property PortSetting() As String
        Get

            Select Case PhoneModemPort

                Case COM_PORTS.NONE
                    Return "None"

                Case COM_PORTS.BLUETOOTH_COM_PORT7, COM_PORTS.BLUETOOTH_COM_PORT8
                    Return "Bluetooth"

                Case COM_PORTS.SERIAL_COM_PORT
                    Return "Serial"

                Case Else
                    Return "None"

            End Select
        End Get
        Set(ByVal Value As String)

            Dim strError As String = ""
            ' Every assignment first resets the busy flag, the battery and signal display, the
            ' open port and the command manager. The requested mode is applied only after that.
            m_boPhoneBusy = False

            clsPhoneGlobal.objclsPhoneSettingData.Reset_StatusDisplayBatteryAndSignalQuality()

            ClosePhonePort()
            vsclsATCommandManager.Init_vsclsATCommandManager()

            Dim res As Boolean = False

            ' Because teardown has already run, assigning Nothing leaves the phone disconnected,
            ' but unlike "NONE" it raises no status event.
            If Value Is Nothing Then Exit Property

            Dim i As Integer

            ' Matching is case-insensitive, so "bluetooth" and "BLUETOOTH" behave the same. An
            ' unknown string ends after teardown with PhoneModemPort NONE.
            Select Case Value.ToUpper
                Case "NONE"
                    RaiseEvent OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_CONNECTION_NO) 'HYP_AT_Not_Connected_Failed

                Case "BLUETOOTH"

                    CreateBTPReq = True

                    If BluetoothEx.IsBluetoothRunning Then

                        PhoneModemPort = Used_BLUETOOTH_COM_PORT


                        ' Up to three attempts, with 300 ms between them, because creating the
                        ' virtual port can fail while the phone link is being established.
                        For i = 0 To 2
                            ' In "manual" mode the stored RFCOMM channel number is used. Any other
                            ' choice, including the default "automatic", lets BluetoothEx find the
                            ' Dial-up Networking service on the phone.
                            If BTPhoneChannelChoice = "manual" Then
                                res = BluetoothEx.CreatePort(CInt(PhoneModemPort), BTPhoneChannel, False, BTPhone, True, "COM")
                                boIsBTPortCreated = res
                            Else
                                res = BluetoothEx.CreatePort(CInt(PhoneModemPort), BluetoothEx.ServiceTypes.DialupNetworking, BTPhone, True, "COM")
                                boIsBTPortCreated = res
                            End If
                            If res Then Exit For
                            System.Threading.Thread.Sleep(300)
                        Next

                        ' After three failures the port is still destroyed, so a partly created
                        ' COM7/COM8 does not remain. PhoneModemPort keeps the Bluetooth value in
                        ' this case.
                        If res = False Then
                            boIsBTPortCreated = False
                            BluetoothEx.DestroyPort(CInt(PhoneModemPort), "COM")
                            RaiseEvent OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_BLUETOOTH_INIT) 'Error -bluetooth
                            RaiseEvent OnPortError("ERROR Bluetooth Com Port Create")
                        Else
                            ' When the virtual port exists but opening or initialising it fails,
                            ' the port is destroyed and the message from PortReady is passed to
                            ' OnPortError.
                            If Not PortReady(strError) Then
                                boIsBTPortCreated = False
                                BluetoothEx.DestroyPort(CInt(PhoneModemPort), "COM")
                                RaiseEvent OnPortError(strError)
                            End If
                        End If
                    Else
                        ' With the Bluetooth stack off, the status event is raised and then an
                        ' exception is thrown to the caller of the setter, unlike the other
                        ' failures, which are reported through events only.
                        RaiseEvent OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_BLUETOOTH_MASTERSWITCH) 'Error -bluetooth
                        Throw New Exception("Bluetooth not started")
                    End If


                Case "SERIAL"
                    PhoneModemPort = COM_PORTS.SERIAL_COM_PORT
                    If Not PortReady(strError) Then
                        RaiseEvent OnPortError(strError)
                    End If


                ' "IRDA" selects no port: after teardown PhoneModemPort stays NONE and no event is
                ' raised.
                Case "IRDA"

            End Select

        End Set
    End Property

    ''' <summary>
    ''' True only in PS_READY, that is, after PortReady completed and before the next
    ''' ClosePhonePort.
    ''' </summary>
    Public ReadOnly Property ComStatusOpen() As Boolean
        Get
            If PhoneStatus = PHONE_STATES.PS_READY Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Queues an outgoing SMS and returns the number of parts queued. In text mode nothing is
    ''' queued and 0 is returned. In PDU modes the phone is switched to PDU with at+cmgf=0, and the
    ''' message goes either as one PDU or as several concatenated PDUs that share a reference
    ''' number.
    ''' </summary>
    Public Function SendSMS(ByVal NumberPara As String, ByVal TextPara As String) As Integer
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")
        Dim intSMSCount As Integer = 0

        Try

            Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
            sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT()
            Dim sParamsComand As vsclsATCommandManager.ATCOMMAND_STRUCT
            sParamsComand = New vsclsATCommandManager.ATCOMMAND_STRUCT()
            If clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_TEXT Then
                'als text SMS
            Else
                'als pdu sms

                m_boPhoneBusy = True


                'Response auf pdu mode
                vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGF, 2000, "at+cmgf=0" & vbCr, vbCrLf, sParams)
                ' m_boPhoneBusy is set above, so status polls stay out of the command stream until
                ' every part is queued.
                Call vsclsATCommandManager.AddATCommand(sParams)

                Dim strPDUSMS As String

                Dim intSen As Integer = 0

                ' Asks the coder how many parts the text needs in the active code mode. The last
                ' argument is passed ByRef to the coder.
                intSMSCount = objclsPDUSMSCoding.NeedConcatenatedSMSCount(clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode, TextPara.Length, intSen)
                Dim i As Integer
                If intSMSCount <= 1 Then

                    ' AT+CMGS takes the PDU length in octets. For a 40-character hex string, (40 -
                    ' 2) / 2 gives 19. With an odd length the result is x.5, and the Integer
                    ' conversion rounds it to the nearest even number, so 41 characters give 20.
                    strPDUSMS = objclsPDUSMSCoding.CodeOutgoingPDUSMS(NumberPara, TextPara, GetSMSCodeModusInternID())
                    'laenge -2 für die sms-endekonstante
                    'laenge/2 denn die laenge in byte
                    Dim SMSLen As Integer = (Len(strPDUSMS) - 2) / 2
                    'eingabemodus (prompt)
                    vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGS, 4000, "AT+CMGS=" & SMSLen.ToString() & vbCr, "> ", sParamsComand)
                    'sms
                    vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGS_TXT, 8000, strPDUSMS & Chr(26), vbCrLf, sParams)
                    'reihenfolge festlegen
                    sParamsComand.intSequenceID = 1
                    ' Each message is queued as a pair: AT+CMGS, which waits for the "> " prompt,
                    ' then the PDU followed by Chr(26) (Ctrl-Z), which ends the input. Both parts
                    ' carry the same intSequenceID.
                    sParams.intSequenceID = 1
                    Call vsclsATCommandManager.AddATCommand(sParamsComand)
                    Call vsclsATCommandManager.AddATCommand(sParams)
                Else

                    Dim strActPart As String
                    Dim ParPos As Integer = 0

                    Dim SMSLen As Integer = 0
                    ' The per-part character limit comes from the code mode: the 7-bit, 8-bit and
                    ' Unicode limits are used in turn, and any other mode falls to the Unicode
                    ' limit.
                    If clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT Then
                        '7 bit
                        SMSLen = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS_CONCATENATED.EN_PDU_7BIT
                    ElseIf clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT Then
                        '8bit
                        SMSLen = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS_CONCATENATED.EN_PDU_8BIT
                    Else
                        '16-bit
                        SMSLen = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS_CONCATENATED.EN_PDU_UNICODE
                    End If
                    ' When SMSUserDataHeader16Bit is non-zero, one character less is put into each
                    ' part. For example, a limit of 153 becomes 152.
                    If clsPhoneGlobal.objclsPhoneSettingData.SMSUserDataHeader16Bit <> CInt("0") Then
                        SMSLen -= 1
                    End If

                    'please remember sends refernce  number between 0-255
                    m_intConcatenatedSMSSendID += 1
                    ' The reference number is incremented before use and wraps after 254, so it
                    ' stays in 1..254. 253 becomes 254, and 254 becomes 255, which is reset to 1.
                    If m_intConcatenatedSMSSendID > 254 Then
                        m_intConcatenatedSMSSendID = 1
                    End If


                    ' Every part but the last takes exactly SMSLen characters, and the last takes
                    ' the rest. With SMSLen 152, a count of 3 and 400 characters, the parts cover
                    ' 0-151, 152-303 and 304-399. If the text runs out before the last part,
                    ' Substring throws: the catch clears the busy flag and the parts queued so far
                    ' stay queued.
                    For i = 1 To intSMSCount
                        If i = intSMSCount Then
                            strActPart = TextPara.Substring(ParPos)
                        Else
                            strActPart = TextPara.Substring(ParPos, SMSLen)
                            ParPos += SMSLen
                        End If
                        strPDUSMS = objclsPDUSMSCoding.CodeOutgoingPDUConcatenatedSMS(NumberPara, strActPart, GetSMSCodeModusInternID(), m_intConcatenatedSMSSendID, intSMSCount, i)

                        ' The same octet-length calculation as in the single-part case, applied to
                        ' each concatenated PDU.
                        Dim SMSLen1 As Integer = (Len(strPDUSMS) - 2) / 2
                        'SMS-Send-command
                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGS, 4000, "AT+CMGS=" & SMSLen1.ToString() & vbCr, "> ", sParamsComand)
                        'SMS data
                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGS_TXT, 8000, strPDUSMS & Chr(26), vbCrLf, sParams)
                        'reihenfolge festlegen
                        sParamsComand.intSequenceID = 1
                        sParams.intSequenceID = 1
                        Call vsclsATCommandManager.AddATCommand(sParamsComand)
                        Call vsclsATCommandManager.AddATCommand(sParams)
                    Next

                End If


                m_boPhoneBusy = False
            End If


        Catch ex As Exception
            m_boPhoneBusy = False

        End Try
        ' Returns the part count even when an exception stopped queuing midway; in text mode it
        ' stays 0.
        Return intSMSCount
    End Function

    ''' <summary>
    ''' Queues AT+CMGR reads for one index. For any storage other than "MT", that storage is
    ''' selected and the index is read as given. For "MT" without its own MT index range, the index
    ''' is mapped onto the ME and SM storages using their StorageIndexMax values, and up to two
    ''' reads are queued.
    ''' </summary>
    Public Sub ReadSMS(ByVal Storage As String, ByVal SMSIndex As Integer)
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")
        '+CMGR: <stat>,[<alpha>],<length><CR><LF><data> OK"
        Try
            Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
            sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT


            If "MT" = Storage.ToUpper() Then
                'MT Speicher
                If clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_MT > 0 Then
                    ' Case: the phone reported an MT storage with indexes, so MT is selected and
                    ' read directly.
                    SetPhoneReadStorage(Storage)
                    vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & SMSIndex.ToString() & vbCr, vbCrLf, sParams)
                    Call vsclsATCommandManager.AddATCommand(sParams)
                Else
                    ' Case: the index is below both maxima, so it is read in ME and then in SM.
                    ' With ME max 10, SM max 20 and index 5, index 5 is read in ME and then index
                    ' 5 in SM.
                    If clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_ME > SMSIndex Then
                        If clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM > SMSIndex Then
                            SetPhoneReadStorage("ME")
                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & SMSIndex.ToString() & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                            SetPhoneReadStorage("SM")
                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & SMSIndex.ToString() & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                        Else
                            SetPhoneReadStorage("ME")
                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & SMSIndex.ToString() & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                            ' Case: the index fits ME but not SM. After the ME read, a second read
                            ' at SMSIndex - StorageIndexMax_SM is queued without a new storage
                            ' selection, so it goes to ME as well. With ME 20, SM 10 and index 15,
                            ' index 15 and then index 5 are read in ME.
                            If clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM > 0 Then
                                Dim localSMSIndex_SM As Integer = SMSIndex - clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM

                                vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & localSMSIndex_SM.ToString() & vbCr, vbCrLf, sParams)
                                Call vsclsATCommandManager.AddATCommand(sParams)
                            End If

                        End If

                    Else
                        ' Case: the index fits SM but not ME. SM is selected, index SMSIndex -
                        ' StorageIndexMax_ME is read (if ME has indexes), then SMSIndex. With ME
                        ' 10, SM 20 and index 15, index 5 and then index 15 are read in SM.
                        If clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM > SMSIndex Then
                            SetPhoneReadStorage("SM")
                            If clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_ME > 0 Then
                                Dim localSMSIndex_ME As Integer = SMSIndex - clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_ME
                                vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & localSMSIndex_ME.ToString() & vbCr, vbCrLf, sParams)
                                Call vsclsATCommandManager.AddATCommand(sParams)
                            End If

                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & SMSIndex.ToString() & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                        Else
                            ' Case: the index fits neither storage, so each offset is taken from
                            ' the other storage's maximum. With ME 10, SM 20 and index 25, index 5
                            ' (25-20) is read in ME and index 15 (25-10) in SM.
                            If clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_ME > 0 Then
                                SetPhoneReadStorage("ME")

                                Dim localSMSIndex_ME As Integer = SMSIndex - clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM
                                vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & localSMSIndex_ME.ToString() & vbCr, vbCrLf, sParams)
                                Call vsclsATCommandManager.AddATCommand(sParams)
                            End If
                            If clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM > 0 Then
                                SetPhoneReadStorage("SM")
                                Dim localSMSIndex_SM As Integer = SMSIndex - clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_ME
                                vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & localSMSIndex_SM.ToString() & vbCr, vbCrLf, sParams)
                                Call vsclsATCommandManager.AddATCommand(sParams)
                            End If

                        End If

                    End If
                End If

            Else
                ' Storages other than MT, such as "SM" or "ME", are selected as named, and the
                ' index is read unchanged.
                SetPhoneReadStorage(Storage)

                vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR, 2000, "at+cmgr=" & SMSIndex.ToString() & vbCr, vbCrLf, sParams)
                Call vsclsATCommandManager.AddATCommand(sParams)
            End If


        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Selects strStorage (for example "SM" gives AT+CPMS="SM") and then queries the selection with
    ''' AT+CPMS?, both under COMMAND_ID_CPMS. It has no PS_READY check; callers such as ReadSMS and
    ''' DeleteSMS check it first.
    ''' </summary>
    Public Sub SetPhoneReadStorage(ByVal strStorage As String)
        Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
        sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CPMS, 2000, "AT+CPMS=" & Chr(34) & strStorage & Chr(34) & vbCr, vbCrLf, sParams)
        Call vsclsATCommandManager.AddATCommand(sParams)
        ' The query follows every selection so that the phone's answer with used and total counts
        ' arrives after each switch.
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CPMS, 2000, "AT+CPMS?" & vbCr, vbCrLf, sParams)
        Call vsclsATCommandManager.AddATCommand(sParams)

    End Sub

    ''' <summary>
    ''' Starts reading all stored SMS. StatusReadingAllSMS is set to 2 when SMSSTORAGE gives
    ''' explicit storage commands and to 1 when the phone's own storage information is used.
    ''' Exceptions are swallowed.
    ''' </summary>
    Public Sub ReadSMSAll()
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")
        '+CMGR: <stat>,[<alpha>],<length><CR><LF><data> OK"

        Try
            If clsPhoneGlobal.objclsPhoneSettingData.SMSSTORAGE.Length <> 0 Then
                clsPhoneGlobal.objclsPhoneSettingData.StatusReadingAllSMS = 2
                ReadSMSAllWithAdjustmentStorageInfo()
            Else
                clsPhoneGlobal.objclsPhoneSettingData.StatusReadingAllSMS = 1
                ' While MT availability is still EN_UNKNOWN, only the storage checkout is queued
                ' and the call returns with StatusReadingAllSMS already 1; this call queues no
                ' reads.
                If clsPhoneGlobal.objclsPhoneSettingData.StorageExist_MT = PhoneSettingData.enAVAILABLE.EN_UNKNOWN Then
                    StartPhoneStorageCheckout()
                    Exit Sub
                End If
                ReadSMSAllWithPhoneStorageInfo()
            End If

        Catch ex As Exception


        End Try


    End Sub

    ''' <summary>
    ''' Queues reads of every message in the phone storages that the checkout found. MT is used
    ''' alone when it exists and has indexes; otherwise SM and then ME are read, each when present.
    ''' Each storage is read either with one or two AT+CMGL list commands or with AT+CMGR for every
    ''' index from 1 to its maximum.
    ''' </summary>
    Public Sub ReadSMSAllWithPhoneStorageInfo()

        Try

            Dim i As Integer
            Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
            sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT


            Dim boIsSMSDataOK As Boolean = False
            Dim intAnzahlSMS As Integer = 0
            ' MT takes precedence: when it qualifies, boIsSMSDataOK skips the SM and ME block
            ' below.
            If clsPhoneGlobal.objclsPhoneSettingData.StorageExist_MT = PhoneSettingData.enAVAILABLE.EN_YES AndAlso clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_MT > 0 Then


                SetPhoneReadStorage("MT")
                ' With the CMGL flag set, one list command is used per storage. In PDU mode,
                ' AT+CMGL=4 lists all messages, while 0 and 1 list received unread and received
                ' read messages.
                If PhoneSettingData.CheckBit(clsPhoneGlobal.objclsPhoneSettingData.ATCommandFlags, PhoneSettingData.enATCOMMANDFLAGS.EN_ACTOMMANDFLAG_USE_CMGL) Then
                    If clsPhoneGlobal.objclsPhoneSettingData.propboCMGLParamAll Then
                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_ALL_SMS_WAITTIME, "AT+CMGL=4" & vbCr, vbCrLf, sParams)
                        Call vsclsATCommandManager.AddATCommand(sParams)
                    Else
                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_UNREAD_SMS_WAITTIME, "AT+CMGL=0" & vbCr, vbCrLf, sParams)
                        Call vsclsATCommandManager.AddATCommand(sParams)

                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_READ_SMS_WAITTIME, "AT+CMGL=1" & vbCr, vbCrLf, sParams)
                        Call vsclsATCommandManager.AddATCommand(sParams)
                    End If


                Else
                    ' Without CMGL, each index is read on its own. intAnzahlSMS counts these
                    ' reads; storages read with CMGL add nothing to it.
                    For i = 1 To clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_MT
                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR_ALL, 2000, "AT+CMGR=" & i.ToString() & vbCr, vbCrLf, sParams)
                        Call vsclsATCommandManager.AddATCommand(sParams)
                    Next
                    intAnzahlSMS += clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_MT


                End If


                boIsSMSDataOK = True
            End If
            ' When no MT storage qualified, both SM and ME are read if they exist. A phone that
            ' has neither queues no reads, and StorageCounterMax becomes 0.
            If boIsSMSDataOK = False Then
                ' andere speicher

                If clsPhoneGlobal.objclsPhoneSettingData.StorageExist_SM = PhoneSettingData.enAVAILABLE.EN_YES AndAlso clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM > 0 Then
                    SetPhoneReadStorage("SM")
                    If PhoneSettingData.CheckBit(clsPhoneGlobal.objclsPhoneSettingData.ATCommandFlags, PhoneSettingData.enATCOMMANDFLAGS.EN_ACTOMMANDFLAG_USE_CMGL) Then
                        If clsPhoneGlobal.objclsPhoneSettingData.propboCMGLParamAll Then
                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_ALL_SMS_WAITTIME, "AT+CMGL=4" & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                        Else

                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_UNREAD_SMS_WAITTIME, "AT+CMGL=0" & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)

                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_READ_SMS_WAITTIME, "AT+CMGL=1" & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                        End If

                    Else
                        For i = 1 To clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM
                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR_ALL, 2000, "AT+CMGR=" & i.ToString() & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                        Next
                        intAnzahlSMS += clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_SM
                    End If

                End If
                If clsPhoneGlobal.objclsPhoneSettingData.StorageExist_ME = PhoneSettingData.enAVAILABLE.EN_YES AndAlso clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_ME > 0 Then
                    SetPhoneReadStorage("ME")
                    If PhoneSettingData.CheckBit(clsPhoneGlobal.objclsPhoneSettingData.ATCommandFlags, PhoneSettingData.enATCOMMANDFLAGS.EN_ACTOMMANDFLAG_USE_CMGL) Then
                        If clsPhoneGlobal.objclsPhoneSettingData.propboCMGLParamAll Then
                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_ALL_SMS_WAITTIME, "AT+CMGL=4" & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                        Else

                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_UNREAD_SMS_WAITTIME, "AT+CMGL=0" & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)

                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_READ_SMS_WAITTIME, "AT+CMGL=1" & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                        End If

                    Else
                        For i = 1 To clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_ME
                            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR_ALL, 2000, "AT+CMGR=" & i.ToString() & vbCr, vbCrLf, sParams)
                            Call vsclsATCommandManager.AddATCommand(sParams)
                        Next
                        intAnzahlSMS += clsPhoneGlobal.objclsPhoneSettingData.StorageIndexMax_ME
                    End If

                End If

            End If


            ' Queued after the reads in all cases: AT+CCLK? asks for the phone clock, and ATE1
            ' switches echo on.
            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CCLK, 4000, "AT+CCLK?" & vbCr, vbCrLf, sParams)
            Call vsclsATCommandManager.AddATCommand(sParams)
            'echo an
            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_ATE, 2000, "ATE1" & vbCr, vbCrLf, sParams)
            Call vsclsATCommandManager.AddATCommand(sParams)



            ' Number of individual AT+CMGR reads queued above; it is 0 when only CMGL was used.
            clsPhoneGlobal.objclsPhoneSettingData.StorageCounterMax = intAnzahlSMS

        Catch ex As Exception


        End Try


    End Sub

    ''' <summary>
    ''' Reads messages using the storage list in SMSSTORAGE instead of the phone's reported
    ''' storages. The text is parsed as alternating entries separated by ";": a command sent
    ''' verbatim to select a storage, then that storage's highest index. Each pair selects the
    ''' storage, queries AT+CPMS?, and reads by CMGL or by index.
    ''' </summary>
    Private Sub ReadSMSAllWithAdjustmentStorageInfo()

        Try


            Dim strStorage As String
            Dim intIndexMax As Integer
            Dim intDelimiter As Integer
            Dim strActStorage As String
            Dim sParamsComand As vsclsATCommandManager.ATCOMMAND_STRUCT
            sParamsComand = New vsclsATCommandManager.ATCOMMAND_STRUCT

            Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
            sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT()
            Dim boIsSMSDataOK As Boolean = False
            Dim intAnzahlSMS As Integer = 0
            Dim intIndex1 As Integer
            strStorage = clsPhoneGlobal.objclsPhoneSettingData.SMSSTORAGE
            ' Trace for "A;20;B;50". Pass one: command "A", rest "20;B;50", maximum 20, rest
            ' "B;50". Pass two: command "B", rest "50", with no ";" left, so the maximum is 50 and
            ' the text becomes empty, which ends the loop.
            While strStorage.Length() <> 0
                intDelimiter = strStorage.IndexOf(";")
                ' A command entry with no ";" after it ends the loop, and that trailing entry is
                ' not sent.
                If intDelimiter < 0 Then

                    Exit While
                Else
                    strActStorage = strStorage.Substring(0, intDelimiter)

                    ' The entry is sent as it stands plus vbCr, so SMSSTORAGE must hold complete
                    ' AT+CPMS commands.
                    vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CPMS, 2000, strActStorage & vbCr, vbCrLf, sParamsComand)

                End If
                strStorage = strStorage.Substring(intDelimiter + 1)

                intDelimiter = strStorage.IndexOf(";")
                If intDelimiter < 0 Then

                    strActStorage = strStorage
                    ' The maximum is converted from text implicitly. A non-numeric entry throws
                    ' InvalidCastException, and the catch then also skips AT+CCLK?, ATE1 and the
                    ' StorageCounterMax update.
                    intIndexMax = strActStorage

                Else
                    strActStorage = strStorage.Substring(0, intDelimiter)
                    intIndexMax = strActStorage

                End If


                ' The selection is queued only after its maximum has been parsed, and it is
                ' followed by an AT+CPMS? query reusing the same struct.
                vsclsATCommandManager.AddATCommand(sParamsComand)
                vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CPMS, 2000, "AT+CPMS?" & vbCr, vbCrLf, sParamsComand)
                Call vsclsATCommandManager.AddATCommand(sParamsComand)


                If PhoneSettingData.CheckBit(clsPhoneGlobal.objclsPhoneSettingData.ATCommandFlags, PhoneSettingData.enATCOMMANDFLAGS.EN_ACTOMMANDFLAG_USE_CMGL) Then

                    If clsPhoneGlobal.objclsPhoneSettingData.propboCMGLParamAll Then
                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_ALL_SMS_WAITTIME, "AT+CMGL=4" & vbCr, vbCrLf, sParams)
                        Call vsclsATCommandManager.AddATCommand(sParams)
                    Else
                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_UNREAD_SMS_WAITTIME, "AT+CMGL=0" & vbCr, vbCrLf, sParams)
                        Call vsclsATCommandManager.AddATCommand(sParams)

                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGL, vsclsATCommandManager.C_ATCOMMAND_CMGL_READ_SMS_WAITTIME, "AT+CMGL=1" & vbCr, vbCrLf, sParams)
                        Call vsclsATCommandManager.AddATCommand(sParams)
                    End If

                Else
                    ' Index reads here use a 4000 ms timeout, where the phone-storage path uses
                    ' 2000 ms.
                    For intIndex1 = 1 To intIndexMax
                        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGR_ALL, 4000, "AT+CMGR=" & intIndex1.ToString() & vbCr, vbCrLf, sParams)
                        Call vsclsATCommandManager.AddATCommand(sParams)
                    Next
                    intAnzahlSMS += intIndexMax

                End If

                boIsSMSDataOK = True
                'bis speicher ende

                If intDelimiter < 0 Then
                    ' No further ";" means the maximum was the last entry.
                    strStorage = ""
                Else
                    strStorage = strStorage.Substring(intDelimiter + 1)
                End If
            End While

            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CCLK, 4000, "AT+CCLK?" & vbCr, vbCrLf, sParams)
            Call vsclsATCommandManager.AddATCommand(sParams)
            'echo an
            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_ATE, 2000, "ATE1" & vbCr, vbCrLf, sParams)
            Call vsclsATCommandManager.AddATCommand(sParams)
            ' As in ReadSMSAllWithPhoneStorageInfo, this counts only the per-index reads.
            clsPhoneGlobal.objclsPhoneSettingData.StorageCounterMax = intAnzahlSMS

        Catch ex As Exception


        End Try


    End Sub

    ''' <summary>
    ''' Probes the phone's SMS storages by selecting SM, ME and MT in turn, each followed by
    ''' AT+CPMS?, and then asking for the supported storages with AT+CPMS=?. PortReady calls it, and
    ''' ReadSMSAll calls it while MT availability is still unknown.
    ''' </summary>
    Private Sub StartPhoneStorageCheckout()
        Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
        sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT
        SetPhoneReadStorage("SM")
        SetPhoneReadStorage("ME")
        SetPhoneReadStorage("MT")
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CPMS, 2000, "AT+CPMS=?" & vbCr, vbCrLf, sParams)
        Call vsclsATCommandManager.AddATCommand(sParams)
    End Sub


    ''' <summary>
    ''' Queues an AT+CSQ signal query. It throws when not ready and does nothing while a PDU SMS is
    ''' being queued.
    ''' </summary>
    Public Sub CheckSignalQuality()
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")
        If m_boPhoneBusy Then Exit Sub

        Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
        sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT

        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CSQ, 2000, "AT+CSQ" & vbCr, "", sParams)
        Call vsclsATCommandManager.AddATCommand(sParams)

    End Sub

    ''' <summary>
    ''' Queues an AT+CBC battery query under the same conditions as CheckSignalQuality.
    ''' </summary>
    Public Sub CheckPhoneBattery()
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")
        If m_boPhoneBusy Then Exit Sub


        Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
        sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CBC, 2000, "AT+CBC" & vbCr, "", sParams)
        Call vsclsATCommandManager.AddATCommand(sParams)

    End Sub

    ''' <summary>
    ''' Selects strStorageName first, so strIndex refers to that storage, then queues AT+CMGD. The
    ''' index text is inserted unchanged, so values such as "3" or "1,4" pass straight to the phone.
    ''' </summary>
    Public Sub DeleteSMS(ByVal strIndex As String, ByVal strStorageName As String)
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")

        SetPhoneReadStorage(strStorageName)
        Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
        sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT
        vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGD, 2000, "AT+CMGD=" & strIndex & vbCr, "", sParams)
        Call vsclsATCommandManager.AddATCommand(sParams)
    End Sub


    ''' <summary>
    ''' Answers an incoming call with ATA, written directly to the port and not through the command
    ''' manager.
    ''' </summary>
    Public Sub Answer()
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")

        SerialPortSendText("ATA" & vbCr)
    End Sub

    ''' <summary>
    ''' Sends both ATH and AT+CHUP directly, one after the other, so the call is ended by whichever
    ''' of the two the phone supports.
    ''' </summary>
    Public Sub HangUp()
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")

        SerialPortSendText("ATH" & vbCr)
        SerialPortSendText("AT+CHUP" & vbCr)
    End Sub


    ''' <summary>
    ''' Raises OnInfoDial before the command is sent. The ";" after the number makes ATD place a
    ''' voice call rather than a data call.
    ''' </summary>
    Public Sub Dial(ByVal Number As String)
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")

        RaiseEvent OnInfoDial(Number)
        SerialPortSendText("ATD" & Number & ";" & vbCr)

    End Sub

    ''' <summary>
    ''' Queues AT+CMUT with intModus as its parameter; in AT+CMUT, 1 mutes the microphone and 0
    ''' unmutes it. The command ID is passed as the literal 16.
    ''' </summary>
    Public Sub Mute(ByVal intModus As Integer)
        If PhoneStatus <> PHONE_STATES.PS_READY Then Throw New Exception("Phone not ready")

        Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
        sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT
        vsclsATCommandManager.InitATCommandStruct(16, 2000, "AT+CMUT=" & intModus.ToString() & vbCr, "", sParams)
        Call vsclsATCommandManager.AddATCommand(sParams)
    End Sub


    ''' <summary>
    ''' Writes strCommand to the port unchanged and returns 1, or returns 0 when not ready. No vbCr
    ''' is appended, so the caller must include the terminator. SendATCommand behaves the same way.
    ''' </summary>
    Public Function ModemATCommand(ByVal strCommand As String) As Integer

        If PhoneStatus <> PHONE_STATES.PS_READY Then Return 0

        SerialPortSendText(strCommand)
        Return 1

    End Function

    Public Function SendATCommand(ByVal strCommand As String) As Integer

        If PhoneStatus <> PHONE_STATES.PS_READY Then Return 0

        SerialPortSendText(strCommand)
        Return 1

    End Function

    ''' <summary>
    ''' Raised by SerialPortSendText with each text written directly to the port.
    ''' </summary>
    Public Event OnInfo(ByVal strInfo As String)

#End Region

    Public Sub New()
        MyNew()
    End Sub

    ''' <summary>
    ''' Loads the stored Bluetooth settings and resolves the device, so a later
    ''' PortSetting("Bluetooth") needs no SetBluetoothPhone call. No Try surrounds the address parse
    ''' or the lookup, so any exception from them leaves New.
    ''' </summary>
    Private Sub MyNew()

        objclsBTSettings = New clsBTSettings
        Pronto.FormReader.ReadUserData(objclsBTSettings, "Phone.XML", "BLUETOOTHPHONE")

        Dim btAddr As New BluetoothEx.BT_ADDR(objclsBTSettings.DeviceAddress)
        BTPhone = BluetoothEx.Devices.FindDeviceFromAddress(btAddr)
        BTPhoneChannel = objclsBTSettings.Channel
        BTPhoneChannelChoice = objclsBTSettings.ChannelChoice

    End Sub


    ''' <summary>
    ''' Closes the port and destroys any Bluetooth virtual port when the object is finalized.
    ''' </summary>
    Protected Overrides Sub Finalize()
        ClosePhonePort()
        MyBase.Finalize()

    End Sub

    ''' <summary>
    ''' Sends the text as it stands and then raises OnInfo with it.
    ''' </summary>
    Private Sub SerialPortSendText(ByRef strCommand As String)

        PhoneSerialPort.SendText(strCommand)

        RaiseEvent OnInfo(strCommand)

    End Sub


    Public Sub SerialPortClose()
        PhoneSerialPort.Close()

    End Sub

    ''' <summary>
    ''' A serial port uses the active profile's baud rate, data bits, stop bits and parity. Any
    ''' other port, which is the Bluetooth virtual port, opens at a fixed 9600 baud, 8 data bits,
    ''' one stop bit and no parity.
    ''' </summary>
    Public Sub SerialPortOpen()
        If PhoneModemPort = COM_PORTS.SERIAL_COM_PORT Then
            PhoneSerialPort.Open(PhoneModemPort, clsPhoneGlobal.objConnectionConfigData.ProfileActiveBaudRate, clsPhoneGlobal.objConnectionConfigData.ProfileActiveDataBits, clsPhoneGlobal.objConnectionConfigData.ProfileActiveStopBits, clsPhoneGlobal.objConnectionConfigData.ProfileActiveParities, 0, 65536, 65536, "COM")
        Else ' Bluetooth Verbindung
            PhoneSerialPort.Open(PhoneModemPort, SerialPort.BaudRates.CBR_9600, 8, SerialPort.StopBits.ONESTOPBIT, SerialPort.Parities.NOPARITY, 0, 65536, 65536, "COM")
        End If
    End Sub

    ''' <summary>
    ''' Asserts both RTS and DTR.
    ''' </summary>
    Public Sub SerialPortSetRTSDTR()
        PhoneSerialPort.RTS = True
        PhoneSerialPort.DTR = True
    End Sub

    ''' <summary>
    ''' Handles comm events from PhoneSerialPort and is called by OnComPollingTimerTick. Received
    ''' text goes to the command manager's OnResponse, and exceptions there are swallowed so reading
    ''' continues on the next event.
    ''' </summary>
    Private Sub PhoneSerialPort_OnCommEvent(ByVal CommEvent As SerialPort.CommEvents) Handles PhoneSerialPort.OnCommEvent

        If CommEvent And SerialPort.CommEvents.EV_RXCHAR = SerialPort.CommEvents.EV_RXCHAR Then
            Try

                Dim strData As String

                ' Every available byte is read as text and given to the manager, which matches it
                ' against its pending commands.
                strData = PhoneSerialPort.ReceiveText
                clsPhoneGlobal.objvsclsATCommandManager.OnResponse(strData)


            Catch ex As Exception


            End Try
        End If

        Try
            ' A lost link shows up as an exception when RLSD is read, and that exception becomes
            ' OnPhoneLostConnection. The value that was read is not used.
            If (CommEvent And SerialPort.CommEvents.EV_RLSD) Then
                Dim boRet As Boolean = PhoneSerialPort.RLSD
            End If

        Catch ex As Exception
            RaiseEvent OnPhoneLostConnection()
        End Try

    End Sub
    ''' <summary>
    ''' Queues AT+CMGF=1 when the active profile is in text mode and AT+CMGF=0 in the PDU modes. The
    ''' choice depends on ProfileActiveSMSCodeMode.
    ''' </summary>
    Public Sub Make_SMSCodeModus(ByVal SMSCodeModus As Integer)
        Dim sParams As vsclsATCommandManager.ATCOMMAND_STRUCT
        sParams = New vsclsATCommandManager.ATCOMMAND_STRUCT
        If clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_TEXT Then
            'text mode
            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGF, 2000, "AT+CMGF=1" & vbCr, vbCrLf, sParams)
        Else
            'pdu mode
            vsclsATCommandManager.InitATCommandStruct(vsclsATCommandManager.enCOMMAND_ID.COMMAND_ID_CMGF, 2000, "AT+CMGF=0" & vbCr, vbCrLf, sParams)
        End If
        Call vsclsATCommandManager.AddATCommand(sParams)

    End Sub
    ''' <summary>
    ''' Runs on each tick of the owner's polling timer: first the read-all timeout check, then a
    ''' forced receive pass, so that data is read even when no comm event fired.
    ''' </summary>
    Public Sub OnComPollingTimerTick()
        Try

            CheckComPollingTimerTimeout()
            PhoneSerialPort_OnCommEvent(SerialPort.CommEvents.EV_RXCHAR)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A start time of 0 means no timeout is being watched. With a start of 5000 and a timeout
    ''' constant of 30000, the first tick after tick time 35000 gives up.
    ''' </summary>
    Private Sub CheckComPollingTimerTimeout()
        If intComPollingTimerStartTime > 0 Then
            If vsclsATCommandManager.GetTickTime() > intComPollingTimerStartTime + vsclsATCommandManager.C_ATCOMMAND_CMGL_WAIT_ANSWER_TIMEOUT Then
                ComPollingTimer_Enable(False, 0)
                ' On timeout the polling timer is disabled, all queued commands are dropped, and
                ' the read-all-finished event is raised with 0.
                vsclsATCommandManager.Init_vsclsATCommandManager()
                clsPhoneGlobal.objvsclsATCommandManager.MakeEvent_ATCommand_OnSMSReadAllFinished(0)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the start tick used by CheckComPollingTimerTimeout; 0 turns the timeout check off. It
    ''' also raises OnComPollingTimerEnable so the owner can start or stop its timer.
    ''' </summary>
    Public Sub ComPollingTimer_Enable(ByVal boEnable As Boolean, ByVal intTimePara As Integer)
        intComPollingTimerStartTime = intTimePara
        RaiseEvent OnComPollingTimerEnable(boEnable)
    End Sub

    ''' <summary>
    ''' Maps the active code mode to the number passed to the PDU coder. 0, 4 and 8 match the GSM
    ''' data coding scheme values for 7-bit, 8-bit and UCS2.
    ''' </summary>
    Public Function GetSMSCodeModusInternID() As Integer

        Select Case clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode
            Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT ' Hex 7 Bit
                Return 0
            Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT ' Hex 8 Bit
                Return 4
            Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_UNICODE ' Hex 16 Bit
                Return 8
            ' Text mode and any other mode also return 0, the 7-bit value.
            Case Else
                Return 0
        End Select

    End Function

End Class
