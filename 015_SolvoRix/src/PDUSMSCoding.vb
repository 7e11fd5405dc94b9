''' <summary>
''' SMS in PDU form (GSM 03.40): codes outgoing SMS-SUBMIT PDUs (7-bit, 8-bit, UCS2, concatenated
''' parts with a user data header) and decodes incoming SMS-DELIVER and stored SMS-SUBMIT PDUs. The
''' 7-bit texts are strings of GSM default alphabet codes; TransformPCCharStringToSpecialSMSCharString
''' and TransformSpecialSMSCharStringToPCCharString map them from and to PC characters.
''' </summary>
Public Class PDUSMSCoding

    ' GSM default alphabet, index = code
    Private Const C_GSM_ALPHABET As String = "@£$¥èéùìòÇ" & vbLf & "Øø" & vbCr & "ÅåΔ_ΦΓΛΩΠΨΣΘΞ" & ChrW(27) & "ÆæßÉ !""#¤%&'()*+,-./0123456789:;<=>?" & _
        "¡ABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÑÜ§¿abcdefghijklmnopqrstuvwxyzäöñüà"
    ' extension table reached by ESC (27): code, character
    Private Const C_GSM_EXTENSION_CODES As String = ChrW(10) & ChrW(20) & ChrW(40) & ChrW(41) & ChrW(47) & ChrW(60) & ChrW(61) & ChrW(62) & ChrW(64) & ChrW(101)
    ''' <summary>
    ''' The two extension strings run in parallel: the character at index k here is sent as ESC
    ''' followed by the code at index k of C_GSM_EXTENSION_CODES, and decoding looks up the same
    ''' index the other way, so both strings must keep the same length and order.
    ''' </summary>
    Private Const C_GSM_EXTENSION_CHARS As String = ChrW(12) & "^{}\[~]|€"
    ''' <summary>
    ''' ESC also sits at index 27 of C_GSM_ALPHABET, so both transforms treat that code as a prefix
    ''' instead of a plain alphabet entry.
    ''' </summary>
    Private Const C_GSM_ESC As Integer = 27

    ''' <summary>
    ''' Number of SMS needed for a text of intTextLength characters in the SMS mode (0 7-bit, 1 8-bit,
    ''' 2 UCS2, 3 text); intUsed gets the characters used in the last SMS.
    ''' </summary>
    Public Function NeedConcatenatedSMSCount(ByVal intSMSCodeModus As Integer, ByVal intTextLength As Integer, ByRef intUsed As Integer) As Integer
        ' intSingle is the limit for one unsplit SMS; intPart is the limit for each part once a
        ' concatenation header takes room.
        Dim intSingle As Integer
        Dim intPart As Integer
        Select Case intSMSCodeModus
            Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT
                intSingle = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS.EN_PDU_7BIT
                intPart = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS_CONCATENATED.EN_PDU_7BIT
            Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT
                intSingle = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS.EN_PDU_8BIT
                intPart = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS_CONCATENATED.EN_PDU_8BIT
            Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_UNICODE
                intSingle = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS.EN_PDU_UNICODE
                intPart = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS_CONCATENATED.EN_PDU_UNICODE
            Case Else
                intSingle = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS.EN_TEXT
                intPart = ConnectionConfigData.enSMS_CODEMODUS_MAX_CHARS_CONCATENATED.EN_TEXT
        End Select
        ' A text that fits one SMS carries no header, so the per-part limit does not apply; an
        ' empty text gives 1 with intUsed 0.
        If intTextLength <= intSingle Then
            intUsed = intTextLength
            Return 1
        End If
        ' the 16-bit reference header takes one character more per part (as SendSMS splits)
        If clsPhoneGlobal.objclsPhoneSettingData.SMSUserDataHeader16Bit <> 0 Then intPart -= 1
        ' Ceiling division: with intPart 10 and a length of 25, the count is (25 + 9) \ 10 = 3 and
        ' intUsed is 25 - 2 * 10 = 5.
        Dim intCount As Integer = (intTextLength + intPart - 1) \ intPart
        intUsed = intTextLength - (intCount - 1) * intPart
        Return intCount
    End Function

    ''' <summary>SMS-SUBMIT PDU (hex, led by an empty SMSC field) of one SMS; intDCS 0 7-bit, 4 8-bit, 8 UCS2.</summary>
    Public Function CodeOutgoingPDUSMS(ByVal strNumber As String, ByVal strText As String, ByVal intDCS As Integer) As String
        ' An empty header leaves the UDHI bit clear and adds no header septets.
        Return CodeSubmit(strNumber, strText, intDCS, New Byte() {})
    End Function

    ''' <summary>SMS-SUBMIT PDU of part intPart of intParts of a concatenated SMS with reference intReference.</summary>
    Public Function CodeOutgoingPDUConcatenatedSMS(ByVal strNumber As String, ByVal strText As String, ByVal intDCS As Integer, _
                                                   ByVal intReference As Integer, ByVal intParts As Integer, ByVal intPart As Integer) As String
        ' The first byte is the header length without itself, followed by one information element
        ' of id, length and data. CByte raises OverflowException for part counts above 255.
        Dim bytUDH() As Byte
        If clsPhoneGlobal.objclsPhoneSettingData.SMSUserDataHeader16Bit <> 0 Then
            bytUDH = New Byte() {6, 8, 4, CByte((intReference >> 8) And 255), CByte(intReference And 255), CByte(intParts), CByte(intPart)}
        Else
            ' The 8-bit form keeps only the low byte of the reference, so 300 is sent as 44. This
            ' header is 6 octets against 7 for the 16-bit form, which is why
            ' NeedConcatenatedSMSCount shortens intPart by one.
            bytUDH = New Byte() {5, 0, 3, CByte(intReference And 255), CByte(intParts), CByte(intPart)}
        End If
        Return CodeSubmit(strNumber, strText, intDCS, bytUDH)
    End Function

    Private Function CodeSubmit(ByVal strNumber As String, ByVal strText As String, ByVal intDCS As Integer, ByVal bytUDH() As Byte) As String
        Dim stb As New System.Text.StringBuilder
        ' The low two bits 01 mark SMS-SUBMIT, and bits 3-4 set to 10 mark a one-octet relative
        ' validity period, which the "AA" octet below fills. &H40 adds the UDHI flag.
        Dim intFirstOctet As Integer = &H11                     ' SMS-SUBMIT, relative validity period
        If bytUDH.Length > 0 Then intFirstOctet = intFirstOctet Or &H40
        stb.Append("00")                                        ' SMSC of the phone
        stb.Append(intFirstOctet.ToString("X2"))
        stb.Append("00")                                        ' message reference set by the phone
        ' The address length field counts digits, not octets. Dropping "+" means the international
        ' form is told only by type 91; 81 is used otherwise.
        Dim strDigits As String = strNumber.Replace("+", "")
        stb.Append(strDigits.Length.ToString("X2"))
        If strNumber.StartsWith("+") Then stb.Append("91") Else stb.Append("81")
        stb.Append(SwapSemiOctets(strDigits))
        stb.Append("00")                                        ' protocol identifier
        stb.Append(intDCS.ToString("X2"))
        stb.Append("AA")                                        ' valid for 4 days
        Dim bytUD() As Byte
        Dim intUDL As Integer
        Select Case intDCS
            Case 4
                ' Only the low byte of each character is sent. UDL counts octets, header included.
                bytUD = Concat(bytUDH, Array.ConvertAll(strText.ToCharArray, Function(c) CByte(AscW(c) And 255)))
                intUDL = bytUD.Length
            Case 8
                ' Two octets are sent per UTF-16 unit, big-endian, and UDL again counts octets.
                bytUD = Concat(bytUDH, System.Text.Encoding.BigEndianUnicode.GetBytes(strText))
                intUDL = bytUD.Length
            Case Else
                ' The header is rounded up to whole septets, so the text starts on a septet
                ' boundary: 6 octets are 48 bits and give 7 septets with one fill bit, while 7
                ' octets give exactly 8.
                Dim intHeaderSeptets As Integer = (bytUDH.Length * 8 + 6) \ 7
                intUDL = intHeaderSeptets + strText.Length
                ' The octet count is UDL * 7 rounded up to whole octets, e.g. a UDL of 10 is 70
                ' bits, which gives 9 octets. The new array is all zero, which PutSeptet relies
                ' on, because it ORs bits in.
                bytUD = New Byte((intUDL * 7 + 7) \ 8 - 1) {}
                Array.Copy(bytUDH, bytUD, bytUDH.Length)
                For i As Integer = 0 To strText.Length - 1
                    ' The text must already be GSM codes; only the low 7 bits of each character
                    ' are kept.
                    PutSeptet(bytUD, (intHeaderSeptets + i) * 7, AscW(strText(i)) And 127)
                Next
        End Select
        stb.Append(intUDL.ToString("X2"))
        For Each b As Byte In bytUD
            stb.Append(b.ToString("X2"))
        Next
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Decodes a PDU read from the phone: number (its digits, also when international: a reply puts the
    ''' setting PHONENOPREFIX in front), date "YY,MM,dd,HH,mm,ss"
    ''' (empty for a stored outgoing SMS), text (GSM codes in 7-bit), coding, True for a received SMS,
    ''' and for a part of a concatenated SMS its reference, number of parts and part number.
    ''' </summary>
    Public Sub DecodeIncomingPDUSMS(ByVal strPDU As String, ByRef strNumber As String, ByRef strDate As String, ByRef strText As String, _
                                    ByRef enSMSCodeModus As ConnectionConfigData.enSMSCODEMODUS, ByRef boDeliver As Boolean, _
                                    ByRef strConcatenatedSMSID As String, ByRef intConcatenatedSMSParts As Integer, ByRef intConcatenatedSMSPart As Integer)
        Dim bytPDU() As Byte = HexToBytes(strPDU.Trim)
        ' The first octet is the SMSC length in octets, so skipping it and its own byte reaches
        ' the first octet of the message.
        Dim intPos As Integer = 1 + bytPDU(0)                   ' skip the SMSC
        Dim intFirstOctet As Integer = bytPDU(intPos)
        intPos += 1
        ' Message type bits 00 mean SMS-DELIVER; any other value is read as SMS-SUBMIT, which has
        ' a message reference octet here.
        boDeliver = (intFirstOctet And 3) = 0
        If Not boDeliver Then intPos += 1                       ' message reference
        Dim intAddressLength As Integer = bytPDU(intPos)
        Dim intAddressType As Integer = bytPDU(intPos + 1)
        ' The length counts digits, so for 11 digits there are 6 octets, the last one padded with
        ' F.
        Dim intAddressOctets As Integer = (intAddressLength + 1) \ 2
        ' Type of number 101 is an alphanumeric sender packed as septets: length * 4 is the bit
        ' count, so 14 semi-octets give 8 characters.
        If (intAddressType And &H70) = &H50 Then
            strNumber = TransformSpecialSMSCharStringToPCCharString(UnpackSeptets(bytPDU, intPos + 2, 0, intAddressLength * 4 \ 7))
        Else
            ' Substring cuts off the F padding that SwapSemiOctets leaves for an odd digit count.
            strNumber = SwapSemiOctets(BitConverter.ToString(bytPDU, intPos + 2, intAddressOctets).Replace("-", "")).Substring(0, intAddressLength)
        End If
        ' The extra 1 skips the protocol identifier.
        intPos += 2 + intAddressOctets + 1                      ' address and protocol identifier
        Dim intDCS As Integer = bytPDU(intPos)
        intPos += 1
        strDate = ""
        If boDeliver Then
            ' The timestamp has 7 octets. Only the first six are shown, but intPos skips all
            ' seven.
            Dim strStamp As String = SwapSemiOctets(BitConverter.ToString(bytPDU, intPos, 6).Replace("-", ""))
            strDate = String.Join(",", New String() {strStamp.Substring(0, 2), strStamp.Substring(2, 2), strStamp.Substring(4, 2), _
                                                    strStamp.Substring(6, 2), strStamp.Substring(8, 2), strStamp.Substring(10, 2)})
            intPos += 7
        Else
            ' For SUBMIT, the validity period format in bits 3-4 decides the skip: 2 means one
            ' octet, 1 or 3 means seven octets, and 0 means none.
            Select Case (intFirstOctet >> 3) And 3
                Case 2 : intPos += 1
                Case 1, 3 : intPos += 7
            End Select
        End If
        enSMSCodeModus = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT
        ' General coding groups (00xx) hold the alphabet in bits 2-3. Fx sets 8-bit with bit 2,
        ' and Ex means UCS2. Any other DCS is read as 7-bit.
        If (intDCS And &HC0) = 0 Then
            If (intDCS And &HC) = 4 Then enSMSCodeModus = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT
            If (intDCS And &HC) = 8 Then enSMSCodeModus = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_UNICODE
        ElseIf (intDCS And &HF0) = &HF0 Then
            If (intDCS And 4) = 4 Then enSMSCodeModus = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT
        ElseIf (intDCS And &HF0) = &HE0 Then
            enSMSCodeModus = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_UNICODE
        End If
        ' UDL counts septets for 7-bit and octets otherwise, and each branch below reads it that
        ' way.
        Dim intUDL As Integer = bytPDU(intPos)
        intPos += 1
        Dim intHeaderOctets As Integer = 0
        strConcatenatedSMSID = ""
        intConcatenatedSMSParts = 0
        intConcatenatedSMSPart = 0
        If (intFirstOctet And &H40) <> 0 Then
            ' The header length byte does not count itself, hence the + 1.
            intHeaderOctets = bytPDU(intPos) + 1
            Dim intIE As Integer = intPos + 1
            ' Each element is id, length and data. A later concatenation element overwrites an
            ' earlier one.
            Do While intIE < intPos + intHeaderOctets
                If bytPDU(intIE) = 0 Then
                    strConcatenatedSMSID = bytPDU(intIE + 2).ToString
                    intConcatenatedSMSParts = bytPDU(intIE + 3)
                    intConcatenatedSMSPart = bytPDU(intIE + 4)
                ElseIf bytPDU(intIE) = 8 Then
                    ' The 16-bit reference is rebuilt high byte first, mirroring how
                    ' CodeOutgoingPDUConcatenatedSMS writes it.
                    strConcatenatedSMSID = (bytPDU(intIE + 2) * 256 + bytPDU(intIE + 3)).ToString
                    intConcatenatedSMSParts = bytPDU(intIE + 4)
                    intConcatenatedSMSPart = bytPDU(intIE + 5)
                End If
                ' Stepping by each element's length also passes over elements of unknown kinds.
                intIE += 2 + bytPDU(intIE + 1)
            Loop
        End If
        Select Case enSMSCodeModus
            Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT
                strText = ""
                For i As Integer = intPos + intHeaderOctets To intPos + intUDL - 1
                    strText &= ChrW(bytPDU(i))
                Next
            Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_UNICODE
                ' The byte count is UDL minus the header octets, because UDL includes the header.
                strText = System.Text.Encoding.BigEndianUnicode.GetString(bytPDU, intPos + intHeaderOctets, intUDL - intHeaderOctets)
            Case Else
                ' This uses the same rounding as CodeSubmit, so the fill bits after the header are
                ' skipped. The text stays as GSM codes for the caller to transform.
                Dim intHeaderSeptets As Integer = (intHeaderOctets * 8 + 6) \ 7
                strText = UnpackSeptets(bytPDU, intPos, intHeaderSeptets, intUDL - intHeaderSeptets)
        End Select
    End Sub

    ''' <summary>PC text to GSM default alphabet codes (7-bit mode; other modes keep the text). Unknown characters become "?".</summary>
    Public Function TransformPCCharStringToSpecialSMSCharString(ByVal intSMSCodeModus As Integer, ByVal strText As String) As String
        If intSMSCodeModus <> ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT Then Return strText
        Dim stb As New System.Text.StringBuilder
        For Each c As Char In strText
            Dim intCode As Integer = C_GSM_ALPHABET.IndexOf(c)
            Dim intExtension As Integer = C_GSM_EXTENSION_CHARS.IndexOf(c)
            ' Code 27 is left out of the alphabet lookup, so a PC character 27 does not pass as
            ' ESC; a character found in both tables takes its alphabet code.
            If intCode >= 0 AndAlso intCode <> C_GSM_ESC Then
                stb.Append(ChrW(intCode))
            ElseIf intExtension >= 0 Then
                ' Extension characters take two codes each, so the coded string can be longer than
                ' the PC text.
                stb.Append(ChrW(C_GSM_ESC)).Append(C_GSM_EXTENSION_CODES(intExtension))
            Else
                stb.Append("?"c)
            End If
        Next
        Return stb.ToString
    End Function

    ''' <summary>GSM default alphabet codes to PC text.</summary>
    Public Function TransformSpecialSMSCharStringToPCCharString(ByVal strText As String) As String
        Dim stb As New System.Text.StringBuilder
        Dim i As Integer = 0
        Do While i < strText.Length
            Dim intCode As Integer = AscW(strText(i)) And 127
            ' A trailing ESC with nothing after it falls to the alphabet lookup instead.
            If intCode = C_GSM_ESC AndAlso i + 1 < strText.Length Then
                i += 1
                Dim intExtension As Integer = C_GSM_EXTENSION_CODES.IndexOf(ChrW(AscW(strText(i)) And 127))
                ' An ESC pair with an unknown code becomes a space.
                If intExtension >= 0 Then stb.Append(C_GSM_EXTENSION_CHARS(intExtension)) Else stb.Append(" "c)
            Else
                stb.Append(C_GSM_ALPHABET(intCode))
            End If
            i += 1
        Loop
        Return stb.ToString
    End Function

    Private Shared Sub PutSeptet(ByVal bytData() As Byte, ByVal intBit As Integer, ByVal intSeptet As Integer)
        ' A shifted septet spans at most 14 bits: at bit 14 it lands in octet 1 shifted by 6, with
        ' 2 bits there and 5 spilling into octet 2.
        Dim intValue As Integer = intSeptet << (intBit Mod 8)
        bytData(intBit \ 8) = CByte(bytData(intBit \ 8) Or (intValue And 255))
        ' The next octet is written only when bits spill over, so a septet that fits in the last
        ' octet never indexes past the array.
        If (intValue >> 8) <> 0 Then bytData(intBit \ 8 + 1) = CByte(bytData(intBit \ 8 + 1) Or (intValue >> 8))
    End Sub

    ''' <summary>intCount septets from the octets at intStart, skipping intSkip septets, as a string of codes.</summary>
    Private Shared Function UnpackSeptets(ByVal bytData() As Byte, ByVal intStart As Integer, ByVal intSkip As Integer, ByVal intCount As Integer) As String
        Dim stb As New System.Text.StringBuilder
        For i As Integer = intSkip To intSkip + intCount - 1
            Dim intBit As Integer = i * 7
            Dim intValue As Integer = bytData(intStart + intBit \ 8)
            ' Two octets are read as one little-endian value, so a septet crossing an octet
            ' boundary is whole. At the end of the array only one octet is read.
            If intStart + intBit \ 8 + 1 < bytData.Length Then intValue = intValue Or (CInt(bytData(intStart + intBit \ 8 + 1)) << 8)
            stb.Append(ChrW((intValue >> (intBit Mod 8)) And 127))
        Next
        Return stb.ToString
    End Function

    ''' <summary>"4930123" to "940321F3" and back: digit pairs swapped, an odd count padded with F.</summary>
    Private Shared Function SwapSemiOctets(ByVal strDigits As String) As String
        ' The same swap encodes and decodes. Decoding keeps the F, which DecodeIncomingPDUSMS
        ' removes with Substring.
        If strDigits.Length Mod 2 = 1 Then strDigits &= "F"
        Dim stb As New System.Text.StringBuilder
        For i As Integer = 0 To strDigits.Length - 2 Step 2
            stb.Append(strDigits(i + 1)).Append(strDigits(i))
        Next
        Return stb.ToString
    End Function

    Private Shared Function HexToBytes(ByVal strHex As String) As Byte()
        ' A trailing single hex character is dropped by the integer division.
        Dim bytData(strHex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytData.Length - 1
            bytData(i) = Convert.ToByte(strHex.Substring(i * 2, 2), 16)
        Next
        Return bytData
    End Function

    Private Shared Function Concat(ByVal bytA() As Byte, ByVal bytB() As Byte) As Byte()
        ' The header goes first, so the payload starts right after it.
        Dim bytAll(bytA.Length + bytB.Length - 1) As Byte
        bytA.CopyTo(bytAll, 0)
        bytB.CopyTo(bytAll, bytA.Length)
        Return bytAll
    End Function

End Class
