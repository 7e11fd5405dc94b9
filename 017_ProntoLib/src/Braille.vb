''' <summary>
''' Drives a braille display and turns its input into client events. Text goes into TheChars with
''' per-cell TheAttributes, UpdateDisplay translates it through a loaded byte table into TheDots,
''' and UpdateDots pushes that buffer to whichever device SelectDevice chose. For the built-in
''' display, output goes through the BRH helper calls or I2C, and key, joystick and wake-up input
''' arrives as registered window messages handled in WndProc. For external devices, bytes from a
''' serial port or Bluetooth RFCOMM channel feed a BrailleProtocolOutbound object, whose events are
''' forwarded to clients and whose outgoing packets leave through ChannelSend. The constructors
''' register messages, load the translation table and select a device before UpdateDisplay can run,
''' and any change of CellCount reallocates every buffer and discards its content.
''' </summary>
Public Class Braille
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

#Region " API Declares and Constants "
    ''' <summary>
    ''' Returns a system-wide message ID for a name, so the same name gives the same ID here and in
    ''' the helper that posts input messages.
    ''' </summary>
    Private Declare Function RegisterWindowMessage Lib "coredll" Alias "RegisterWindowMessage" (ByVal MessageName As String) As Integer
    Protected Declare Sub BRHInit Lib "ProntoHelpers" Alias "BRHInit" ()
    Protected Declare Sub BRHTerminate Lib "ProntoHelpers" Alias "BRHTerminate" ()
    Protected Declare Sub BRHSetDots Lib "ProntoHelpers" Alias "BRHSetDots" (ByVal Dots() As Byte)
    Protected Declare Sub BRHPowerOn Lib "ProntoHelpers" Alias "BRHPowerOn" ()
    Protected Declare Sub BRHPowerOff Lib "ProntoHelpers" Alias "BRHPowerOff" ()
    ''' <summary>
    ''' The constructors register the window handle only on the built-in paths, and Dispose
    ''' unregisters it only for BuiltinDisplay.
    ''' </summary>
    Private Declare Function MHRegisterInputClient Lib "ProntoHelpers" Alias "MHRegisterInputClient" (ByVal Hwnd As Integer) As Integer
    Private Declare Function MHUnregisterInputClient Lib "ProntoHelpers" Alias "MHUnregisterInputClient" (ByVal Hwnd As Integer) As Integer
    Private Declare Function CreateEvent Lib "coredll" Alias "CreateEvent" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As Integer) As IntPtr
    Private Declare Function EventModify Lib "coredll" Alias "EventModify" (ByVal hEvent As IntPtr, ByVal func As Integer) As Integer
    Private Declare Function WaitForSingleObject Lib "coredll" Alias "WaitForSingleObject" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    Private Const INFINITE As Integer = &HFFFFFFFF
    Private Const EVENT_SET As Integer = 3
#End Region

#Region " Events (what client sees) "
    Public Event OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Event OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Event OnSensor(ByVal Sensor As Int16, ByVal TimeStamp As Long)
    Public Event OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Event OnJoystick(ByVal Direction As Integer, ByVal TimeStamp As Long)
    ''' <summary>
    ''' Raised from WndProc for the built-in display and from Prot_OnTransportConnected for external
    ''' devices, carrying the current CellCount and device ID.
    ''' </summary>
    Public Event OnDeviceReady(ByVal CellCnt As Integer, ByVal DeviceID As String)
    Public Event OnDeviceDisconnected()
#End Region

#Region " Properties "
    ''' <summary>
    ''' Setting this reallocates TheDots, TheChars and TheAttributes through SetBuffersForDevice, so
    ''' all buffered text, attributes and dots are lost, and the hardware is not touched until the
    ''' next SetText, UpdateDisplay or UpdateDots.
    ''' </summary>
    Public Property CellCount() As Integer
        Get
            Return iCellCount
        End Get
        Set(ByVal Value As Integer)
            iCellCount = Value
            SetBuffersForDevice(iCellCount)
        End Set
    End Property

    Public ReadOnly Property DeviceID() As String
        Get
            Return iDeviceID
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' The channel is stored before the device branch because ChannelInit dispatches on TheChannel.
    ''' Errors from opening the serial port are swallowed so protocol initialization still runs.
    ''' Vario25 and DM80 have no branch here and fall to Case Else, which raises error vbObjectError
    ''' + 1001.
    ''' </summary>
    Public Sub SelectDevice(ByVal Device As enBrailleDevices, ByVal CommChannel As enDeviceCommChannel, Optional ByVal PortNumber As Integer = 1)
        ' configures the hardware devices
        Dim Msg As Microsoft.WindowsCE.Forms.Message
        TheDevice = Device
        TheChannel = CommChannel
        Select Case TheDevice
            Case enBrailleDevices.None

            Case enBrailleDevices.BuiltinDisplay
                ' initialize the internal display controller
                Select Case Utilities.DeviceType
                    ' If the device type matches none of these cases, CellCount and the device ID
                    ' keep their previous values. BRHInit runs only for PRONTO_18, matching
                    ' Dispose, which calls BRHTerminate only for that type.
                    Case Utilities.ProntoDeviceTypes.PRONTO_18
                        CellCount = 18
                        iDeviceID = "Evvelio Pronto18"
                        Call BRHInit()
                    Case Utilities.ProntoDeviceTypes.PRONTO_18NT
                        CellCount = 18
                        iDeviceID = "Evvelio Pronto18"
                    Case Utilities.ProntoDeviceTypes.PRONTO_40
                        CellCount = 40
                        iDeviceID = "Evvelio Pronto40"
                End Select
                SetBuffersForDevice(CellCount)
                ' send ourselves a message
                Msg = New Microsoft.WindowsCE.Forms.Message
                ' Posting rather than raising directly defers OnDeviceReady until the message loop
                ' runs WndProc. It therefore fires after SelectDevice and the constructor return,
                ' so a client can attach handlers first.
                Msg.HWnd = Me.Hwnd
                Msg.Msg = UM_INTERNAL_TRANSPORT_CONNECTED
                PostMessage(Msg)
                ' Blanks the buffer and pushes it, so the display starts empty.
                ClearDots()
            Case enBrailleDevices.VarioAuto
                ' 84 is only a starting size; for VarioAuto, Prot_OnCellCount replaces it when the
                ' protocol reports the real count.
                CellCount = 84
                Prot = New BrailleProtocolEvvelioOutbound("VARIO")
                Select Case CommChannel
                    Case enDeviceCommChannel.Serial
                        Try
                            ChannelInit(PortNumber, "COM")
                        Catch e As Exception
                        End Try
                        Prot.Initialize()
                    Case enDeviceCommChannel.USB
                    Case enDeviceCommChannel.IrDA
                    Case enDeviceCommChannel.Bluetooth
                        ' For Bluetooth, Prot.Initialize is not called here;
                        ' Chan_OnDeviceConnected runs it once the RFCOMM link is up. USB and IrDA
                        ' open nothing.
                        ChannelInit(0, "COM")
                End Select

            Case enBrailleDevices.Vario40
                CellCount = 40
                Prot = New BrailleProtocolEvvelioOutbound("VARIO")
                Try
                    ' ChannelInit dispatches on TheChannel, so this opens whatever channel the
                    ' caller passed, and PortNumber matters only for Serial.
                    ChannelInit(PortNumber, "COM")
                Catch e As Exception
                End Try
                Prot.Initialize()
                ' Feeds a fixed byte sequence into the protocol's input as though the device had
                ' sent it, the same path Port_OnCommEvent uses for real received data.
                Prot.AddInputStream(New Byte() {&H1B, &H84, 66, 65, 85, 77, 32, 86, 65, 82, 73, 79, 32, 52, 48, 32, 32, 32, &H1B, 1, 40})

            Case enBrailleDevices.Vario80
                CellCount = 84
                Prot = New BrailleProtocolEvvelioOutbound("VARIO")
                Try
                    ChannelInit(PortNumber, "COM")
                Catch e As Exception
                End Try
                Prot.Initialize()
                Prot.AddInputStream(New Byte() {&H1B, &H84, 66, 65, 85, 77, 32, 86, 65, 82, 73, 79, 32, 56, 48, 32, 32, 32, &H1B, 1, 84})

            Case Else
                Err.Raise(vbObjectError + 1001, "Braille", "Unsupported device")
        End Select
    End Sub

    ''' <summary>
    ''' Copies Dots into TheDots starting at cell StartPosition, stops at the end of TheDots and
    ''' returns the number of cells copied. Example: with 18 cells (upper bound 17), five bytes at
    ''' StartPosition 15 copy Dots(0..2) into cells 15..17 and return 3. Dots itself is not changed
    ''' despite ByRef. With SetNow, UpdateDots pushes the whole buffer, not just the copied range.
    ''' </summary>
    Public Function SetDots(ByRef Dots() As Byte, Optional ByVal StartPosition As Int32 = 0, Optional ByVal SetNow As Boolean = True) As Int32
        ' sets the dots for a physical braille display. Start position is zero based
        Dim UB1, UB2 As Int32
        Dim i, j As Int32
        SetDots = 0
        UB1 = Dots.GetUpperBound(0)
        UB2 = TheDots.GetUpperBound(0)
        For i = 0 To UB1
            j = i + StartPosition
            If j > UB2 Then
                Exit For
            Else
                TheDots(j) = Dots(i)
                SetDots += 1
            End If
        Next
        If SetNow Then
            UpdateDots()
        End If
    End Function

    ''' <summary>
    ''' Zeroes the first CellCount bytes of TheDots only. TheChars and TheAttributes keep their
    ''' text, so a later UpdateDisplay redraws it.
    ''' </summary>
    Public Sub ClearDots(Optional ByVal SetNow As Boolean = True)
        ' clears all dots on the display
        Array.Clear(TheDots, 0, CellCount)
        If SetNow Then
            UpdateDots()
        End If
    End Sub

    ''' <summary>
    ''' Sends an all-zero buffer the same length as TheDots, so the next UpdateDots restores the
    ''' buffered dots. Does nothing for device None.
    ''' </summary>
    Public Sub ClearDisplay()
        ' clears the physical braille device (does not alter the output buffer)
        Dim FreshDots() As Byte
        ReDim FreshDots(TheDots.GetLength(0) - 1)
        Select Case TheDevice
            Case enBrailleDevices.BuiltinDisplay
                Select Case Utilities.DeviceType
                    Case Utilities.ProntoDeviceTypes.PRONTO_18
                        ' Priority is raised to Highest just around the helper call, then set to
                        ' Normal rather than back to whatever it was before.
                        System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest
                        BRHSetDots(FreshDots)
                        System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Normal
                    Case Utilities.ProntoDeviceTypes.PRONTO_40
                        Call I2C.WritePICBuffer(1, 40, FreshDots)
                    Case Utilities.ProntoDeviceTypes.PRONTO_18NT
                        Call I2C.WritePICBuffer(1, 18, FreshDots)
                End Select
            Case enBrailleDevices.VarioAuto, enBrailleDevices.Vario40, enBrailleDevices.Vario80
                Prot.SetDots(FreshDots)
        End Select
    End Sub

    ''' <summary>
    ''' Built-in types use BRHSetDots or an I2C write, the Vario types hand the buffer to
    ''' Prot.SetDots, and device None does nothing.
    ''' </summary>
    Public Sub UpdateDots()
        ' physically sets the display from the output buffer
        Select Case TheDevice
            Case enBrailleDevices.BuiltinDisplay
                Select Case Utilities.DeviceType
                    Case Utilities.ProntoDeviceTypes.PRONTO_18
                        System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest
                        BRHSetDots(TheDots)
                        System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Normal
                    Case Utilities.ProntoDeviceTypes.PRONTO_40
                        ' The I2C length is fixed per device type (40 or 18), independent of
                        ' TheDots.Length.
                        Call I2C.WritePICBuffer(1, 40, TheDots)
                    Case Utilities.ProntoDeviceTypes.PRONTO_18NT
                        Call I2C.WritePICBuffer(1, 18, TheDots)
                End Select
            Case enBrailleDevices.VarioAuto, enBrailleDevices.Vario40, enBrailleDevices.Vario80
                Prot.SetDots(TheDots)
        End Select
    End Sub

    ''' <summary>
    ''' Loads TableName from the folder of the executing assembly's first module. The result is a
    ''' table indexed by UTF-16 code unit, holding one dots byte per character.
    ''' </summary>
    Public Sub SelectTranslationTable(ByVal TableName As String)
        ' loads the table of character to dots mappings
        Dim TTFileName As String
        Dim TTStream As System.IO.FileStream

        TTFileName = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
        TTFileName = TTFileName & "\" & TableName
        ' Under On Error Resume Next a missing or unreadable file does not throw. The ReDim still
        ' runs and the table stays all zero, so every character renders as a blank cell.
        On Error Resume Next
        TTStream = System.IO.File.OpenRead(TTFileName)
        ' ReDim's bound is inclusive, giving indexes 0..65536, which covers every AscW result
        ' (0..65535). A file shorter than 65536 bytes leaves the remaining entries zero.
        ReDim TheTranslationTable(65536)
        TTStream.Read(TheTranslationTable, 0, 65536)

    End Sub

    ''' <summary>
    ''' Writes Text into TheChars from StartPosition, gives each written cell Attribute, and returns
    ''' how many characters fit. Example: with 18 cells, StartPosition 15 and text "Hello", "Hel"
    ''' lands in cells 15..17 and the call returns 3. With Clear, all cells first become spaces with
    ''' no attribute; without it, cells outside the written range keep their old content.
    ''' CursorPosition -1, the default, lies outside the buffer, so no cursor is drawn.
    ''' </summary>
    Public Function SetText(ByVal Text As String, Optional ByVal CursorPosition As Int32 = -1, Optional ByVal Attribute As enBrailleAttribute = enBrailleAttribute.None, Optional ByVal StartPosition As Integer = 0, Optional ByVal Clear As Boolean = True, Optional ByVal SetNow As Boolean = True) As Int32
        ' sets the text into the character buffer
        Dim j As Int32
        If Clear Then
            For j = TheChars.GetLowerBound(0) To TheChars.GetUpperBound(0)
                TheChars(j) = " "
                TheAttributes(j) = enBrailleAttribute.None
            Next
        End If
        Dim iLastPos As Int32
        For j = 0 To Text.Length - 1
            iLastPos = StartPosition + j
            If iLastPos > TheChars.GetUpperBound(0) Then
                Exit For
            Else
                TheChars(iLastPos) = Text.Chars(j)
                TheAttributes(iLastPos) = Attribute
                ' SetText is the implicit return variable and starts at 0, so empty text returns
                ' 0.
                SetText += 1
            End If
        Next
        TheCursorPosition = CursorPosition
        If SetNow Then
            UpdateDisplay()
        End If
    End Function

    ''' <summary>
    ''' Rebuilds every cell of TheDots from TheChars, TheAttributes, the braille style and the
    ''' cursor, then pushes it through SetDots and UpdateDots. Any dots written directly with
    ''' SetDots are overwritten.
    ''' </summary>
    Public Sub UpdateDisplay()

        ' updates dots array from chars array, then calls SetDots to set the display itself
        Dim i As Int32
        ' iterate through text array
        For i = TheChars.GetLowerBound(0) To TheChars.GetUpperBound(0)
            ' look up dots position
            Select Case TheBrailleStyle
                Case enBrailleStyle.EightDot
                    ' AscW gives the UTF-16 code unit, 0 to 65535, used directly as the table
                    ' index, so a table must already be loaded.
                    TheDots(i) = TheTranslationTable(AscW(TheChars(i)))
                Case enBrailleStyle.SixDot
                    ' SixDot keeps only the low six bits. For example, a table byte of &HFF
                    ' becomes &H3F, and a Dot8 attribute then sets bit 7 to give &HBF.
                    TheDots(i) = TheTranslationTable(AscW(TheChars(i))) And &H3F
                Case Else
                    TheDots(i) = TheTranslationTable(AscW(TheChars(i)))
            End Select
            ' set attributes
            Select Case TheAttributes(i)
                ' Attribute enum values equal the bits they set (64, 128, 192), ORed on top of the
                ' translated pattern.
                Case enBrailleAttribute.Dot7
                    TheDots(i) = TheDots(i) Or &H40
                Case enBrailleAttribute.Dot8
                    TheDots(i) = TheDots(i) Or &H80
                Case enBrailleAttribute.Dot78
                    TheDots(i) = TheDots(i) Or &HC0
            End Select
        Next
        ' apply Cursor
        If TheCursorPosition >= TheDots.GetLowerBound(0) And TheCursorPosition <= TheDots.GetUpperBound(0) Then
            ' The cursor is applied after attributes, so Block overrides them. None and
            ' UserDefined leave the cell unchanged. TheCursorPosition defaults to 0, so before any
            ' SetText a non-None style marks cell 0.
            Select Case TheCursorStyle
                Case enCursorStyle.None

                Case enCursorStyle.Underline
                    TheDots(TheCursorPosition) = TheDots(TheCursorPosition) Or &HC0
                Case enCursorStyle.Block
                    TheDots(TheCursorPosition) = &HFF
                Case enCursorStyle.UserDefined

            End Select
        End If
        ' physically set dots
        SetDots(TheDots)

    End Sub

    ''' <summary>
    ''' Setting CursorStyle, and likewise BrailleStyle, redraws immediately through UpdateDisplay.
    ''' </summary>
    Public Property CursorStyle() As enCursorStyle
        Get
            Return TheCursorStyle
        End Get
        Set(ByVal Value As enCursorStyle)
            TheCursorStyle = Value
            UpdateDisplay()
        End Set
    End Property

    Public Property BrailleStyle() As enBrailleStyle
        Get
            Return TheBrailleStyle
        End Get
        Set(ByVal Value As enBrailleStyle)
            TheBrailleStyle = Value
            UpdateDisplay()
        End Set
    End Property

    ''' <summary>
    ''' Affects only the built-in display. Turning power on resends TheDots, so the cells show the
    ''' current buffer again.
    ''' </summary>
    Public WriteOnly Property DisplayPower() As Boolean
        Set(ByVal Value As Boolean)
            Select Case TheDevice
                Case enBrailleDevices.BuiltinDisplay
                    Select Case Utilities.DeviceType
                        Case Utilities.ProntoDeviceTypes.PRONTO_18
                            If Value Then
                                BRHPowerOn()
                                BRHSetDots(TheDots)
                            Else
                                BRHPowerOff()
                            End If
                        Case Utilities.ProntoDeviceTypes.PRONTO_40, Utilities.ProntoDeviceTypes.PRONTO_18NT
                            If Value Then
                                ' After the power-on write the code waits 50 ms before sending the
                                ' buffer. Here it sends TheDots.Length cells rather than the fixed
                                ' counts UpdateDots uses.
                                I2C.WritePIC(182, 1)
                                System.Threading.Thread.Sleep(50)
                                I2C.WritePICBuffer(1, TheDots.Length, TheDots)
                            Else
                                I2C.WritePIC(182, 0)
                            End If
                    End Select
            End Select
        End Set
    End Property
#End Region

#Region " Declarations "
    ''' <summary>
    ''' Starts at 1, so a device type outside the known cases still gets a one-cell buffer from
    ''' SelectDevice. Writing this public field directly, unlike the CellCount property, does not
    ''' resize the buffers.
    ''' </summary>
    Public iCellCount As Int32 = 1
    Public iDeviceID As String = ""

    ' Braille devices
    Public Enum enBrailleDevices As Byte
        None = 0
        BuiltinDisplay = 1
        VarioAuto = 2
        Vario25 = 3
        Vario40 = 4
        Vario80 = 5
        DM80 = 6
    End Enum
    ' Communication channels
    Public Enum enDeviceCommChannel As Byte
        None = 0
        InternalPort = 1
        Serial = 2
        IrDA = 3
        USB = 4
        Bluetooth = 5
        HID = 6
    End Enum
    ' cursor styles
    Public Enum enCursorStyle As Byte
        None = 0
        Underline = 1
        Block = 2
        UserDefined = 3
    End Enum
    ' Braille style
    Public Enum enBrailleStyle As Byte
        SixDot = 0
        EightDot = 1
    End Enum
    ' Attributes
    Public Enum enBrailleAttribute As Byte
        None = 0
        Dot7 = 64
        Dot8 = 128
        Dot78 = 192
        NOATTRIB = None
    End Enum

    Protected WithEvents Port As SerialPort
    Protected WithEvents Prot As BrailleProtocolOutbound
    Protected WithEvents Chan As BluetoothEx.RfcommChannel
    ''' <summary>
    ''' Defaults to None, which the output and power paths treat as no device. It stays None if the
    ''' legacy constructor gets an unrecognised port.
    ''' </summary>
    Protected TheDevice As enBrailleDevices = enBrailleDevices.None
    Protected TheChannel As enDeviceCommChannel = enDeviceCommChannel.None
    Protected Record() As Byte
    ''' <summary>
    ''' TheDots, TheChars and TheAttributes are reallocated together only by SetBuffersForDevice and
    ''' share the same cell index.
    ''' </summary>
    Protected TheDots() As Byte
    Protected TheChars() As Char
    Protected TheAttributes() As Byte
    Protected TheCursorPosition As Int32
    Protected TheTranslationTable() As Byte
    ''' <summary>
    ''' Both styles default to their zero members, None and SixDot.
    ''' </summary>
    Protected TheCursorStyle As enCursorStyle
    Protected TheBrailleStyle As enBrailleStyle
#End Region

#Region " Methods (Inherited) "
    ''' <summary>
    ''' These IDs are set only on the built-in constructor paths; on the other paths they stay 0.
    ''' </summary>
    Private wm_pronto_braille, wm_pronto_key, wm_pronto_joystick, wm_pronto_wakeup As Integer
    ''' <summary>
    ''' &amp;H8001 and &amp;H8010 fall in the WM_APP range (&amp;H8000 and up), used for messages
    ''' private to this window.
    ''' </summary>
    Private UM_INTERNAL_TRANSPORT_CONNECTED As Integer = &H8001
    Private UM_SEND_LAST_DOTS As Integer = &H8010
    ''' <summary>
    ''' Holds only the most recent non-blocking packet until UM_SEND_LAST_DOTS is handled.
    ''' </summary>
    Private ser_data() As Byte
    ''' <summary>
    ''' Static locals keep the last key, display-key and sensor values between messages, so each
    ''' event fires only when its value changes. They start at 0, so an initial all-zero message
    ''' raises nothing.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Static LastKeys As Integer
        Static LastDisplayKeys As Integer
        Static LastSensor As Int16
        Dim CKeys, DisplayKeys As Integer, Sensor As Int16
        Select Case m.Msg
            Case wm_pronto_braille
                Select Case TheDevice
                    Case enBrailleDevices.BuiltinDisplay
                        ' WParam packs braille keys in bits 0-7 and 14-15, display keys in bits
                        ' 8-13 and the sensor in bits 16-23. Example: &H1C003 gives CKeys = &H03
                        ' Or (3 << 8) = &H303, DisplayKeys = &H1C0 And &H3F = 0, and Sensor = 1.
                        CKeys = ((m.WParam.ToInt32 And &HFF) Or ((m.WParam.ToInt32 >> 14 And 3) << 8))
                        DisplayKeys = (m.WParam.ToInt32 >> 8 And &H3F)
                        Sensor = CShort(m.WParam.ToInt32 >> 16 And &HFF)
                        If LastKeys <> CKeys Then
                            RaiseEvent OnBrailleKeys(CKeys, m.LParam.ToInt64 And &HFFFFFFFF)
                            LastKeys = CKeys
                        End If
                        If LastDisplayKeys <> DisplayKeys Then
                            RaiseEvent OnDisplayKeys(DisplayKeys, m.LParam.ToInt64 And &HFFFFFFFF)
                            LastDisplayKeys = DisplayKeys
                        End If
                        If LastSensor <> Sensor Then
                            RaiseEvent OnSensor(Sensor, m.LParam.ToInt64 And &HFFFFFFFF)
                            LastSensor = Sensor
                        End If
                End Select
            Case wm_pronto_key
                RaiseEvent OnKey(m.WParam.ToInt32, m.LParam.ToInt64 And &HFFFFFFFF)
            Case wm_pronto_joystick
                RaiseEvent OnJoystick(m.WParam.ToInt32, m.LParam.ToInt64 And &HFFFFFFFF)
            ' A wake-up restores power on the built-in display, which also resends the current
            ' dots. The Vario case does nothing.
            Case wm_pronto_wakeup
                Select Case TheDevice
                    Case enBrailleDevices.BuiltinDisplay
                        DisplayPower = True
                    Case enBrailleDevices.VarioAuto, enBrailleDevices.Vario25, enBrailleDevices.Vario40

                End Select
            Case UM_SEND_LAST_DOTS
                ' Several posts may queue before this runs. The first sends the newest ser_data
                ' and empties it, so the rest find length 0 and send nothing; only the latest
                ' packet goes out.
                If ser_data.Length > 0 Then
                    Call ChannelSend(ser_data, True)
                    ReDim ser_data(-1)
                End If
            Case UM_INTERNAL_TRANSPORT_CONNECTED
                ' Handled here, after the post from SelectDevice, so OnDeviceReady reaches
                ' handlers attached after construction.
                RaiseEvent OnDeviceReady(CellCount, iDeviceID)
        End Select
    End Sub
#End Region

#Region " Internal Methods "
    ''' <summary>
    ''' ReDim without Preserve gives zero-filled arrays of CellCnt cells and discards old contents.
    ''' Chars are then set to spaces, so UpdateDisplay translates blanks rather than character 0,
    ''' and zero attributes mean None. CellCnt 0 gives empty arrays.
    ''' </summary>
    Private Sub SetBuffersForDevice(ByVal CellCnt As Integer)
        ReDim TheDots(CellCnt - 1)
        ReDim TheChars(CellCnt - 1)
        Dim i As Int32
        For i = TheChars.GetLowerBound(0) To TheChars.GetUpperBound(0)
            TheChars(i) = " "
        Next
        ReDim TheAttributes(CellCnt - 1)
    End Sub
