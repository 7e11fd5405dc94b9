' Checks the SMS PDU codec on its own, with no phone. Outgoing PDUs come from the encode methods
' and are read back through DecodeIncomingPDUSMS, whose many ByRef results the Decode helper
' gathers into one structure. The coding value passed when encoding, 4 or 8 in the theory and 0
' elsewhere, selects the data coding. The tests also pin the part limits and the GSM character
' mapping.
Imports SolvoRix
Imports Mode = SolvoRix.ConnectionConfigData.enSMSCODEMODUS

''' <summary>The rules of the SMS PDU codec the phone app sends and reads with.</summary>
Public Class PDUSMSCodingTests

    Private ReadOnly Codec As New PDUSMSCoding

    Private Structure Decoded
        Public Number, [Date], Text, ID As String
        Public Coding As Mode
        Public Deliver As Boolean
        Public Parts, Part As Integer
    End Structure

    Private Function Decode(ByVal pdu As String) As Decoded
        Dim d As New Decoded
        ' Each field is filled in ByRef by the codec; a fresh structure per call keeps earlier
        ' results out.
        Codec.DecodeIncomingPDUSMS(pdu, d.Number, d.Date, d.Text, d.Coding, d.Deliver, d.ID, d.Parts, d.Part)
        Return d
    End Function

    <Fact>
    Public Sub Codes7BitSubmitAndDecodesDeliver()
        Assert.Equal("0011000B916407281553F80000AA0AE8329BFD4697D9EC37", Codec.CodeOutgoingPDUSMS("+46708251358", "hellohello", 0))
        Dim d As Decoded = Decode("07917283010010F5040BC87238880900F10000993092516195800AE8329BFD4697D9EC37")
        ' The date comes back as comma-separated two-digit fields, and the number without a plus.
        Assert.Equal({"27838890001", "99,03,29,15,16,59", "hellohello"}, {d.Number, d.Date, d.Text})
        Assert.True(d.Deliver)
        Assert.Equal(Mode.EN_SMSCODEMODUS_PDU_7BIT, d.Coding)
    End Sub

    <Theory>
    <InlineData(4, "Grüße", Mode.EN_SMSCODEMODUS_PDU_8BIT)>
    <InlineData(8, "Привет, мир", Mode.EN_SMSCODEMODUS_PDU_UNICODE)>
    Public Sub Codes8BitAndUCS2(ByVal dcs As Integer, ByVal text As String, ByVal coding As Mode)
        Dim d As Decoded = Decode(Codec.CodeOutgoingPDUSMS("0301234567", text, dcs))
        ' A decoded SUBMIT has an empty date and Deliver False.
        Assert.Equal({"0301234567", "", text}, {d.Number, d.Date, d.Text})
        Assert.False(d.Deliver)
        Assert.Equal(coding, d.Coding)
    End Sub

    <Theory>
    <InlineData(Mode.EN_SMSCODEMODUS_PDU_7BIT, 160, 153)>
    <InlineData(Mode.EN_SMSCODEMODUS_PDU_8BIT, 140, 134)>
    <InlineData(Mode.EN_SMSCODEMODUS_PDU_UNICODE, 70, 67)>
    Public Sub PartLimits(ByVal coding As Mode, ByVal one As Integer, ByVal part As Integer)
        Dim used As Integer
        ' used is the count of characters in the last part. For 7-bit: 160 fits one part; 161
        ' needs two, with 161 - 153 = 8 in the second; 2 × 153 + 1 = 307 needs three, with 1 in
        ' the last.
        Assert.Equal(1, Codec.NeedConcatenatedSMSCount(coding, one, used))
        Assert.Equal(one, used)
        Assert.Equal(2, Codec.NeedConcatenatedSMSCount(coding, one + 1, used))
        Assert.Equal(one + 1 - part, used)
        Assert.Equal(3, Codec.NeedConcatenatedSMSCount(coding, 2 * part + 1, used))
        Assert.Equal(1, used)
    End Sub

    <Fact>
    Public Sub ConcatenatedPartsCarryTheirHeader()
        Dim pdu As String = Codec.CodeOutgoingPDUConcatenatedSMS("+491701234567", "second part", 0, 42, 3, 2)
        Assert.StartsWith("0051000C919471103254760000AA12" & "0500032A0302", pdu)
        Dim d As Decoded = Decode(pdu)
        ' The reference number comes back as the text "42", with the part count and index as
        ' given, 3 and 2.
        Assert.Equal({"491701234567", "second part", "42"}, {d.Number, d.Text, d.ID})
        Assert.Equal({3, 2}, {d.Parts, d.Part})
        d = Decode(Codec.CodeOutgoingPDUConcatenatedSMS("+491701234567", "Привет", 8, 42, 2, 1))
        Assert.Equal({"Привет", "42"}, {d.Text, d.ID})
    End Sub

    <Fact>
    Public Sub SpecialCharactersMapToTheGSMAlphabet()
        Dim gsm As String = Codec.TransformPCCharStringToSpecialSMSCharString(Mode.EN_SMSCODEMODUS_PDU_7BIT, "@£€[ß]ü")
        ' Seven characters give ten codes, since each of the three written with a leading 27 takes
        ' two.
        Assert.Equal({0, 1, 27, &H65, 27, &H3C, &H1E, 27, &H3E, &H7E}, gsm.Select(Function(c) AscW(c)).ToArray())
        Assert.Equal("@£€[ß]ü", Codec.TransformSpecialSMSCharStringToPCCharString(gsm))
        ' A character with no GSM form becomes "?" in 7-bit mode, while Unicode mode leaves the
        ' text as is.
        Assert.Equal("a?b", Codec.TransformPCCharStringToSpecialSMSCharString(Mode.EN_SMSCODEMODUS_PDU_7BIT, "a✓b"))
        Assert.Equal("a✓b", Codec.TransformPCCharStringToSpecialSMSCharString(Mode.EN_SMSCODEMODUS_PDU_UNICODE, "a✓b"))
        ' Decoding returns the mapped string, not the PC text; mapping back is the separate call
        ' above.
        Assert.Equal(gsm, Decode(Codec.CodeOutgoingPDUSMS("123", gsm, 0)).Text)
    End Sub

End Class
