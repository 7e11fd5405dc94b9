' Holds a phone connection's user settings and connection adjustments in two private holder
' objects, plus runtime state about the phone's SMS storage and a battery/signal/connection status
' display. The constructor resets the storage and status state, then creates both holders with
' their default values. LoadAppPhoneSettings and LoadAppPhoneAdjustment fill the holders from a
' section of "Phone.XML" through Pronto.FormReader.ReadUserData, then bring out-of-range or
' textual values into the forms the properties expose. WriteAppPhoneSettings stores only the
' SETTING section back. Every public property reads or writes one field of a holder or structure
' directly, and only SMSShownState validates its input.
Imports Pronto


Public Class PhoneSettingData
    Private WithEvents FormReader As Pronto.FormReader

#Region "Members relating to the phone settings"
    ' ----------------------------------------------
    ' --- Phone setting specific members ---------
    ' ----------------------------------------------

    Private Const C_SETTING_AUTOFOREGROUNDONEVENT_DEFAULTVALUE As String = "0"
    Private Const C_SETTING_AUTOPHONENOTONAME_DEFAULTVALUE As String = "1"
    Private Const C_SETTING_AUTOPHONENOTONAMESEARCHSORT_DEFAULTVALUE As String = "0"

    ''' <summary>
    ''' Public because it is also the constructor default of the 16-bit user data header field,
    ''' which the read-only SMSUserDataHeader16Bit property exposes.
    ''' </summary>
    Public Const C_SETTING_SMSUSERDATAHEADER_8BIT As String = "0"

    Private Const C_SETTING_SMSSHOWNSTATE_DEFAULTVALUE As String = "0"

    ''' <summary>
    ''' Held as text and converted with CInt. It serves both as the constructor default and as the
    ''' fallback Check_Adjustment uses when a loaded interval is zero or negative.
    ''' </summary>
    Private Const C_ADJUSTMENT_SIGNALTIMER_DEFAULTVALUE As String = "10000"
    Private Const C_ADJUSTMENT_ATCOMMANDFLAGS_DEFAULTVALUE As String = ""
    ''' <summary>
    ''' Check_Adjustment looks for these as case-sensitive substrings anywhere in the loaded flag
    ''' text. A match suppresses the matching bit in intATCommandFlags.
    ''' </summary>
    Private Const C_ADJUSTMENT_ATCOMMANDFLAG_NOATZ As String = "NOATZ"
    Private Const C_ADJUSTMENT_ATCOMMANDFLAG_NOCMGL As String = "NOCMGL"

    ''' <summary>
    ''' Storage names the phone uses. They are public so callers can compare them with
    ''' CURRENTPHONEREADSTORAGE and the SMSSTORAGE adjustment.
    ''' </summary>
    Public Const C_PHONESTORAGE_SM As String = "SM"
    Public Const C_PHONESTORAGE_ME As String = "ME"
    Public Const C_PHONESTORAGE_MT As String = "MT"
    Private Const C_SETTINGFILE As String = "APPPHONE_SETTING.XML"

    ' my defintion
    Private Const C_SECTION_SETTING As String = "SETTING"
    ''' <summary>
    ''' Section names passed to FormReader to pick the part of "Phone.XML" each holder is read from
    ''' or written to.
    ''' </summary>
    Private Const C_SECTION_ADJUSTMENT As String = "ADJUSTMENT"

    Private Const C_SETTING_AUTOFOREGROUNDONEVENT As String = "AUTOFOREGROUNDONEVENT"
    Private Const C_SETTING_AUTOPHONENOTONAME As String = "AUTOPHONENOTONAME"
    Private Const C_SETTING_AUTOPHONENOTONAMESEARCHSORT As String = "AUTOPHONENOTONAMESEARCHSORT"
    Private Const C_SETTING_SMSSHOWNSTATE As String = "SMSSHOWNSTATE"
    Private Const C_ADJUSTMENT_SIGNALTIMER As String = "SIGNALTIMER"
    Private Const C_ADJUSTMENT_ATCOMMANDFLAGS As String = "ATCOMMANDFLAGS"
    Private Const C_ADJUSTMENT_CNMIPARA As String = "ATCNMIPARA"
    Private Const C_ADJUSTMENT_SMSSTORAGE As String = "SMSSTORAGE"
    Private Const C_ADJUSTMENT_PHONENOPREFIX As String = "PHONENOPREFIX"

    'liftime
    Private Class PhoneSettings
        ''' <summary>
        ''' Fields are kept as integers so FormReader can fill them. CheckSettings later resets any
        ''' value that falls outside its range.
        ''' </summary>
        Public intAutoForegroundOnEvent As Integer
        Public intAutoPhoneNoToName As Integer
        Public intAutoPhoneNoToNameSearchSort As Integer
        Public intSMSUserDataHeader16Bit As Integer
        Public intSMSShownState As Integer
        ''' <summary>
        ''' Defaults come from the string constants through CInt. The 16-bit header field starts
        ''' from the 8-bit constant "0", and no shown code changes it afterwards.
        ''' </summary>
        Public Sub New()
            intAutoForegroundOnEvent = CInt(C_SETTING_AUTOFOREGROUNDONEVENT_DEFAULTVALUE)
            intAutoPhoneNoToName = CInt(C_SETTING_AUTOPHONENOTONAME_DEFAULTVALUE)
            intAutoPhoneNoToNameSearchSort = CInt(C_SETTING_AUTOPHONENOTONAMESEARCHSORT_DEFAULTVALUE)
            intSMSUserDataHeader16Bit = CInt(C_SETTING_SMSUSERDATAHEADER_8BIT)
            intSMSShownState = CInt(C_SETTING_SMSSHOWNSTATE_DEFAULTVALUE)
        End Sub
    End Class
    Private objclsPhoneSettings As PhoneSettings
    ''' <summary>
    ''' Connection tuning values. strATCommandFlags holds the flag text as read, and
    ''' Check_Adjustment turns it into bits of intATCommandFlags.
    ''' </summary>
    Private Class PhoneAdjustment
        Public intPhoneConnectionTimerInterval As Integer
        Public intATCommandFlags As Integer
        Public strATCommandFlags As String
        Public strCNMIPARAMETER As String
        Public strSMSSTORAGE As String
        Public strPHONENOPREFIX As String
        ''' <summary>
        ''' Defaults are a 10000 interval, no flag bits, no flag text, CNMI parameter "1,1", no SMS
        ''' storage and phone number prefix "00".
        ''' </summary>
        Public Sub New()
            intPhoneConnectionTimerInterval = CInt(C_ADJUSTMENT_SIGNALTIMER_DEFAULTVALUE)
            intATCommandFlags = 0
            strATCommandFlags = ""
            strCNMIPARAMETER = "1,1"
            strSMSSTORAGE = ""
            strPHONENOPREFIX = "00"
        End Sub
    End Class
    Private objclsPhoneAdjustment As PhoneAdjustment


    ' --- read all sm, all me or all mt ---
    Private boCMGLParamAll As Boolean = True

    ''' <summary>
    ''' Runtime storage state. It is not loaded from or written to the file, and
    ''' Reset_PhoneStorageData returns it to its starting values.
    ''' </summary>
    Public Structure PHONESTORAGE_STRUCT
        ' -- storage available ? -----------------
        Public boStorageExist_SM As enAVAILABLE
        Public boStorageExist_ME As enAVAILABLE
        Public boStorageExist_MT As enAVAILABLE

        ' -- max. storage nums -------------------
        Public intStorageIndexMax_SM As Integer
        Public intStorageIndexMax_ME As Integer
        Public intStorageIndexMax_MT As Integer

        Public intStorageCounterMax As Integer
        ' at once user storage from 0 to intStorageCounterMax=10
        Public intStorageCounterCurrent As Integer
        Public strStorageCurrent As String
        ' called from user to select storage
        Public strStorageToSet As String
        Public intStatusReadingAllSMS As Integer
    End Structure
    ''' <summary>
    ''' The value 0 matches the reset value of intStatusReadingAllSMS, so a freshly reset object
    ''' reads as finished.
    ''' </summary>
    Public Enum SMStoReadStatuses
        All_SMS_read_FINISHED = 0
    End Enum
    Private structPhoneStorage As PHONESTORAGE_STRUCT

    Public Enum enAVAILABLE
        EN_NO
        EN_YES
        EN_UNKNOWN
    End Enum

    Public Sub New()
        MyBase.New()
        MyNew()
    End Sub
    ''' <summary>
    ''' Storage and status state is reset before the holders exist. This is fine because
    ''' Init_PhoneSettingData touches neither holder.
    ''' </summary>
    Private Sub MyNew()
        Init_PhoneSettingData()
        objclsPhoneSettings = New PhoneSettings
        objclsPhoneAdjustment = New PhoneAdjustment

    End Sub
    ''' <summary>
    ''' Any exception from the two resets is swallowed, so construction continues even if a reset
    ''' fails.
    ''' </summary>
    Public Sub Init_PhoneSettingData()
        Try
            Reset_PhoneStorageData()
            Reset_StatusDisplayBatteryAndSignalQuality()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Only the storage state is cleared on connect. Settings, adjustments and the status display
    ''' strings keep their values.
    ''' </summary>
    Public Sub ResetOnConnect_PhoneSettingData()
        Reset_PhoneStorageData()

    End Sub
    ''' <summary>
    ''' strConnectionStatus is not reset here. It stays Nothing until STATUSDISPLAY_CONNECTION is
    ''' set.
    ''' </summary>
    Public Sub Reset_StatusDisplayBatteryAndSignalQuality()
        structStatusDisplay.strBattery = ""
        structStatusDisplay.strSignalQuality = ""

    End Sub
    Private Sub Reset_PhoneStorageData()
        structPhoneStorage.boStorageExist_ME = enAVAILABLE.EN_UNKNOWN
        structPhoneStorage.boStorageExist_SM = enAVAILABLE.EN_UNKNOWN
        structPhoneStorage.boStorageExist_MT = enAVAILABLE.EN_UNKNOWN
        structPhoneStorage.intStorageIndexMax_ME = 0
        structPhoneStorage.intStorageIndexMax_SM = 0
        structPhoneStorage.intStorageIndexMax_MT = 0

        ' only a few phone-phone can set the storage, 
        ' therefore the use is limited by -1
        structPhoneStorage.intStorageCounterMax = -1
        structPhoneStorage.intStorageCounterCurrent = 0
        structPhoneStorage.strStorageCurrent = ""
        structPhoneStorage.strStorageToSet = ""

        ' 1..2..3..4 (get) 0 Stop (set)
        structPhoneStorage.intStatusReadingAllSMS = 0
    End Sub

    Public Shared Function CheckBit(ByVal Value1 As Integer, _
      ByVal b As Integer) As Boolean
        ' ------------------------------------------------------------------
        ' Purpose:  Shows whether the bit at the specified position is set
        Dim z As Integer

        ' Builds a single-bit mask through a floating-point power. For b=2 this gives z=4, so
        ' Value1=6 (binary 110) yields 6 And 4 = 4 and the result is True, while Value1=3 yields 0
        ' and False.
        z = CInt(2 ^ b)
        ' 0 = least significant bit
        If (Value1 And z) = z Then
            CheckBit = True
        Else
            CheckBit = False
        End If
    End Function
    Public Shared Function SetBit(ByVal Value1 As Integer, _
      ByVal b As Integer) As Integer
        ' ------------------------------------------------------------------
        ' Purpose:  Sets the bit at the specified position
        SetBit = Value1 Or CInt(2 ^ b)
    End Function