#End Region

#Region " Event Handlers (from equipment) "
    ''' <summary>
    ''' Only the received-character bit matters. The bytes read go straight into the protocol
    ''' parser, which raises the Prot_* events below.
    ''' </summary>
    Private Sub Port_OnCommEvent(ByVal CommEvent As SerialPort.CommEvents) Handles Port.OnCommEvent
        If (CommEvent And SerialPort.CommEvents.EV_RXCHAR) <> 0 Then
            Dim Data() As Byte
            Data = Port.ReceiveBytes()
            Prot.AddInputStream(Data)
        End If
    End Sub

    ''' <summary>
    ''' Tears down the channel state before telling clients.
    ''' </summary>
    Private Sub Port_OnPortClosed() Handles Port.OnPortClosed
        ChannelTerminate()
        RaiseEvent OnDeviceDisconnected()
    End Sub

    Private Sub Chan_OnDeviceConnected() Handles Chan.OnDeviceConnected
        Prot.Initialize()
    End Sub

    ''' <summary>
    ''' Notifies clients, then closes, restarts the Bluetooth hardware and reopens the same channel.
    ''' When the link returns, Chan_OnDeviceConnected reinitializes the protocol.
    ''' </summary>
    Private Sub Chan_OnConnectionLost() Handles Chan.OnConnectionLost
        RaiseEvent OnDeviceDisconnected()
        Chan.Close()
        BluetoothEx.StartBluetoothHardware()
        Chan.Open()
    End Sub

    Private Sub Chan_OnData(ByVal Data() As Byte) Handles Chan.OnData
        Prot.AddInputStream(Data)
    End Sub
#End Region

#Region " Internal Methods "
    ''' <summary>
    ''' Serial opens the numbered port with Prefix at 19200 baud, 8 data bits, one stop bit and no
    ''' parity. Bluetooth opens an RFCOMM serial-port channel to the configured external device and
    ''' ignores PortNumber. USB and IrDA open nothing.
    ''' </summary>
    Private Sub ChannelInit(ByVal PortNumber As Integer, Optional ByVal Prefix As String = "COM")
        Select Case TheChannel
            Case enDeviceCommChannel.Serial
                Port = New SerialPort
                Port.Open(CShort(PortNumber), SerialPort.BaudRates.CBR_19200, 8, SerialPort.StopBits.ONESTOPBIT, SerialPort.Parities.NOPARITY, 0, 512, 1024, Prefix)
            Case enDeviceCommChannel.USB

            Case enDeviceCommChannel.IrDA

            Case enDeviceCommChannel.Bluetooth
                Chan = New BluetoothEx.RfcommChannel(BluetoothEx.ExtBrailleDevice, BluetoothEx.ServiceTypes.SerialPort)
                Chan.Open()

        End Select
    End Sub

    ''' <summary>
    ''' Blocking sends at once on the open channel, swallowing serial errors. Non-blocking only
    ''' stores Data and posts UM_SEND_LAST_DOTS, so the send happens later in WndProc, and a newer
    ''' call before then replaces the data.
    ''' </summary>
    Private Sub ChannelSend(ByVal Data() As Byte, Optional ByVal Blocking As Boolean = False)
        If Blocking Then
            Select Case TheChannel
                Case enDeviceCommChannel.Serial
                    Try
                        Port.SendBytes(Data)
                    Catch e As Exception
                    End Try
                Case enDeviceCommChannel.USB

                Case enDeviceCommChannel.IrDA

                Case enDeviceCommChannel.Bluetooth
                    Chan.SendBytes(Data)
            End Select
        Else
            ser_data = Data
            Dim m As New Microsoft.WindowsCE.Forms.Message
            m.HWnd = Hwnd
            m.Msg = UM_SEND_LAST_DOTS
            PostMessage(m)
        End If
    End Sub


    ''' <summary>
    ''' Closes whichever link ChannelInit opened, keyed by TheChannel.
    ''' </summary>
    Private Sub ChannelTerminate()
        Select Case TheChannel
            Case enDeviceCommChannel.Serial
                Port.Close()
            Case enDeviceCommChannel.USB

            Case enDeviceCommChannel.IrDA

            Case enDeviceCommChannel.Bluetooth
                Chan.Close()

        End Select
    End Sub

    ''' <summary>
    ''' Only VarioAuto accepts the reported size; Vario40 and Vario80 keep their fixed counts.
    ''' Resizing clears all buffers.
    ''' </summary>
    Private Sub Prot_OnCellCount(ByVal Value As Short) Handles Prot.OnCellCount
        If TheDevice = enBrailleDevices.VarioAuto Then
            CellCount = Value
        End If
    End Sub

    Private Sub Prot_OnDeviceID(ByVal ID As String) Handles Prot.OnDeviceID
        iDeviceID = ID
    End Sub

    ''' <summary>
    ''' Runs when the protocol reports the link up, for serial and Bluetooth alike.
    ''' </summary>
    Private Sub Prot_OnTransportConnected() Handles Prot.OnTransportConnected
        ' clear any dots that may be set
        ClearDots()
        ' tell everyone we're ready
        RaiseEvent OnDeviceReady(CellCount, DeviceID)
    End Sub

    ''' <summary>
    ''' Critical packets go out immediately, while ordinary ones take the coalescing path. An older
    ''' ordinary packet is dropped if a newer one arrives before WndProc sends it.
    ''' </summary>
    Private Sub Prot_OnCriticalPacketAvailable(ByVal Data() As Byte) Handles Prot.OnCriticalPacketAvailable
        Try
            ChannelSend(Data, True)
        Catch e As Exception
        End Try
    End Sub

    Private Sub Prot_OnPacketAvailable(ByVal Data() As Byte) Handles Prot.OnPacketAvailable
        Try
            ChannelSend(Data, False)
        Catch e As Exception
        End Try
    End Sub
    ''' <summary>
    ''' These handlers forward protocol input under the same client events WndProc raises for the
    ''' built-in display, so clients handle both device kinds alike.
    ''' </summary>
    Private Sub Prot_OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles Prot.OnDisplayKeys
        RaiseEvent OnDisplayKeys(Keys, TimeStamp)
    End Sub
    Private Sub Prot_OnSensor(ByVal Sensor As Short, ByVal TimeStamp As Long) Handles Prot.OnSensor
        RaiseEvent OnSensor(Sensor, TimeStamp)
    End Sub
    Private Sub Prot_OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles Prot.OnBrailleKeys
        RaiseEvent OnBrailleKeys(Keys, TimeStamp)
    End Sub
    ''' <summary>
    ''' Value arrives as Short and widens to Integer for OnJoystick.
    ''' </summary>
    Private Sub Prot_OnJoystick(ByVal Value As Short, ByVal TimeStamp As Long) Handles Prot.OnJoystick
        RaiseEvent OnJoystick(Value, TimeStamp)
    End Sub
    Private Sub Prot_OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles Prot.OnKey
        RaiseEvent OnKey(Keys, TimeStamp)
    End Sub

