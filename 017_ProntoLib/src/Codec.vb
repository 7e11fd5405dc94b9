''' <summary>
''' Exposes an audio codec's settings as typed properties over numbered registers. The read and
''' write calls go through a native helper library, and each property reads or writes one bit or one
''' masked bit field. The constructor must run first: it initialises the helper library and maps a
''' 4-byte physical port. Dispose undoes both steps, in reverse order, and runs only once. On three
''' device types, speaker routing and headphone detection go through register 134 of a PIC on I2C;
''' other devices use the mapped port. Shared members reach the "PTO0:" driver and PlaySound in
''' coredll, and they need no instance.
''' </summary>
Public Class Codec

    Private Declare Function CDHInit Lib "ProntoHelpers" () As Integer

    Private Declare Function CDHTerminate Lib "ProntoHelpers" () As Integer

    Private Declare Function CDHReadRegister Lib "ProntoHelpers" (ByVal Register As Integer, _
                    ByRef Data As Integer) As Integer

    Private Declare Function CDHWriteRegister Lib "ProntoHelpers" (ByVal Register As Integer, _
                    ByVal Data As Integer) As Integer

    Private Declare Function CDHReadBit Lib "ProntoHelpers" (ByVal Register As Integer, _
                    ByVal Bit As Integer, _
                    ByRef Data As Integer) As Integer

    Private Declare Function CDHWriteBit Lib "ProntoHelpers" (ByVal Register As Integer, _
                    ByVal Bit As Integer, _
                    ByVal Data As Integer) As Integer

    Private Declare Function CDHReadBits Lib "ProntoHelpers" (ByVal Register As Integer, _
                    ByVal Mask As Integer, _
                    ByRef Data As Integer) As Integer

    Private Declare Function CDHWriteBits Lib "ProntoHelpers" (ByVal Register As Integer, _
                    ByVal Mask As Integer, _
                    ByVal Data As Integer) As Integer

    Public Enum Channels As Byte
        chLeft = 0
        chRight = 1
        chBoth = 2
    End Enum

    ''' <summary>
    ''' A nonzero helper result means success; on failure this returns 0, which a caller cannot tell
    ''' apart from a register that really holds 0.
    ''' </summary>
    Public Function ReadRegister(ByVal Register As Integer) As Integer

        Dim V As Integer
        Dim R As Integer
        R = CDHReadRegister(Register, V)
        If R Then

            Return V

        Else

            Return 0

        End If

    End Function

    ''' <summary>
    ''' The helper's result is tested but nothing follows from it, so this returns normally whether
    ''' or not the write took.
    ''' </summary>
    Public Sub WriteRegister(ByVal Register As Integer, _
                             ByVal Data As Integer)

        Dim R As Integer
        R = CDHWriteRegister(Register, Data)
        If R = 0 Then

        End If

    End Sub

    ''' <summary>
    ''' Unlike ReadRegister, a failed helper call raises an IOException here instead of returning a
    ''' default.
    ''' </summary>
    Public Function ReadBit(ByVal Register As Integer, _
                            ByVal Bit As Integer) As Boolean

        Dim V As Integer
        Dim R As Integer
        R = CDHReadBit(Register, Bit, V)
        If R = 0 Then

            Throw New System.IO.IOException("Codec register bit read failed.")

        End If
        ' The Integer converts to Boolean, so any nonzero value the helper returns reads as True.
        Return V

    End Function

    ''' <summary>
    ''' The Boolean becomes the helper's 1 or 0, and as in WriteRegister a zero result is not
    ''' reported.
    ''' </summary>
    Public Sub WriteBit(ByVal Register As Integer, _
                        ByVal Bit As Integer, _
                        ByVal Data As Boolean)

        Dim R As Integer
        If Data Then

            R = CDHWriteBit(Register, Bit, 1)

        Else

            R = CDHWriteBit(Register, Bit, 0)

        End If
        If R = 0 Then

        End If

    End Sub

    Public Property HeadphoneDriver() As Boolean

        Get

            Return ReadBit(106, 6)

        End Get
        Set(ByVal Value As Boolean)

            WriteBit(106, 6, Value)

        End Set

    End Property

    Public Property MasterMute() As Boolean

        Get

            Return ReadBit(2, 15)

        End Get
        Set(ByVal Value As Boolean)

            WriteBit(2, 15, Value)

        End Set

    End Property

    Public Property MicrophoneBoost As Boolean
        Get

            Return ReadBit(14, 6)

        End Get
        Set(ByVal Value As Boolean)

            WriteBit(14, 6, Value)

        End Set
    End Property

    Public Property RecordMute As Boolean

        Get

            Return ReadBit(28, 15)

        End Get
        Set(ByVal Value As Boolean)

            WriteBit(28, 15, Value)

        End Set

    End Property

    ''' <summary>
    ''' Default property, so codec(Channels.chLeft) reads the left volume. The hardware fields are
    ''' 6-bit attenuations, with right in bits 0-5 (mask 63) and left in bits 8-13 (mask 16128 =
    ''' &amp;H3F00). The per-channel cases invert them so that 63 means a zero field. A Channel
    ''' outside the three cases falls through and returns Integer's default, 0.
    ''' </summary>
    Default Public Property MasterVolume(ByVal Channel As Channels) As Integer

        Get

            Dim V As Integer
            Dim R As Integer
            Select Case Channel

                Case Channels.chRight

                    R = CDHReadBits(2, 63, V)
                    ' Inversion example: a field value of 10 reads back as 63 - 10 = 53.
                    Return 63 - V

                Case Channels.chLeft

                    R = CDHReadBits(2, 16128, V)
                    ' The masked value keeps the field at bit 8, so it is shifted down before
                    ' inverting; a raw &H0500 gives 5 and returns 58.
                    Return 63 - (V >> 8)

                Case Channels.chBoth

                    ' The combined mask &H3F3F returns both fields packed and uninverted, so this
                    ' case differs from the single-channel ones.
                    R = CDHReadBits(2, 16191, V)
                    Return V

            End Select

        End Get
        Set(ByVal Value As Integer)

            Dim R As Integer
            Select Case Channel

                Case Channels.chRight

                    ' Setting 50 writes 63 - 50 = 13 into bits 0-5.
                    R = CDHWriteBits(2, 63, 63 - Value)

                Case Channels.chLeft

                    ' Setting 50 writes (63 - 50) << 8 = 3328 (&HD00), which lies inside the
                    ' &H3F00 mask.
                    R = CDHWriteBits(2, 16128, (63 - Value) << 8)

                Case Channels.chBoth

                    ' The value goes into both fields as given, so the caller must pack left into
                    ' bits 8-13 and right into bits 0-5, already inverted.
                    R = CDHWriteBits(2, 16191, Value)

            End Select

        End Set

    End Property

    ''' <summary>
    ''' Works like MasterVolume but on register 28, with 4-bit fields that are not inverted: right
    ''' in bits 0-3 (15), left in bits 8-11 (3840 = &amp;HF00), both together via 3855 = &amp;HF0F.
    ''' </summary>
    Public Property RecordGain(ByVal Channel As Integer) As Integer

        Get

            Dim V As Integer
            Dim R As Integer
            Select Case Channel

                Case Channels.chRight

                    R = CDHReadBits(28, 15, V)
                    Return V

                Case Channels.chLeft

                    R = CDHReadBits(28, 3840, V)
                    ' Example: a masked value of &H0700 returns 7.
                    Return V >> 8

                Case Channels.chBoth

                    R = CDHReadBits(28, 3855, V)
                    Return V

            End Select

        End Get
        Set(ByVal Value As Integer)

            Dim R As Integer
            Select Case Channel

                Case Channels.chRight

                    R = CDHWriteBits(28, 15, Value)

                Case Channels.chLeft

                    R = CDHWriteBits(28, 3840, Value << 8)

                Case Channels.chBoth

                    R = CDHWriteBits(28, 3855, Value)

            End Select

        End Set

    End Property

    ''' <summary>
    ''' Exposes the low 10 bits (mask 1023) of register 90, so values run from 0 to 1023.
    ''' </summary>
    Public Property IOPort() As Integer

        Get

            Dim V As Integer
            Dim R As Integer
            R = CDHReadBits(90, 1023, V)

            Return V

        End Get
        Set(ByVal Value As Integer)

            Dim R As Integer

            R = CDHWriteBits(90, 1023, Value)

        End Set

    End Property

    ''' <summary>
    ''' Starts a conversion by writing a control word to register 102, then polls register 104 until
    ''' bit 15 is set. The result is the low 10 bits; -1 comes back if the bit never sets within
    ''' 1000 reads.
    ''' </summary>
    Public Function ReadADC(ByVal Channel As Integer) As Integer

        Dim V As Integer
        Dim R As Integer
        Dim I As Integer
        ' Values above 7 are clamped to 7. The mask on the next line keeps only bits 2-4, so a
        ' negative channel still yields a 3-bit field.
        If Channel > 7 Then Channel = 7
        ' Channel 3 gives (3 << 2) And 28 = 12, and 12 Or &H8080 = &H808C is written as the
        ' control word.
        V = ((Channel << 2) And 28) Or &H8080
        R = CDHWriteRegister(102, V)
        ' The poll is bounded by count, not time, and it never sleeps between reads.
        For I = 1 To 1000

            R = CDHReadRegister(104, V)
            If (V And &H8000) = &H8000 Then

                Return V And 1023

            End If

        Next
        Return -1

    End Function

    ''' <summary>
    ''' A 4-bit field in bits 11-14 of register 106 (mask &amp;H7800), so it ranges from 0 to 15.
    ''' The helper's result is discarded.
    ''' </summary>
    Public Property BassBoost() As Integer

        Get
            Dim V As Integer
            CDHReadBits(106, &H7800, V)
            Return V >> 11

        End Get
        Set(ByVal Value As Integer)
            CDHWriteBits(106, &H7800, Value << 11)
        End Set

    End Property

    ''' <summary>
    ''' A 2-bit field in bits 9-10 (mask &amp;H600) of register 106, ranging from 0 to 3.
    ''' </summary>
    Public Property TrebleBoost() As Integer
        Get
            Dim V As Integer
            CDHReadBits(106, &H600, V)
            Return V >> 9

        End Get
        Set(ByVal Value As Integer)
            CDHWriteBits(106, &H600, Value << 9)
        End Set

    End Property

    ''' <summary>
    ''' A 2-bit field in bits 7-8 (mask &amp;H180) of register 106, ranging from 0 to 3. It shares
    ''' the register with the bass, treble and flag properties, and the masked write leaves their
    ''' bits alone.
    ''' </summary>
    Public Property Mode() As Integer
        Get
            Dim V As Integer
            CDHReadBits(106, &H180, V)
            Return V >> 7

        End Get
        Set(ByVal Value As Integer)
            CDHWriteBits(106, &H180, Value << 7)
        End Set
    End Property

    Public Property Deemphasis() As Boolean
        Get

            Return ReadBit(106, 5)

        End Get
        Set(ByVal Value As Boolean)
            WriteBit(106, 5, Value)
        End Set

    End Property

    Public Property DCFilter() As Boolean
        Get

            Return ReadBit(106, 4)

        End Get

        Set(ByVal Value As Boolean)
            WriteBit(106, 4, Value)
        End Set
    End Property

    Public Property ADCFilter() As Boolean
        Get

            Return ReadBit(108, 12)

        End Get
        Set(ByVal Value As Boolean)
            WriteBit(108, 12, Value)
        End Set
    End Property

    ''' <summary>
    ''' On the three listed device types, the speaker counts as on when bit 1 or bit 2 of PIC
    ''' register 134 is set. On every other type it is bit 3 of the port mapped in the constructor.
    ''' </summary>
    Public Property Speaker() As Boolean
        Get
            Dim AudioRegister As Byte
            Select Case Utilities.DeviceType
                Case Utilities.ProntoDeviceTypes.PRONTO_QS, Utilities.ProntoDeviceTypes.PRONTO_40, Utilities.ProntoDeviceTypes.PRONTO_18NT

                    AudioRegister = I2C.ReadPIC(134)
                    Return CBool(AudioRegister And 2) Or CBool(AudioRegister And 4)

                Case Else
                    If PortReadBit(ph, 1, 3) = 0 Then
                        Return False
                    Else
                        Return True
                    End If
            End Select

        End Get
        Set(ByVal Value As Boolean)

            Select Case Utilities.DeviceType
                Case Utilities.ProntoDeviceTypes.PRONTO_QS, Utilities.ProntoDeviceTypes.PRONTO_40, Utilities.ProntoDeviceTypes.PRONTO_18NT

                    ' Turning on always sets bit 0. It then adds bit 2 (value 5) when a headphone
                    ' is detected, or bit 1 (value 3) when none is. Off writes only bit 0 (value
                    ' 1).
                    If Value Then

                        If HeadphoneConnected Then

                            I2C.WritePIC(134, 5)

                        Else

                            I2C.WritePIC(134, 3)

                        End If

                    Else

                        I2C.WritePIC(134, 1)

                    End If


                ' Uses the port handle from the constructor, so this needs the object to be
                ' constructed and not yet disposed.
                Case Else
                    If Value Then
                        PortWriteBit(ph, 1, 3, 1)
                    Else
                        PortWriteBit(ph, 1, 3, 0)
                    End If
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Bit 3 (mask 8) of PIC register 134 reports this on the listed devices; every other device
    ''' type reads False.
    ''' </summary>
    Public ReadOnly Property HeadphoneConnected() As Boolean
        Get

            Dim AudioRegister As Byte
            Select Case Utilities.DeviceType
                Case Utilities.ProntoDeviceTypes.PRONTO_QS, Utilities.ProntoDeviceTypes.PRONTO_40, Utilities.ProntoDeviceTypes.PRONTO_18NT
                    AudioRegister = I2C.ReadPIC(134)
                    Return CBool(AudioRegister And 8)
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the low 4 bits of PIC register 134, which include the headphone bit. On
    ''' other device types it returns -1.
    ''' </summary>
    Public Property AudioControl() As Integer

        Get

            Dim AudioRegister As Byte

            Select Case Utilities.DeviceType

                Case Utilities.ProntoDeviceTypes.PRONTO_QS, Utilities.ProntoDeviceTypes.PRONTO_40, Utilities.ProntoDeviceTypes.PRONTO_18NT

                    AudioRegister = I2C.ReadPIC(134)
                    Return AudioRegister And 15
                Case Else

                    Return -1

            End Select

        End Get
        Set(ByVal value As Integer)

            Select Case Utilities.DeviceType

                Case Utilities.ProntoDeviceTypes.PRONTO_QS, Utilities.ProntoDeviceTypes.PRONTO_40, Utilities.ProntoDeviceTypes.PRONTO_18NT

                    ' Only bits 0-2 are written (value And 7), so bit 3, which HeadphoneConnected
                    ' reads, is never set from here. On other device types the setter does
                    ' nothing.
                    I2C.WritePIC(134, CByte(value And 7))

            End Select

        End Set
    End Property

    Private Declare Function PortAllocPhysical Lib "ProntoHelpers" (ByVal PhysBaseAddres As Integer, ByVal Size As Integer) As Integer

    Private Declare Sub PortFree Lib "ProntoHelpers" (ByVal PortHandle As Integer)

    Private Declare Function PortReadBit Lib "ProntoHelpers" (ByVal PortHandle As Integer, _
                                    ByVal Size As Integer, _
                                    ByVal Bit As Integer) As Integer

    Private Declare Sub PortWriteBit Lib "ProntoHelpers" (ByVal PortHandle As Integer, _
                                ByVal Size As Integer, _
                                ByVal Bit As Integer, _
                                ByVal State As Integer)

    ''' <summary>
    ''' Handle from PortAllocPhysical in the constructor. Speaker uses it, and Dispose frees it.
    ''' </summary>
    Private ph As Integer
    Private disposed As Boolean = False

    Private Const OPEN_EXISTING As Integer = 3
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const IOCTL_PTO_GET_POT_TO_VOL_TABLE As Integer = 512
    Private Const IOCTL_PTO_SET_POT_TO_VOL_TABLE As Integer = 513

    Private Declare Function CreateFile Lib "coredll" (ByRef FileName As String, _
                                ByVal DesiredAccess As Integer, _
                                ByVal ShareMode As Integer, _
                                ByVal SecurityAttributes As Integer, _
                                ByVal CreationDispostion As Integer, _
                                ByVal FlagsAndAttributes As Integer, _
                                ByVal hTemplateFile As Integer) As IntPtr

    Private Declare Function CloseHandle Lib "coredll" (ByVal Handle As IntPtr) As Integer

    Private Declare Function DeviceIoControlOut Lib "coredll" Alias "DeviceIoControl" (ByVal Device As IntPtr, _
                                ByVal IoControlCode As Integer, _
                                ByVal InBuff As Short(), _
                                ByVal InBuffSize As Integer, _
                                ByRef OutBuff As Integer, _
                                ByVal OutBuffSize As Integer, _
                                ByRef BytesReturned As Integer, _
                                ByVal Overlapped As Integer) As Integer

    Private Declare Function DeviceIoControlIn Lib "coredll" Alias "DeviceIoControl" (ByVal Device As IntPtr, _
                                ByVal IoControlCode As Integer, _
                                ByVal InBuff As Integer, _
                                ByVal InBuffSize As Integer, _
                                ByVal OutBuff As Short(), _
                                ByVal OutBuffSize As Integer, _
                                ByRef BytesReturned As Integer, _
                                ByVal Overlapped As Integer) As Integer


    ''' <summary>
    ''' Moves a 256-entry table of 16-bit values to and from the "PTO0:" driver through two
    ''' DeviceIoControl codes. The driver buffer holds signed Shorts, and the public array holds
    ''' unsigned values from 0 to 65535. If the device cannot be opened, the getter returns all
    ''' zeros and the setter sends nothing.
    ''' </summary>
    Public Shared Property PotentiometerToVolumeTable As Integer()

        Get

            Dim PTOTABLE As Integer()
            Dim SBUFF As Integer
            Dim BR As Integer
            Dim I As Integer
            Dim Dev As IntPtr
            Dim BUFF As Short()
            PTOTABLE = New Integer(255) {}
            SBUFF = 0
            ' The device is opened and closed again on every access; no handle is kept between
            ' calls.
            Dev = CreateFile("PTO0:", 0, 0, 0, OPEN_EXISTING, 0, 0)
            If Dev.ToInt32 <> INVALID_HANDLE_VALUE Then

                BUFF = New Short(255) {}
                ' 512 bytes is 256 Shorts of 2 bytes each, the full size of BUFF. The result and
                ' the byte count are not checked.
                SBUFF = DeviceIoControlIn(Dev, _
                            IOCTL_PTO_GET_POT_TO_VOL_TABLE, _
                            Nothing, _
                            Nothing, _
                            BUFF, _
                            512, _
                            BR, _
                            Nothing)

                For I = 0 To 255

                    PTOTABLE(I) = BUFF(I)
                    ' Masking undoes sign extension: a Short of -1 widens to -1 and becomes 65535
                    ' (&HFFFF).
                    PTOTABLE(I) = PTOTABLE(I) And &HFFFF

                Next
                CloseHandle(Dev)

            Else


            End If
            Return PTOTABLE

        End Get
        Set(ByVal Value As Integer())

            Dim TBL_OUT As Integer
            Dim Dev As IntPtr
            Dim BUFF As Short() = New Short(255) {}
            Dim SBUFF As Integer
            Dim I As Integer = 0
            Do
                ' Any exception is swallowed, whether from an array shorter than 256 or a value
                ' too large for a Short, and that entry stays 0.
                Try
                    If Value(I) < &H8000 Then

                        BUFF(I) = Value(I)

                    Else

                        ' Maps the unsigned range back to signed: 65535 - 65536 = -1, the inverse
                        ' of the getter's mask.
                        BUFF(I) = Value(I) - &H10000

                    End If
                Catch ex As Exception
                End Try
                I = I + 1
            Loop While I <= 255
            Dev = CreateFile("PTO0:", 0, 0, 0, OPEN_EXISTING, 0, 0)
            If Dev.ToInt32 <> INVALID_HANDLE_VALUE Then

                SBUFF = DeviceIoControlOut(Dev, _
                        IOCTL_PTO_SET_POT_TO_VOL_TABLE, _
                        BUFF, _
                        512, _
                        0, _
                        0, _
                        TBL_OUT, _
                        0)

                CloseHandle(Dev)

            Else

            End If

        End Set

    End Property

    Private Const SND_ALIAS As Integer = &H10000
    Private Const SND_FILENAME As Integer = &H20000
    Private Const SND_RESOURCE As Integer = &H40004
    Private Const SND_SYNC As Integer = &H0
    Private Const SND_ASYNC As Integer = &H1
    Private Const SND_NODEFAULT As Integer = &H2
    Private Const SND_MEMORY As Integer = &H4
    Private Const SND_LOOP As Integer = &H8
    Private Const SND_NOSTOP As Integer = &H10
    Private Const SND_NOWAIT As Integer = &H2000

    Private Declare Sub PlSound Lib "coredll" Alias "PlaySound" (ByRef FileName As String, ByVal HModule As Integer, ByVal Flags As Integer)

    Private Declare Sub StSound Lib "coredll" Alias "PlaySound" (ByVal Dummy As Integer, ByVal HModule As Integer, ByVal Flags As Integer)

    Private Declare Function waveOutSetVolume Lib "coredll" (ByVal hwo As Integer, ByVal Volume As Integer) As Integer

    Private Declare Function waveOutGetVolume Lib "coredll" (ByVal hwo As Integer, ByRef Volume As Integer) As Integer

    ''' <summary>
    ''' SND_ASYNC makes the call return at once while the file keeps playing. SND_FILENAME makes
    ''' PlaySound treat the string as a file path.
    ''' </summary>
    Public Shared Sub PlaySound(ByVal FileName As String)
        PlSound(FileName, Nothing, SND_FILENAME Or SND_ASYNC)
    End Sub

    ''' <summary>
    ''' PlaySound with no sound name and no flags stops whatever sound is playing.
    ''' </summary>
    Public Shared Sub StopSound()
        StSound(Nothing, Nothing, Nothing)
    End Sub

    Public Sub New()

        MyBase.New()
        CDHInit()
        ' Maps 4 bytes at physical address &HD000000; the result is the handle used for the
        ' speaker port bit.
        ph = PortAllocPhysical(&HD000000, 4)

    End Sub

    Public Sub Dispose()

        ' The flag makes repeat calls harmless, as when Finalize runs after an explicit Dispose.
        ' The port is freed before the helper library is terminated.
        If Not disposed Then
            PortFree(ph)
            CDHTerminate()
            disposed = True

        End If

    End Sub

    Protected Overrides Sub Finalize()

        Dispose()

    End Sub


End Class
