''' <summary>
''' Frames command payloads for a byte stream and parses incoming bytes back into commands one byte
''' at a time. ProcessReceivedData feeds each byte to TransportProtocolStateMachine, which moves
''' State from IDLE through command ID, length and data. Along the way it uses ValidateCommandID to
''' set commandBuffData.commandType and RedimDataBuffer to size the payload, then raises
''' OnCommandReceived with the collected buffer. A partial frame persists across calls in State,
''' commandBuffData and the state machine's Static locals, so input chunks may split a frame
''' anywhere. EncodeDataForTransmition builds the outgoing frame: ESC, the encoded command ID, the
''' encoded length of the escape-doubled payload, then that payload.
''' </summary>
Public Class clsTransportProtocol

    ''' <summary>
    ''' Public, so callers can read or set it; setting it to IDLE abandons the frame in progress,
    ''' and the next frame must then begin with an ESC byte.
    ''' </summary>
    Public State As modUtils.eRSRReceiveStates = eRSRReceiveStates.IDLE

    Private Const PRESENCE_ACK As Integer = 4

    Public Event OnCommandReceived(ByVal cmdID As modUtils.eCommandType, ByVal cmdData() As Byte)

    ''' <summary>
    ''' Holds the frame being received. ReDim without Preserve allocates a new commandBuffer for
    ''' every frame, so a handler may keep the array it was given.
    ''' </summary>
    Public commandBuffData As New structCommandBuffData()

    Public Structure structCommandBuffData
        Dim commandType As modUtils.eCommandType
        Dim commandBuffer() As Byte
        Dim commandBufferIndex As Integer
    End Structure


    Public Sub ProcessReceivedData(ByVal DataBuff() As Byte)
        Dim B As Byte

        For Each B In DataBuff
            TransportProtocolStateMachine(B)
        Next

    End Sub


    ''' <summary>
    ''' Decodes the leading bytes as an integer and accepts only the four command types listed,
    ''' storing the match in commandBuffData.commandType as a side effect; any other value returns
    ''' False and leaves commandType unchanged.
    ''' </summary>
    Public Function ValidateCommandID(ByVal commandIDBuff() As Byte) As Boolean
        Dim cmdID As Integer
        cmdID = DecodeGenericInt(commandIDBuff, 0)

        Select Case cmdID
            Case modUtils.eCommandType.CBRAILLE
                commandBuffData.commandType = modUtils.eCommandType.CBRAILLE
            Case modUtils.eCommandType.CCONTROL
                commandBuffData.commandType = modUtils.eCommandType.CCONTROL
            Case modUtils.eCommandType.CKEYBOARDKEYS
                commandBuffData.commandType = modUtils.eCommandType.CKEYBOARDKEYS
            Case modUtils.eCommandType.CSPEECH
                commandBuffData.commandType = modUtils.eCommandType.CSPEECH
            Case Else
                Return False
        End Select

        Return True

    End Function


    ''' <summary>
    ''' The decoded length is the element count: 3 gives indices 0..2, and 0 gives an empty array.
    ''' The write index is reset for the new buffer.
    ''' </summary>
    Private Sub RedimDataBuffer(ByVal dataSize() As Byte)
        Dim dataBuffSize As Integer
        dataBuffSize = DecodeGenericInt(dataSize, 0)

        ReDim commandBuffData.commandBuffer(dataBuffSize - 1)
        commandBuffData.commandBufferIndex = 0

    End Sub


    ''' <summary>
    ''' These Static locals keep the ID and length bytes and their counters between calls, so a
    ''' frame split over several ProcessReceivedData calls resumes where it stopped. The counters
    ''' are reset only when a frame enters the matching state.
    ''' </summary>
    Public Sub TransportProtocolStateMachine(ByVal b As Byte)
        Static CommandIDbuffer() As Byte = New Byte(3) {}
        Static tmpByteCnt As Integer = 0
        Static DataLengthBuff() As Byte = New Byte(3) {}
        Static tmpDataLengthcnt As Integer = 0
        Static ESC_sequence_Data_Flag As Integer = 0

        Select Case State
            Case modUtils.eRSRReceiveStates.IDLE
                If b = AppStrings.ESCAPE_CHAR Then
                    State = modUtils.eRSRReceiveStates.EXPECT_CMD_ID
                    tmpByteCnt = 0
                End If
            Case modUtils.eRSRReceiveStates.EXPECT_CMD_ID
                ' An ESC right after the opening ESC is not taken as a frame start; the pair is
                ' discarded and the parser waits for a fresh ESC.
                If b = AppStrings.ESCAPE_CHAR Then
                    State = modUtils.eRSRReceiveStates.IDLE
                    Exit Sub
                End If

                CommandIDbuffer(tmpByteCnt) = b

                ' Exactly four ID bytes (indices 0..3) are gathered before validation; an unknown
                ' ID drops back to IDLE.
                If tmpByteCnt = 3 Then
                    If Not ValidateCommandID(CommandIDbuffer) Then
                        State = modUtils.eRSRReceiveStates.IDLE
                        Exit Sub
                    End If

                    State = modUtils.eRSRReceiveStates.EXPECT_CMD_LENGTH
                    tmpDataLengthcnt = 0

                Else
                    tmpByteCnt += 1
                End If
            Case modUtils.eRSRReceiveStates.EXPECT_CMD_LENGTH
                DataLengthBuff(tmpDataLengthcnt) = b
                If tmpDataLengthcnt = 3 Then
                    ' A negative decoded length abandons the frame.
                    If DecodeGenericInt(DataLengthBuff, 0) < 0 Then
                        State = modUtils.eRSRReceiveStates.IDLE
                        Exit Sub
                    End If
                    RedimDataBuffer(DataLengthBuff)
                    State = modUtils.eRSRReceiveStates.EXPECT_DATA
                    commandBuffData.commandBufferIndex = 0
                    ' Each frame counts its ESC runs afresh, so a broken frame does not abort the next.
                    ESC_sequence_Data_Flag = 0
                    ' An empty payload is complete at once; waiting for a data byte would eat the
                    ' start of the next frame.
                    If commandBuffData.commandBuffer.Length = 0 Then
                        RaiseEvent OnCommandReceived(commandBuffData.commandType, commandBuffData.commandBuffer)
                        State = modUtils.eRSRReceiveStates.IDLE
                    End If
                End If
                ' This also runs after the fourth byte; the counter is set back to 0 once the next
                ' frame's ID completes.
                tmpDataLengthcnt += 1
            Case modUtils.eRSRReceiveStates.EXPECT_DATA
                ' Bytes are stored still escaped. The sender's length counts the escaped bytes, so
                ' the payload handed to handlers keeps both bytes of each ESC pair.
                If commandBuffData.commandBufferIndex <= commandBuffData.commandBuffer.Length - 1 Then
                    commandBuffData.commandBuffer(commandBuffData.commandBufferIndex) = b
                    commandBuffData.commandBufferIndex += 1

                    ' Counts a run of ESC bytes. At the next other byte, an odd run (ESC then
                    ' 0x41) drops to IDLE, while an even run (ESC ESC 0x41) is a literal ESC and
                    ' the count restarts.
                    If b = AppStrings.ESCAPE_CHAR Then
                        ESC_sequence_Data_Flag += 1
                    End If

                    If b <> AppStrings.ESCAPE_CHAR Then
                        If ESC_sequence_Data_Flag Mod 2 > 0 Then
                            State = modUtils.eRSRReceiveStates.IDLE
                        Else
                            ESC_sequence_Data_Flag = 0
                        End If
                    End If

                End If

                ' Completion is decided by count alone: once commandBufferIndex reaches the
                ' declared length, the command is raised and the parser returns to IDLE.
                If commandBuffData.commandBufferIndex = commandBuffData.commandBuffer.Length Then
                    RaiseEvent OnCommandReceived(commandBuffData.commandType, commandBuffData.commandBuffer)
                    State = modUtils.eRSRReceiveStates.IDLE

                End If
        End Select

    End Sub

    ''' <summary>
    ''' The output is sized as 5 bytes plus the length field plus the escaped payload. ESC goes at
    ''' offset 0, followed by the command ID bytes, the length and the data. The length is taken
    ''' after escaping, which matches the receiver counting escaped bytes.
    ''' </summary>
    Public Function EncodeDataForTransmition(ByVal commandID As modUtils.eCommandType, ByRef DataBuff() As Byte) As Byte()
        Dim DataLen As Integer
        Dim DataLengthSize As Integer
        Dim byteOffset As Integer
        Dim commandIDbuffer() As Byte = {}
        Dim dataLengthBuffer() As Byte

        Dim DataBufferOut() As Byte
        Dim doubleEscapeDataBuff() As Byte


        doubleEscapeDataBuff = DoubleEscapeChar(DataBuff)

        dataLengthBuffer = New Byte() {}
        byteOffset = 0

        DataLen = doubleEscapeDataBuff.Length
        DataLengthSize = modUtils.GetLengthForInt

        ReDim DataBufferOut(5 + DataLengthSize + DataLen - 1)

        DataBufferOut(0) = ESCAPE_CHAR
        byteOffset = 1
        modUtils.EncodeGenericInt(CInt(commandID), commandIDbuffer)
        Array.Copy(commandIDbuffer, 0, DataBufferOut, byteOffset, commandIDbuffer.Length)
        byteOffset += commandIDbuffer.Length

        modUtils.EncodeGenericInt(DataLen, dataLengthBuffer)
        Array.Copy(dataLengthBuffer, 0, DataBufferOut, byteOffset, DataLengthSize)
        byteOffset += DataLengthSize

        Array.Copy(doubleEscapeDataBuff, 0, DataBufferOut, byteOffset, DataLen)

        Return DataBufferOut

    End Function

    ''' <summary>
    ''' Returns only the encoded PRESENCE_ACK integer, without the ESC header or length field that
    ''' EncodeDataForTransmition adds.
    ''' </summary>
    Public Function EncodePresenceCommand() As Byte()
        Dim command(-1) As Byte

        modUtils.EncodeGenericInt(PRESENCE_ACK, command)

        Return command
    End Function

    ''' <summary>
    ''' True when the first decoded integer equals PRESENCE_ACK; otherwise the function ends without
    ''' a Return and yields the default False.
    ''' </summary>
    Public Function IsPresence_ACKCommand(ByRef CommandBuff() As Byte) As Boolean
        If DecodeGenericInt(CommandBuff, 0) = PRESENCE_ACK Then Return True
    End Function

End Class