#End Region

    ' ---------------------------------------------
    ' -- Get/Set Properties ---------------------------
    ' ---------------------------------------------
#Region "Get/Set Properties"

    ' -- Phone Settings ------------------------------
    Public Property AutoForegroundOnEvent() As Integer
        Get
            Return objclsPhoneSettings.intAutoForegroundOnEvent
        End Get
        Set(ByVal Value As Integer)
            objclsPhoneSettings.intAutoForegroundOnEvent = Value
        End Set
    End Property
    Public Property AutoPhoneNoToName() As Integer
        Get
            Return objclsPhoneSettings.intAutoPhoneNoToName
        End Get
        Set(ByVal Value As Integer)
            objclsPhoneSettings.intAutoPhoneNoToName = Value
        End Set
    End Property
    Public Property AutoPhoneNoToNameSearchSort() As Integer
        Get
            Return objclsPhoneSettings.intAutoPhoneNoToNameSearchSort
        End Get
        Set(ByVal Value As Integer)
            objclsPhoneSettings.intAutoPhoneNoToNameSearchSort = Value
        End Set
    End Property

    Public Enum enConnectionDisplayStatus
        EN_CONNECTION_NO
        EN_CONNECTION_YES
        EN_DISCONNECTED_SUSPEND
        EN_DISCONNECTED_CONNECTIONLOST
        EN_DISCONNECTED_MANUAL
        EN_DISCONNECTED_BLUETOOTH_MASTERSWITCH
        EN_DISCONNECTED_BLUETOOTH_INIT
        EN_DISCONNECTED_BLUETOOTH_AUTHORIZE
        EN_DISCONNECTED_SERIALINTERFACE_INIT
        EN_DISCONNECTED_SERIALINTERFACE_NOTRAFFIC
        EN_DISCONNECTED_CONNECTIONPROFILE_NONE_SELECTED
        EN_DISCONNECTED_GPRS
    End Enum

    Public Enum enSMSSHOWNSTATE
        EN_SHOWN_ALLINCOMING
        EN_SHOWN_UNREAD
        EN_SHOWN_READ
        EN_SHOWN_ALLDATA
        ' stays at last index
        ' if adjust stuff (use list view state)
        ' to restore the 
        ' selected index with selected index
        ' at initialize
        EN_SHOWN_LAST
    End Enum

    Public Property SMSShownState() As Integer
        Get
            Return objclsPhoneSettings.intSMSShownState
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then Value = 0
            ' EN_SHOWN_LAST is 4, so the valid range is 0 to 3. Out-of-range values fall back to 0
            ' rather than being clamped: -2 becomes 0, 5 becomes 0 and 3 stays 3.
            If Value >= enSMSSHOWNSTATE.EN_SHOWN_LAST Then
                Value = 0
            End If
            objclsPhoneSettings.intSMSShownState = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only because the value comes only from the holder's constructor. CheckSettings does not
    ''' check it.
    ''' </summary>
    Public ReadOnly Property SMSUserDataHeader16Bit() As Integer
        Get
            Return objclsPhoneSettings.intSMSUserDataHeader16Bit
        End Get
    End Property


    ' -- Phone Adjustment ----------------------------

    Public Property PhoneConnectionTimerInterval() As Integer
        Get
            Return objclsPhoneAdjustment.intPhoneConnectionTimerInterval
        End Get
        Set(ByVal Value As Integer)
            objclsPhoneAdjustment.intPhoneConnectionTimerInterval = Value
        End Set
    End Property
    Public Property ATCNMIParamPart() As String
        Get
            Return objclsPhoneAdjustment.strCNMIPARAMETER
        End Get
        Set(ByVal Value As String)
            objclsPhoneAdjustment.strCNMIPARAMETER = Value
        End Set
    End Property


    Public Property STATUSDISPLAY_BATTERY() As String
        Get
            Return structStatusDisplay.strBattery
        End Get
        Set(ByVal Value As String)
            structStatusDisplay.strBattery = Value
        End Set
    End Property
    Public Property STATUSDISPLAY_SIGNALQUALITY() As String
        Get
            Return structStatusDisplay.strSignalQuality
        End Get
        Set(ByVal Value As String)
            structStatusDisplay.strSignalQuality = Value
        End Set
    End Property
    ''' <summary>
    ''' Free text. It is not tied to enConnectionDisplayStatus by any code shown here.
    ''' </summary>
    Public Property STATUSDISPLAY_CONNECTION() As String
        Get
            Return structStatusDisplay.strConnectionStatus
        End Get
        Set(ByVal Value As String)
            structStatusDisplay.strConnectionStatus = Value
        End Set
    End Property

    Public Property SMSSTORAGE() As String
        Get
            Return objclsPhoneAdjustment.strSMSSTORAGE
        End Get
        Set(ByVal Value As String)
            objclsPhoneAdjustment.strSMSSTORAGE = Value
        End Set
    End Property
    Public Property PHONENOPREFIX() As String
        Get
            Return objclsPhoneAdjustment.strPHONENOPREFIX
        End Get
        Set(ByVal Value As String)
            objclsPhoneAdjustment.strPHONENOPREFIX = Value
        End Set
    End Property

#Region "Get/Set Properties of Phone Storage"
    Private structStatusDisplay As STATUSDISPLAY
    Public Structure STATUSDISPLAY
        Public strBattery As String
        Public strSignalQuality As String
        Public strConnectionStatus As String
    End Structure
#End Region

    Public Property CURRENTPHONEREADSTORAGE() As String
        Get
            Return structPhoneStorage.strStorageCurrent
        End Get
        Set(ByVal Value As String)
            structPhoneStorage.strStorageCurrent = Value
        End Set
    End Property
    Public Property StatusReadingAllSMS() As Integer
        Get
            Return structPhoneStorage.intStatusReadingAllSMS
        End Get
        Set(ByVal Value As Integer)
            structPhoneStorage.intStatusReadingAllSMS = Value
        End Set
    End Property
    Public Property StorageCounterMax() As Integer
        Get
            Return structPhoneStorage.intStorageCounterMax
        End Get
        Set(ByVal Value As Integer)
            structPhoneStorage.intStorageCounterMax = Value
        End Set
    End Property
    Public Property StorageCounterCurrent() As Integer
        Get
            Return structPhoneStorage.intStorageCounterCurrent
        End Get
        Set(ByVal Value As Integer)
            structPhoneStorage.intStorageCounterCurrent = Value
        End Set
    End Property
    Public Property StorageIndexMax_SM() As Integer
        Get
            Return structPhoneStorage.intStorageIndexMax_SM
        End Get
        Set(ByVal Value As Integer)
            structPhoneStorage.intStorageIndexMax_SM = Value
        End Set
    End Property
    Public Property StorageIndexMax_ME() As Integer
        Get
            Return structPhoneStorage.intStorageIndexMax_ME
        End Get
        Set(ByVal Value As Integer)
            structPhoneStorage.intStorageIndexMax_ME = Value
        End Set
    End Property
    Public Property StorageIndexMax_MT() As Integer
        Get
            Return structPhoneStorage.intStorageIndexMax_MT
        End Get
        Set(ByVal Value As Integer)
            structPhoneStorage.intStorageIndexMax_MT = Value
        End Set
    End Property
    Public Property StorageExist_ME() As enAVAILABLE
        Get
            Return structPhoneStorage.boStorageExist_ME
        End Get
        Set(ByVal Value As enAVAILABLE)
            structPhoneStorage.boStorageExist_ME = Value
        End Set
    End Property
    Public Property StorageExist_MT() As enAVAILABLE
        Get
            Return structPhoneStorage.boStorageExist_MT
        End Get
        Set(ByVal Value As enAVAILABLE)
            structPhoneStorage.boStorageExist_MT = Value
        End Set
    End Property
    Public Property StorageExist_SM() As enAVAILABLE
        Get
            Return structPhoneStorage.boStorageExist_SM
        End Get
        Set(ByVal Value As enAVAILABLE)
            structPhoneStorage.boStorageExist_SM = Value
        End Set
    End Property

    ''' <summary>
    ''' USE_ATZ (1) and USE_CMGL (2) act as bit positions for SetBit and CheckBit, not as mask
    ''' values, so they correspond to masks 2 and 4.
    ''' </summary>
    Public Enum enATCOMMANDFLAGS
        EN_ACTOMMANDFLAG_START
        EN_ACTOMMANDFLAG_USE_ATZ
        EN_ACTOMMANDFLAG_USE_CMGL
        EN_ACTOMMANDFLAG_LAST
    End Enum
    Public Property ATCommandFlags() As Integer
        Get
            Return objclsPhoneAdjustment.intATCommandFlags
        End Get
        Set(ByVal Value As Integer)
            objclsPhoneAdjustment.intATCommandFlags = Value
        End Set
    End Property
    Public Property propboCMGLParamAll() As Boolean
        Get
            Return boCMGLParamAll
        End Get
        Set(ByVal Value As Boolean)
            boCMGLParamAll = Value
        End Set
    End Property

#End Region

#Region "Load and write methods for settings and adjustments"
    ''' <summary>
    ''' Converts the flag text into bits, then clears the text. With text "NOATZ", the ATZ bit is
    ''' skipped and SetBit(0, 2) gives intATCommandFlags = 4. Bits are only ever added here, so a
    ''' bit already set before this call is kept.
    ''' </summary>
    Private Sub Check_Adjustment(ByRef objclsPhoneAdjustmentPara As PhoneAdjustment)
        Dim nIndex As Integer

        nIndex = objclsPhoneAdjustmentPara.strATCommandFlags.IndexOf(C_ADJUSTMENT_ATCOMMANDFLAG_NOATZ)
        If nIndex < 0 Then objclsPhoneAdjustmentPara.intATCommandFlags = SetBit(objclsPhoneAdjustmentPara.intATCommandFlags, enATCOMMANDFLAGS.EN_ACTOMMANDFLAG_USE_ATZ)

        nIndex = objclsPhoneAdjustmentPara.strATCommandFlags.IndexOf(C_ADJUSTMENT_ATCOMMANDFLAG_NOCMGL)
        If nIndex < 0 Then objclsPhoneAdjustmentPara.intATCommandFlags = SetBit(objclsPhoneAdjustmentPara.intATCommandFlags, enATCOMMANDFLAGS.EN_ACTOMMANDFLAG_USE_CMGL)
        ' The text has served its purpose once it is converted. Only the integer form is read
        ' afterwards, through ATCommandFlags.
        objclsPhoneAdjustmentPara.strATCommandFlags = ""

        ' A zero or negative interval from the file is replaced by the 10000 default. Positive
        ' values pass through unchanged.
        If objclsPhoneAdjustmentPara.intPhoneConnectionTimerInterval <= 0 Then
            objclsPhoneAdjustmentPara.intPhoneConnectionTimerInterval = CInt(C_ADJUSTMENT_SIGNALTIMER_DEFAULTVALUE)
        End If

    End Sub
    ''' <summary>
    ''' An exception from reading is swallowed, and Check_Adjustment still runs, so the flag
    ''' conversion also applies to the defaults when the file cannot be read.
    ''' </summary>
    Public Sub LoadAppPhoneAdjustment()
        Try
            Pronto.FormReader.ReadUserData(objclsPhoneAdjustment, "Phone.XML", C_SECTION_ADJUSTMENT)
        Catch ex As Exception

        End Try
        ' Runs even after a failed read, so the default empty flag text turns into both the
        ' USE_ATZ and USE_CMGL bits.
        Check_Adjustment(objclsPhoneAdjustment)
    End Sub
    ''' <summary>
    ''' Each out-of-range value is replaced by that field's default rather than by the nearest
    ''' bound. AutoForegroundOnEvent and AutoPhoneNoToName accept 0 to 1, SearchSort accepts 0 to 2
    ''' and SMSShownState accepts 0 to 3. For example, SearchSort 3 becomes 0 and AutoPhoneNoToName
    ''' -1 becomes 1.
    ''' </summary>
    Private Sub CheckSettings(ByRef objclsPhoneSettingsPara As PhoneSettings)
        If objclsPhoneSettingsPara.intAutoForegroundOnEvent < 0 Then
            objclsPhoneSettingsPara.intAutoForegroundOnEvent = CInt(C_SETTING_AUTOFOREGROUNDONEVENT_DEFAULTVALUE)
        End If
        If objclsPhoneSettingsPara.intAutoForegroundOnEvent > 1 Then
            objclsPhoneSettingsPara.intAutoForegroundOnEvent = CInt(C_SETTING_AUTOFOREGROUNDONEVENT_DEFAULTVALUE)
        End If

        If objclsPhoneSettingsPara.intAutoPhoneNoToName < 0 Then
            objclsPhoneSettingsPara.intAutoPhoneNoToName = CInt(C_SETTING_AUTOPHONENOTONAME_DEFAULTVALUE)
        End If
        If objclsPhoneSettingsPara.intAutoPhoneNoToName > 1 Then
            objclsPhoneSettingsPara.intAutoPhoneNoToName = CInt(C_SETTING_AUTOPHONENOTONAME_DEFAULTVALUE)
        End If

        If objclsPhoneSettingsPara.intAutoPhoneNoToNameSearchSort < 0 Then
            objclsPhoneSettingsPara.intAutoPhoneNoToNameSearchSort = CInt(C_SETTING_AUTOPHONENOTONAMESEARCHSORT_DEFAULTVALUE)
        End If
        If objclsPhoneSettingsPara.intAutoPhoneNoToNameSearchSort > 2 Then
            objclsPhoneSettingsPara.intAutoPhoneNoToNameSearchSort = CInt(C_SETTING_AUTOPHONENOTONAMESEARCHSORT_DEFAULTVALUE)
        End If

        If objclsPhoneSettingsPara.intSMSShownState < 0 Then
            objclsPhoneSettingsPara.intSMSShownState = CInt(C_SETTING_SMSSHOWNSTATE_DEFAULTVALUE)
        End If
        If objclsPhoneSettingsPara.intSMSShownState >= enSMSSHOWNSTATE.EN_SHOWN_LAST Then
            objclsPhoneSettingsPara.intSMSShownState = CInt(C_SETTING_SMSSHOWNSTATE_DEFAULTVALUE)
        End If
    End Sub
    ''' <summary>
    ''' Like the adjustment load, an exception from reading is swallowed and the defaults are kept,
    ''' so the caller goes on to load the adjustment and connect.
    ''' </summary>
    Public Sub LoadAppPhoneSettings()
        Try
            Pronto.FormReader.ReadUserData(objclsPhoneSettings, "Phone.XML", C_SECTION_SETTING)
        Catch ex As Exception

        End Try
        ' Validates whatever the holder contains after the attempt, whether file values or
        ' constructor defaults.
        CheckSettings(objclsPhoneSettings)
    End Sub
    ''' <summary>
    ''' Only the SETTING section is written. Adjustment values are never written back by this class.
    ''' Failures are swallowed, so the caller gets no indication that the write did not happen.
    ''' </summary>
    Public Sub WriteAppPhoneSettings()
        Try
            Pronto.FormReader.WriteUserData(objclsPhoneSettings, "Phone.XML", C_SECTION_SETTING)
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
