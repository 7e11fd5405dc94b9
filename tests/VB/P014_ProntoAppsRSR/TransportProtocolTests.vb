Imports System.Linq
Imports ProntoAppsRSR

''' <summary>The framing of the link to the PC (clsTransportProtocol): 1B, command, length, payload.</summary>
Public Class TransportProtocolTests

    ''' <summary>The frames read from these chunks, as "command:payload" with the doubled ESCs undone.</summary>
    Private Shared Function Received(ByVal ParamArray chunks As Byte()()) As String
        Dim p As New clsTransportProtocol
        Dim frames As New List(Of String)
        AddHandler p.OnCommandReceived, Sub(cmd, data) frames.Add(CInt(cmd) & ":" & BitConverter.ToString(RemoveDoubleEscapeChar(data)))
        For Each chunk As Byte() In chunks
            p.ProcessReceivedData(chunk)
        Next
        Return String.Join(" ", frames)
    End Function

    <Fact>
    Public Sub DoublesTheEscapesOfThePayloadAndUndoesThemOnReceipt()
        Dim frame As Byte() = New clsTransportProtocol().EncodeDataForTransmition(eCommandType.CBRAILLE, New Byte() {&H1B, &H15, 1})
        Assert.Equal("1B-03-00-00-00-04-00-00-00-1B-1B-15-01", BitConverter.ToString(frame))
        Assert.Equal("3:1B-15-01", Received(frame))
    End Sub

    <Fact>
    Public Sub ReadsAFrameSplitAcrossReads()
        Dim frame As Byte() = New clsTransportProtocol().EncodeDataForTransmition(eCommandType.CSPEECH, New Byte() {2, 0, 0, 0, &H1B, 0, 0, 0})
        ' split inside the command and between the two halves of the doubled ESC
        Assert.Equal("2:02-00-00-00-1B-00-00-00", Received(frame.Take(3).ToArray(), frame.Skip(3).Take(11).ToArray(), frame.Skip(14).ToArray()))
    End Sub

    <Fact>
    Public Sub AnEmptyOrBrokenFrameLeavesTheNextFrameWhole()
        Dim good As Byte() = New clsTransportProtocol().EncodeDataForTransmition(eCommandType.CCONTROL, New Byte() {1, 0, 0, 0})
        Dim empty As Byte() = {&H1B, 1, 0, 0, 0, 0, 0, 0, 0}
        Dim loneEsc As Byte() = {&H1B, 2, 0, 0, 0, 4, 0, 0, 0, &H1B, &H41, &H42, &H43}
        Assert.Equal("1: 1:01-00-00-00", Received(empty, good))
        Assert.Equal("1:01-00-00-00", Received(loneEsc, good))
    End Sub

End Class