#End Region

    '** Constructors/destructors **
#Region " Constructors "
    ''' <summary>
    ''' Same steps and order as the INTERNAL and fallback cases of the legacy constructor. Input
    ''' registration comes before SelectDevice so built-in input can reach WndProc.
    ''' </summary>
    Public Sub New()
        ' default (built-in) constructor
        wm_pronto_braille = RegisterWindowMessage("WM_PRONTO_BRAILLE")
        wm_pronto_key = RegisterWindowMessage("WM_PRONTO_KEY")
        wm_pronto_joystick = RegisterWindowMessage("WM_PRONTO_JOYSTICK")
        wm_pronto_wakeup = RegisterWindowMessage("WM_PRONTO_WAKEUP")
        MHRegisterInputClient(Hwnd.ToInt32)
        SelectTranslationTable("german.u2b")
        SelectDevice(enBrailleDevices.BuiltinDisplay, enDeviceCommChannel.InternalPort)
    End Sub

    ''' <summary>
    ''' Device and Port are matched case-insensitively through ToUpper. "SERIAL" uses the default
    ''' port 1. "COMn" takes n from the fourth character on, so "com3" gives 3, and a non-numeric
    ''' suffix makes CInt throw. An unrecognised Port for a Vario name selects no device. Only the
    ''' built-in paths register window messages.
    ''' </summary>
    Public Sub New(ByVal Device As String, ByVal Port As String)
        ' legacy constructor
        Select Case Device.ToUpper
            Case "INTERNAL"
                ' same as the default constructor
                wm_pronto_braille = RegisterWindowMessage("WM_PRONTO_BRAILLE")
                wm_pronto_key = RegisterWindowMessage("WM_PRONTO_KEY")
                wm_pronto_joystick = RegisterWindowMessage("WM_PRONTO_JOYSTICK")
                wm_pronto_wakeup = RegisterWindowMessage("WM_PRONTO_WAKEUP")
                MHRegisterInputClient(Hwnd.ToInt32)
                SelectTranslationTable("german.u2b")
                SelectDevice(enBrailleDevices.BuiltinDisplay, enDeviceCommChannel.InternalPort)

            Case "VARIO", "SUPERVARIO", "VARIOCONNECT", "CONNY"
                ' assume serial communication
                Select Case Port.ToUpper
                    Case "SERIAL"
                        SelectTranslationTable("german.u2b")
                        SelectDevice(enBrailleDevices.VarioAuto, enDeviceCommChannel.Serial)
                    Case "BLUETOOTH"
                        SelectTranslationTable("german.u2b")
                        SelectDevice(enBrailleDevices.VarioAuto, enDeviceCommChannel.Bluetooth)
                    Case Else
                        If String.Compare(Left(Port, 3), "COM", True) = 0 Then
                            SelectTranslationTable("german.u2b")
                            SelectDevice(enBrailleDevices.VarioAuto, enDeviceCommChannel.Serial, CInt(Mid(Port, 4)))
                        End If
                End Select
            Case "VARIO 40"
                ' assume serial communication
                Select Case Port.ToUpper
                    Case "SERIAL"
                        SelectTranslationTable("german.u2b")
                        SelectDevice(enBrailleDevices.Vario40, enDeviceCommChannel.Serial)
                    Case Else
                        If String.Compare(Left(Port, 3), "COM", True) = 0 Then
                            SelectTranslationTable("german.u2b")
                            SelectDevice(enBrailleDevices.Vario40, enDeviceCommChannel.Serial, CInt(Mid(Port, 4)))
                        End If
                End Select
            Case "VARIO 80"
                ' assume serial communication
                Select Case Port.ToUpper
                    Case "SERIAL"
                        SelectTranslationTable("german.u2b")
                        SelectDevice(enBrailleDevices.Vario80, enDeviceCommChannel.Serial)
                    Case Else
                        If String.Compare(Left(Port, 3), "COM", True) = 0 Then
                            SelectTranslationTable("german.u2b")
                            SelectDevice(enBrailleDevices.Vario80, enDeviceCommChannel.Serial, CInt(Mid(Port, 4)))
                        End If
                End Select
            ' Any unknown device name falls back to the built-in display, exactly as INTERNAL
            ' does.
            Case Else
                ' fall back to the built-in display
                wm_pronto_braille = RegisterWindowMessage("WM_PRONTO_BRAILLE")
                wm_pronto_key = RegisterWindowMessage("WM_PRONTO_KEY")
                wm_pronto_joystick = RegisterWindowMessage("WM_PRONTO_JOYSTICK")
                wm_pronto_wakeup = RegisterWindowMessage("WM_PRONTO_WAKEUP")
                MHRegisterInputClient(Hwnd.ToInt32)
                SelectTranslationTable("german.u2b")
                SelectDevice(enBrailleDevices.BuiltinDisplay, enDeviceCommChannel.InternalPort)

        End Select
    End Sub

