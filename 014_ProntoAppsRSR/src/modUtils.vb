Imports System.Runtime.InteropServices ' Marshal functions.

Public Module modUtils
    Public Const RSR_LOCALIZATION_FILE As String = "RemoteScreenReader.xml"


Private Const IntLen As Integer = 4 ' In current PPC's Int has a length of 4 bytes. may need to change this to 8.
    Public Const ESC As Integer = &H1B

    Public Declare Function MHGetCurrentThreadId Lib "Prontohelpers.dll" () As Integer


    Public Enum eCommandType
        CCONTROL = 1
        CSPEECH = 2
        CBRAILLE = 3
        CKEYBOARDKEYS = 5
    End Enum

    Public Enum eConnectionType
        ACTIVESYNC = 0
        BLUETOOTH = 1
        SERIAL = 2
        TCPIP = 3 '!! If you change this enum, change also the order  (force the order) in the Preferences Form. 
    End Enum

    ' The connection options form names the list entries of eConnectionType so.
    Public Enum eRSRConnectiontype
        ActiveSync = eConnectionType.ACTIVESYNC
        Bluetooth = eConnectionType.BLUETOOTH
        Serial_port = eConnectionType.SERIAL
        TCPIP = eConnectionType.TCPIP
    End Enum

    Public Enum eConnectionErrorCodes
        ERR_INVALID_CONNECTION_DATA = 0
        ERR_CANNOT_CONNECT = 1
        ERR_CANNOT_CLOSE = 2
        ERR_READ_ERROR = 3
        ERR_WRITE_ERROR = 4
        ERR_CONNECTION_LOST = 5
    End Enum


    Public Enum eControlType
        BRAILE
        SPEECH
        BRAILLE_AND_SPEECH
        BRAILLE = BRAILE
        BRAILLEANDSPEECH = BRAILLE_AND_SPEECH
    End Enum

    Public Enum eRSRReceiveStates
        IDLE
        EXPECT_CMD_ID
        EXPECT_CMD_LENGTH
        EXPECT_DATA
    End Enum


    Public Sub EncodeGenericInt(ByVal Int As Integer, ByRef Buff() As Byte)
        Dim pt As IntPtr
        Dim expBuff() As Byte
        Dim origLen As Integer
        Dim gchand As GCHandle


        origLen = Buff.Length
        ReDim Preserve Buff(Buff.Length + IntLen - 1)

        'Overlay a integer over a byte array
        ReDim expBuff(IntLen - 1)
        ' This copies the integer's raw memory, so the bytes are in the device's native byte
        ' order.
        gchand = GCHandle.Alloc(Int, GCHandleType.Pinned)
        pt = gchand.AddrOfPinnedObject()
        Marshal.Copy(pt, expBuff, 0, IntLen)
        Array.Copy(expBuff, 0, Buff, origLen, IntLen)

        gchand.Free()

    End Sub

    Public Function DecodeGenericInt(ByRef buff() As Byte, iStartIndex As Integer) As Integer
        Dim Int As Integer
        Dim pt As IntPtr
        Dim gchand As GCHandle

        ' Alloc boxes a copy of Int, and Marshal.Copy fills that box, not the local. The value is
        ' therefore read back through pt before the handle is freed.
        gchand = GCHandle.Alloc(Int, GCHandleType.Pinned)
        pt = gchand.AddrOfPinnedObject()
        ' This reads exactly 4 bytes, so buff needs at least iStartIndex + 4 bytes.
        Marshal.Copy(buff, iStartIndex, pt, 4)
        Int = Marshal.ReadInt32(pt)
        gchand.Free()

        Return Int
    End Function


    Public Sub EncodeGenericString(ByVal Text As String, ByRef Buff() As Byte)
        Dim StringBuff() As Byte
        Dim origLen As Integer
        Dim i As Integer

        origLen = Buff.Length
        ' UTF-16 gives 2 bytes per character, with no length prefix or terminator. For example,
        ' "AB" adds 4 bytes.
        StringBuff = System.Text.Encoding.Unicode.GetBytes(Text)
        ReDim Preserve Buff(origLen + StringBuff.Length - 1)

        For i = 0 To StringBuff.Length - 1
            Buff(origLen + i) = StringBuff(i)
        Next
    End Sub

    ''' <summary>
    ''' DestBuffer must not be Nothing. SourceBuffer is only read.
    ''' </summary>
    Public Sub AppendToBuffer(ByRef SourceBuffer() As Byte, ByRef DestBuffer() As Byte)
        Dim DestLength As Integer
        DestLength = DestBuffer.Length
        ReDim Preserve DestBuffer(DestLength + SourceBuffer.Length - 1)
        Array.Copy(SourceBuffer, 0, DestBuffer, DestLength, SourceBuffer.Length)
    End Sub


    Public ReadOnly Property GetLengthForInt() As Integer
        Get
            Return IntLen
        End Get
    End Property

    Public Sub DumpBuffer(ByRef Buff() As Byte, ByVal Message As String)
        Dim i As Integer
        For i = 0 To Buff.Length - 1
        Next i
    End Sub


    ''' <summary>
    ''' Every ESC in the data is written twice, so a lone ESC can only be a packet start. Example:
    ''' 41 1B 42 becomes 41 1B 1B 42. The output length is OrigLen + ESCCount, and empty input gives
    ''' an empty array.
    ''' </summary>
    Public Function DoubleEscapeChar(ByRef DataBuff() As Byte) As Byte()
        Dim OrigLen As Integer
        Dim i As Integer
        Dim ESCCount As Integer
        Dim NewBuff() As Byte
        Dim Index As Integer

        OrigLen = DataBuff.Length
        ESCCount = 0
        ' Find out how many ESC char there are in source buffer.
        For i = 0 To OrigLen - 1
            If DataBuff(i) = ESC Then ESCCount += 1
        Next i
        ReDim NewBuff(OrigLen + ESCCount - 1)

        Index = 0
        For i = 0 To OrigLen - 1
            NewBuff(Index) = DataBuff(i)
            If DataBuff(i) = ESC Then
                Index += 1
                NewBuff(Index) = CByte(ESC)
            End If
            Index += 1
        Next i
        Return NewBuff
    End Function

    Public Function RemoveDoubleEscapeChar(ByRef RecvBuff() As Byte, Optional ByVal FirstIsESC As Boolean = False) As Byte()
        Dim EscReceived As Boolean
        Dim i As Integer
        Dim ActualLen As Integer
        Dim OrigLen As Integer
        Dim TempBuff() As Byte
        Dim TempIndex As Integer
        Dim ReturnBuff() As Byte
        Dim FirstIndex As Integer

        ActualLen = 0

        EscReceived = False
        OrigLen = RecvBuff.Length
        ' Allocate space for the largest possible buffer.
        ' at this time we do not know how many double
        ' ESC chars there are.
        ReDim TempBuff(OrigLen - 1)

        TempIndex = 0
        ' This function receives buffers which may or
        ' may not include the first start of packet ESC char.
        ' If the start ESC char is included we skip it before
        ' scanning the buffer for double ESC chars.
        FirstIndex = 0
        ' The leading start ESC is copied once and kept out of the pair scan, so it is not taken
        ' as the first half of a pair.
        If FirstIsESC Then
            TempBuff(0) = ESC
            ActualLen += 1
            TempIndex += 1
            FirstIndex = 1
        End If

        ' Look for double ESC chars, drop all but 1.
        For i = FirstIndex To OrigLen - 1
            ' A byte that follows an unpaired ESC is never copied, so an ESC ESC pair comes out as
            ' one ESC: 41 1B 1B 42 becomes 41 1B 42.
            If Not EscReceived Then
                TempBuff(TempIndex) = RecvBuff(i)
                ActualLen += 1
                TempIndex += 1
            End If
            If RecvBuff(i) = ESC Then
                If EscReceived Then
                    EscReceived = False
                Else
                    EscReceived = True
                End If
            End If
        Next i

        ' Allocate buffer of correct size.
        ReDim ReturnBuff(ActualLen - 1)
        ' Copying only actual data to return buffer.
        Array.Copy(TempBuff, 0, ReturnBuff, 0, ActualLen)

        Return ReturnBuff
    End Function


End Module

' The transport protocol reads the frame start as AppStrings.ESCAPE_CHAR; it is the ESC of modUtils.
Public Module AppStrings
    Public Const ESCAPE_CHAR As Byte = modUtils.ESC
End Module