#Region " Disposal "

    ' Flag: Has Dispose already been called?
    Dim disposed As Boolean = False

    ' Public implementation of Dispose pattern callable by consumers.
    Public Overloads Sub Dispose()
        ' The disposed flag makes resource release happen once, but MyBase.Dispose and
        ' SuppressFinalize still run on every call.
        If Not disposed Then
            ' Release any resource--managed or native module here
            Select Case TheDevice
                ' Unregisters the window only for BuiltinDisplay, matching the constructor paths
                ' that registered it.
                Case enBrailleDevices.BuiltinDisplay
                    MHUnregisterInputClient(Hwnd.ToInt32)
                    Select Case Utilities.DeviceType
                        Case Utilities.ProntoDeviceTypes.PRONTO_18 : BRHTerminate()
                    End Select
                Case enBrailleDevices.VarioAuto, enBrailleDevices.Vario40, enBrailleDevices.Vario80
                    ChannelTerminate()

            End Select
            ' Note that this is not thread safe.
            disposed = True 'mark as cleaned
        End If
        MyBase.Dispose()
        GC.SuppressFinalize(Me)

    End Sub

    ' Use Finalize() in case the user fails to call Dispose()
    Protected Overrides Sub Finalize()
        ' Routes through the same Dispose, so release also happens when a client never calls
        ' Dispose.
        Dispose()
    End Sub

#End Region ' Disposal 

#End Region ' Constructors 
End Class
