Option Strict On
Option Explicit On

'''''''''''''''''''''''''''''''''''''''''''''''''''''
''' Name:               Pronto
''' Filename:           clsPhoneData.vb
''' Version-Nummer:     1.01.00
''' Date:               11.07.2005
''' Type:               methods, functions, classes
''' Purpose:            useful things
'''
''' Changes:
''' 1.00.00;  31.07.20004; File created
'''
'''''''''''''''''''''''''''''''''''''''''''''''''''''

#Region "clsCurrentPhoneNumber class"

''' <summary>
''' file current phone numbers
''' </summary>
Public Class vsclsCurrentPhoneNumber
    Private Const C_CURRENTPHONENUMBER_LISTQUANTITY As Integer = 15
    Public intCurrentPhoneNumberId As Integer = 0
    Public aryLiCurrentPhoneNumber As New ArrayList

    ''' <summary>
    ''' file the phone number, if existing entry copy the name over
    ''' </summary>
    Public Sub AddPhoneNumber(ByVal strPhoneNumber As String, ByRef strName As String)
        Try
            Dim intKlar As Integer
            Dim strNameUse As String = strName
            For intKlar = 0 To aryLiCurrentPhoneNumber.Count - 1       'search existing same entry for the name
                If CType(aryLiCurrentPhoneNumber.Item(intKlar), clsCurrentPhoneNumberData).PhoneNumber = strPhoneNumber Then
                    ' An empty new name keeps the name already stored for this number. A non-empty
                    ' name replaces it.
                    If strName.Length = 0 AndAlso CType(aryLiCurrentPhoneNumber.Item(intKlar), clsCurrentPhoneNumberData).PhoneNumberName.Length <> 0 Then : strNameUse = CType(aryLiCurrentPhoneNumber.Item(intKlar), clsCurrentPhoneNumberData).PhoneNumberName
                    End If
                    ' An existing entry is removed so that the re-added number moves to the end as
                    ' the most recent one.
                    aryLiCurrentPhoneNumber.RemoveAt(intKlar)
                    Exit For
                End If
            Next intKlar
            ' The list is trimmed from the front, the oldest end, so after the Add below it holds
            ' at most 15 entries.
            While aryLiCurrentPhoneNumber.Count >= C_CURRENTPHONENUMBER_LISTQUANTITY
                aryLiCurrentPhoneNumber.RemoveAt(0)
            End While
            ' ArrayList.Add returns the new index, which is always the last one, Count - 1.
            intCurrentPhoneNumberId = aryLiCurrentPhoneNumber.Add(New clsCurrentPhoneNumberData(strPhoneNumber, strNameUse))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' make phone number displayable
    ''' </summary>
    Public Shared Function MakePhoneNoDisplay(ByVal strPhoneNoPara As String, ByVal strShow As String) As String
        Try
            ' Without a name, only the number is returned, with its semicolons turned into commas.
            If strShow.Length = 0 Then : strPhoneNoPara = strPhoneNoPara.Replace(";", ",") : Return strPhoneNoPara
            Else
                ' Semicolons in the name become commas, so the first ";" in the display string
                ' always separates name from number. "Ann;B" and "123" give "Ann,B ; 123".
                strShow = strShow.Replace(";", ",")
                Return strShow & " ; " & strPhoneNoPara
            End If
        Catch ex As Exception
            Return (strPhoneNoPara)
        End Try
    End Function

    ''' <summary>
    ''' get the phone number from the displayed string (with name)
    ''' </summary>
    Public Shared Sub GetPhoneNoFromDisplay(ByVal strDisplay As String, ByRef strPhoneNo As String, ByRef strShow As String)
        Try
            Dim intSemikolon As Integer = strDisplay.IndexOf(";")
            ' Without a separator, the whole string is taken as the number unfiltered, and strShow
            ' keeps the caller's value.
            If intSemikolon < 0 Then : strPhoneNo = strDisplay : Return
            Else
                ' The name part keeps the trailing space added by MakePhoneNoDisplay. The number
                ' part loses its leading space through the digit filter.
                strShow = strDisplay.Substring(0, intSemikolon)
                strPhoneNo = GetRawDialPhoneNumber(strDisplay.Substring(intSemikolon + 1))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' get the phone no with paus/wait
    ''' </summary>
    Public Shared Function GetRawDialPhoneNumber(ByVal strPhoneNumber As String) As String
        Dim intKlar As Integer = 0
        Dim strRawDialPhoneNumber As String = ""
        ' Only digits and "+" are kept, so "+49 (30) 123-4" becomes "+49301234". Char.IsNumber
        ' also accepts non-ASCII numeric characters. Nothing is caught here, so Nothing as input
        ' throws to the caller.
        While intKlar < strPhoneNumber.Length         'copy only valid characters for dialing
            If Char.IsNumber(strPhoneNumber.Chars(intKlar)) Then : strRawDialPhoneNumber &= CStr(strPhoneNumber.Chars(intKlar))
            ElseIf strPhoneNumber.Chars(intKlar) = "+"c Then : strRawDialPhoneNumber &= CStr(strPhoneNumber.Chars(intKlar))
            End If
            intKlar += 1
        End While
        Return strRawDialPhoneNumber
    End Function

End Class

''' <summary>
''' class to store current phone number and the name
''' </summary>
Public Class clsCurrentPhoneNumberData
    Private strPhoneNumber As String
    Private strName As String

    Public Sub New(ByVal strPhoneNumberPara As String, ByVal strNamePara As String)
        strPhoneNumber = strPhoneNumberPara
        strName = strNamePara
    End Sub

    Public Property PhoneNumber() As String
        Get
            PhoneNumber = strPhoneNumber
        End Get
        Set(ByVal Value As String)
            strPhoneNumber = Value
        End Set
    End Property

    Public Property PhoneNumberName() As String
        Get
            PhoneNumberName = strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

End Class

#End Region
#Region "clsSMS class"

''' <summary>
''' class taking care of the SMS list
''' </summary>
Public Class vsclsSMS
    Private aryLiSMSRead As New ArrayList       'stores all SMS we have read
    Private aryLiSMSShow As New ArrayList       'stores all SMS we want to show
    Private aryLiSMSDemandToDelete As New ArrayList     'stores the SMS ObjectID we want to delete
    Private boChangeFlagSMSRead As Boolean = False      'flag indicating read data has changed

    ''' <summary>
    ''' initialize the reading SMS
    ''' </summary>
    Public Sub StartRead()
        ' The change flag stays set until ProcessSMSData completes, which tells callers the shown
        ' list is out of date.
        clsPhoneGlobal.objclsPhoneSettingData.StorageCounterCurrent = 0      'initialize with 0
        aryLiSMSRead.Clear()      'clear the SMS list
        boChangeFlagSMSRead = True
    End Sub

    ''' <summary>
    ''' end of reading SMS
    ''' </summary>
    Public Sub EndRead()
        Try
            ProcessSMSData()
        Catch ex As Exception
            'do nothing in case of error
        End Try
    End Sub

    ''' <summary>
    ''' process SMS data getting from phone to display in the list
    ''' </summary>
    Public Sub ProcessSMSData()
        Try
            Dim intKlar, intDisplayMode As Integer
            aryLiSMSShow.Clear()        'clear the SMS to show

            intDisplayMode = clsPhoneGlobal.objclsPhoneSettingData.SMSShownState       'get the mode
            ' Modes 1 and 2 keep only deliver SMS with status 0 or 1. Mode 0 keeps deliver SMS
            ' with either status. Any other mode keeps every SMS, including those that are not
            ' deliver SMS.
            For intKlar = 0 To aryLiSMSRead.Count - 1       'run through all SMS we have read and decide if we want to show it
                Select Case intDisplayMode
                    Case PhoneSettingData.enSMSSHOWNSTATE.EN_SHOWN_UNREAD      'show unread only
                        If CType(aryLiSMSRead.Item(intKlar), clsSMSData).Deliver AndAlso CType(aryLiSMSRead.Item(intKlar), clsSMSData).SMSStatus = vsclsATCommandManager.enSMSStatus.EN_REC_UNREAD Then : aryLiSMSShow.Add(aryLiSMSRead.Item(intKlar))      'add SMS unread
                        End If
                    Case PhoneSettingData.enSMSSHOWNSTATE.EN_SHOWN_READ      'read only
                        If CType(aryLiSMSRead.Item(intKlar), clsSMSData).Deliver AndAlso CType(aryLiSMSRead.Item(intKlar), clsSMSData).SMSStatus = vsclsATCommandManager.enSMSStatus.EN_REC_READ Then : aryLiSMSShow.Add(aryLiSMSRead.Item(intKlar))     'add SMS read
                        End If
                    Case PhoneSettingData.enSMSSHOWNSTATE.EN_SHOWN_ALLINCOMING
                        If CType(aryLiSMSRead.Item(intKlar), clsSMSData).Deliver Then
                            If CType(aryLiSMSRead.Item(intKlar), clsSMSData).SMSStatus = vsclsATCommandManager.enSMSStatus.EN_REC_UNREAD Then : aryLiSMSShow.Add(aryLiSMSRead.Item(intKlar))      'add SMS unread
                            End If
                            If CType(aryLiSMSRead.Item(intKlar), clsSMSData).SMSStatus = vsclsATCommandManager.enSMSStatus.EN_REC_READ Then : aryLiSMSShow.Add(aryLiSMSRead.Item(intKlar))      'add SMS read
                            End If
                        End If
                    Case Else
                        aryLiSMSShow.Add(aryLiSMSRead.Item(intKlar))      'add SMS read and unread
                End Select
            Next intKlar

            'process concatenated SMS
            '----------------------------
            PrepareShowingConcatenatedSMS()

            aryLiSMSShow.Sort()     'sort list
            ' The flag is cleared only when the whole rebuild finishes without an exception.
            boChangeFlagSMSRead = False
        Catch ex As Exception
            'do nothing in case of error
        End Try
    End Sub

    ''' <summary>
    ''' prepare showing concatenated SMS
    ''' </summary>
    Private Sub PrepareShowingConcatenatedSMS()
        Try
            Dim aryLiAlreadyMadePhoneNumbers, aryLiPhoneNumbers As ArrayList            'array list to store phone numbers
            Dim boDone As Boolean = False       'indicates we are ready with this function
            Dim boShouldDisplaySMS As Boolean = False       'indicates we should display SMS
            Dim boJustCouldBeDone As Boolean = False       'indicates we schould be done
            Dim intKlar, intParts, intPartBegin, intStart As Integer
            Dim strID, strPhoneNumber As String
            Dim objTmp As clsSMSData
            Dim strObjTmpID As String
            Dim intObjBeginIndex, intObjEndIndex, intObjTextLength As Integer
            Dim objStartTmp, objEndTmp As clsSMSData

            ' aryLiAlreadyMadePhoneNumbers holds concatenation IDs, not phone numbers; it keeps an
            ' ID from being merged twice.
            aryLiAlreadyMadePhoneNumbers = New ArrayList        'init array list
            aryLiPhoneNumbers = New ArrayList        'init array list
            boDone = False
            boJustCouldBeDone = False
            boShouldDisplaySMS = False

            While Not boDone
                strID = ""      'reset
                boShouldDisplaySMS = False
                aryLiPhoneNumbers.Clear()          're-init run through all SMS to process

                For Each objTmp In aryLiSMSShow
                    If objTmp.ConcatenatedSMSID.Length > 0 Then         'any concatenated SMS
                        If boShouldDisplaySMS Then
                            If objTmp.ConcatenatedSMSID = strID AndAlso Not aryLiPhoneNumbers.Contains(objTmp.PhoneNumber) Then         'check if it is for the same ConcatenatedSMSID and for a new phone number
                                aryLiPhoneNumbers.Add(objTmp.PhoneNumber)      'add new concatenated SMS ID
                            End If
                        ElseIf Not aryLiAlreadyMadePhoneNumbers.Contains(objTmp.ConcatenatedSMSID) Then      'check for already processed id
                            strID = objTmp.ConcatenatedSMSID
                            aryLiPhoneNumbers.Add(objTmp.PhoneNumber)      'fetch ID and phone number
                            aryLiAlreadyMadePhoneNumbers.Add(objTmp.ConcatenatedSMSID)

                            boShouldDisplaySMS = True
                        End If
                    End If
                Next
                If strID = "" Then : Return       'no more concatenated SMS to process
                End If

                For Each strPhoneNumber In aryLiPhoneNumbers
                    'Find Start and END
                    '--------------------
                    intPartBegin = 0
                    intParts = 1000
                    For Each objStartTmp In aryLiSMSShow             'find limits
                        If objStartTmp.ConcatenatedSMSID = strID AndAlso objStartTmp.PhoneNumber = strPhoneNumber Then
                            ' intPartBegin ends up as the highest part number and intParts as the
                            ' lowest. When the highest part is 0, this number's parts are left
                            ' unmerged.
                            If objStartTmp.ConcatenatedSMSPart > intPartBegin Then : intPartBegin = objStartTmp.ConcatenatedSMSPart       'find max ConcatenatedSMSPart
                            End If
                            If objStartTmp.ConcatenatedSMSPart < intParts Then : intParts = objStartTmp.ConcatenatedSMSPart       'find min ConcatenatedSMSPart
                            End If
                        End If
                    Next objStartTmp
                    strObjTmpID = ""      're-init
                    If intPartBegin > 0 Then
                        ' Parts are appended in part-number order, so parts 1, 2 and 3 with texts
                        ' "Hel", "lo " and "you" build "Hello you".
                        For intStart = 0 To intPartBegin + 1
                            For Each objEndTmp In aryLiSMSShow
                                If objEndTmp.ConcatenatedSMSID = strID AndAlso objEndTmp.ConcatenatedSMSPart = intStart AndAlso objEndTmp.PhoneNumber = strPhoneNumber Then
                                    'assamble new SMSText
                                    intObjBeginIndex = strObjTmpID.Length
                                    intObjTextLength = objEndTmp.SMSText.Length
                                    strObjTmpID &= objEndTmp.SMSText
                                    intObjEndIndex = strObjTmpID.Length
                                End If
                            Next objEndTmp
                        Next intStart

                        'put new SMSText to data
                        '--------------------------
                        boJustCouldBeDone = False

                        For intKlar = 0 To intPartBegin + 1      'run through all data
                            For intStart = 0 To aryLiSMSShow.Count - 1
                                If CType(aryLiSMSShow.Item(intStart), clsSMSData).ConcatenatedSMSID = strID AndAlso CType(aryLiSMSShow.Item(intStart), clsSMSData).PhoneNumber = strPhoneNumber AndAlso CType(aryLiSMSShow.Item(intStart), clsSMSData).ConcatenatedSMSPart = intKlar Then         'make the Start and End entry modifyable
                                    ' The lowest part found receives the whole text and every
                                    ' later part is removed. Exit For follows each RemoveAt, so
                                    ' the index shift does not skip an entry.
                                    If Not boJustCouldBeDone Then
                                        ' aryLiSMSShow holds the same objects as aryLiSMSRead, so
                                        ' the entry is replaced by a copy first, and the part in
                                        ' the read list keeps its own text for the next rebuild.
                                        aryLiSMSShow.Item(intStart) = CType(aryLiSMSShow.Item(intStart), clsSMSData).Clone()
                                        CType(aryLiSMSShow.Item(intStart), clsSMSData).SMSText = strObjTmpID     'fix to show all concatenated SMS
                                        boJustCouldBeDone = True
                                    Else : aryLiSMSShow.RemoveAt(intStart)
                                    End If
                                    Exit For
                                End If
                            Next intStart
                        Next intKlar
                    End If
                Next strPhoneNumber
            End While
        Catch ex As Exception
            'do nothing in any error case
        End Try
    End Sub

    ''' <summary>
    ''' add a SMS to read SMS list
    ''' </summary>
    Public Sub SMSReadAdd(ByVal strStorageIndexPara As String, ByVal strPhoneNumberPara As String, ByVal strDatePara As String, _
        ByVal strTextPara As String, ByVal intStatusPara As Int32, ByVal strStorageNamePara As String, _
        ByVal enCodingPara As ConnectionConfigData.enSMSCODEMODUS, ByVal boDeliverPara As Boolean, ByVal strConcatenatedSMSIDPara As String, _
        ByVal intConcatenatedSMSPartsPara As Integer, ByVal intConcatenatedSMSPartPara As Integer)
        Try
            Dim loSortKey As Long
            ' Every added SMS marks the shown list as out of date until the next ProcessSMSData.
            boChangeFlagSMSRead = True
            Dim strDateShowString As String = ""
            MakeSMSDateShowStringAndSortKey(strDatePara, strDateShowString, loSortKey)       'calculate SortKey and fetch date for displaying

            'add SMS to data list
            '-----------------------
            aryLiSMSRead.Add(New clsSMSData(loSortKey, strStorageIndexPara, strPhoneNumberPara, strDatePara, strTextPara, _
                intStatusPara, strStorageNamePara, enCodingPara, boDeliverPara, strDateShowString, strConcatenatedSMSIDPara, _
                intConcatenatedSMSPartsPara, intConcatenatedSMSPartPara))
        Catch ex As Exception
            'do nothing in any error case
        End Try
    End Sub

    ''' <summary>
    ''' notify SMS to get deleted
    ''' </summary>
    Public Sub NotifyDeleteSMS(ByVal intObjectIDPara As Integer)
        ' The demand is stored before the SMS is removed by DleteSMS. Demands for SMS no longer
        ' shown are dropped at once.
        Try
            aryLiSMSDemandToDelete.Add(intObjectIDPara)
            UpdateDeleteSMSList()
        Catch ex As Exception
            'do nothing in any error case
        End Try
    End Sub

    ''' <summary>
    ''' update delete SMS list and delete SMS
    ''' </summary>
    Private Sub UpdateDeleteSMSList()
        Try
            Dim boOk As Boolean
            Dim boFound As Boolean
            Dim intKlar1, intKlar2 As Int32

            boOk = False
            boFound = False

            ' Removing an entry shifts the indexes, so the scan restarts after every removal. It
            ' ends after a full pass that removes nothing, leaving only demands whose SMS is still
            ' in aryLiSMSShow.
            While Not boOk      'loop until all SMS to delete are deleted
                boOk = True     'assume everthething is done
                boFound = False

                For intKlar1 = 0 To aryLiSMSDemandToDelete.Count - 1       'run through all SMS demanded to delete
                    boFound = False
                    For intKlar2 = 0 To aryLiSMSShow.Count - 1       'check if SMS with this ObjectID is present
                        If CType(aryLiSMSShow.Item(intKlar2), clsSMSData).ObjectID = CInt(aryLiSMSDemandToDelete.Item(intKlar1)) Then
                            boFound = True
                            Exit For
                        End If
                    Next intKlar2

                    If Not boFound Then         'SMS already deleted
                        aryLiSMSDemandToDelete.RemoveAt(intKlar1)       'remove from list
                        boOk = False            're-start loop
                        Exit For
                    End If
                Next intKlar1
            End While
        Catch ex As Exception
            'do nothing in any error case
        End Try
    End Sub

    ''' <summary>
    ''' check if integer is already in ArrayList of integer
    ''' </summary>
    Private Function IsInArrayListInteger(ByVal intVal As Int32, ByRef aryLiValPara As ArrayList) As Boolean
        Try
            Dim intKlar As Int32
            For intKlar = 0 To aryLiValPara.Count - 1
                If CInt(aryLiValPara.Item(intKlar)) = intVal Then : Return True
                End If
            Next intKlar
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Remove integer from ArrayList
    ''' </summary>
    Private Sub RemoveAtInArrayListInteger(ByVal intVal As Int32, ByRef aryLiValPara As ArrayList)
        Try
            Dim intKlar As Int32
            For intKlar = 0 To aryLiValPara.Count - 1
                If CInt(aryLiValPara.Item(intKlar)) = intVal Then
                    aryLiValPara.RemoveAt(intKlar)
                    Exit For
                End If
            Next intKlar
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' delete a SMS
    ''' </summary>
    Public Sub DleteSMS(ByVal strSMSIndex As String)
        Try
            Dim boFound As Boolean = False
            Dim intKlar As Int32
            Dim intSMSIndex As Int32 = CInt(strSMSIndex)

            For intKlar = 0 To aryLiSMSShow.Count - 1       'also fetch the real SMS index from aryLiSMSShow
                ' An entry matches only when its storage index equals the number and its ObjectID
                ' has been demanded for deletion. A StorageIndex that is not numeric throws in
                ' CInt, and the catch then leaves both lists unchanged.
                If CInt(CType(aryLiSMSShow.Item(intKlar), clsSMSData).StorageIndex) = intSMSIndex AndAlso IsInArrayListInteger(CType(aryLiSMSShow.Item(intKlar), clsSMSData).ObjectID, aryLiSMSDemandToDelete) Then
                    boFound = True
                    Exit For
                End If
            Next intKlar
            If Not boFound Then : Return           'SMS already deleted
            End If
            ' The show list is changed first. When no match is found there, the read list is left
            ' untouched.
            aryLiSMSShow.RemoveAt(intKlar)      'remove from list

            boFound = False
            For intKlar = 0 To aryLiSMSRead.Count - 1       'also fetch the real SMS index from aryLiSMSRead
                If CInt(CType(aryLiSMSRead.Item(intKlar), clsSMSData).StorageIndex) = intSMSIndex AndAlso IsInArrayListInteger(CType(aryLiSMSRead.Item(intKlar), clsSMSData).ObjectID, aryLiSMSDemandToDelete) Then
                    boFound = True
                    Exit For
                End If
            Next intKlar
            If Not boFound Then : Return           'this is strange
            End If
            Dim intObjectID As Int32 = CType(aryLiSMSRead.Item(intKlar), clsSMSData).ObjectID
            aryLiSMSRead.RemoveAt(intKlar)      'remove from list
            RemoveAtInArrayListInteger(intObjectID, aryLiSMSDemandToDelete)     'remove from demand delete list
        Catch ex As Exception
            'do nothing in any error case
        End Try
    End Sub

    ''' <summary>
    ''' delete ConcatenatedSMS
    ''' </summary>
    Public Sub DeleteConcatenatedSMS(ByVal strConcatenatedSMSID As String)
        Try
            Dim intKlar As Int32
            Dim strSMSIndex As String
            Dim StorageName As String

            For intKlar = 0 To aryLiSMSRead.Count - 1
                ' An empty ID matches every entry whose ConcatenatedSMSID is also empty. This only
                ' asks the phone to delete; neither local list is changed here.
                If CType(aryLiSMSRead.Item(intKlar), clsSMSData).ConcatenatedSMSID = strConcatenatedSMSID Then         'if ConcatenatedSMSID is the same
                    'get infos for deleting
                    strSMSIndex = CType(aryLiSMSRead.Item(intKlar), clsSMSData).StorageIndex
                    StorageName = CType(aryLiSMSRead.Item(intKlar), clsSMSData).StorageName
                    clsPhoneGlobal.objclsphoneDeviceLevel.DeleteSMS(strSMSIndex, StorageName)
                End If
            Next intKlar
        Catch ex As Exception
            'do nothing in any error case
        End Try
    End Sub

    ''' <summary>
    ''' get the index of this SMS from index of it's storage index
    ''' </summary>
    Public Function GetIndexFromSMSIndex(ByVal strSMSIndex As String) As Int32
        Try
            Dim boFound As Boolean = False
            Dim intKlar As Int32

            For intKlar = 0 To aryLiSMSShow.Count - 1       'fetch the index to change  in ArrayList aryLiSMSShow
                ' Storage indexes are compared as strings here, so "01" does not match "1", unlike
                ' the numeric compare in DleteSMS.
                If CType(aryLiSMSShow.Item(intKlar), clsSMSData).StorageIndex = strSMSIndex Then
                    boFound = True
                    Exit For
                End If
            Next intKlar
            If Not boFound Then : Return -1           'exit if no data
            End If

            ' This is the position in the sorted, filtered show list, not in the read list.
            Return intKlar
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' update phone number name for all stored SMS
    ''' </summary>
    Public Sub UpdatePhoneNoName(ByVal strPhoneNo As String, ByVal strPhoneNoName As String)
        Try
            Dim intKlar As Int32

            ' The phone number must match exactly. The show list is rebuilt afterwards so the new
            ' name appears in it.
            For intKlar = 0 To aryLiSMSRead.Count - 1
                If CType(aryLiSMSRead.Item(intKlar), clsSMSData).PhoneNumber = strPhoneNo Then : CType(aryLiSMSRead.Item(intKlar), clsSMSData).PhoneNumberName = strPhoneNoName
                End If
            Next intKlar
            ProcessSMSData()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' make SMS date show string and sort key
    ''' </summary>
    Private Sub MakeSMSDateShowStringAndSortKey(ByVal strDate As String, ByRef strDateShowString As String, ByRef loSortKey As Long)
        Try
            Dim strDateArray As String()
            Dim intYear, intMonth, intDay, intHour, intMinute, intSecond As Int32
            Dim strSpliter As String = ","
            Dim dtDate As Date
            Dim charArray As Char()
            charArray = strSpliter.ToCharArray()
            Dim stb As New System.Text.StringBuilder

            'make a real date
            '--------------------
            'format YY,MM,dd,HH,mm,ss
            strDateArray = strDate.Split(charArray)
            intYear = CInt(Val(strDateArray(0)))
            intMonth = CInt(Val(strDateArray(1)))
            intDay = CInt(Val(strDateArray(2)))
            intHour = CInt(Val(strDateArray(3)))
            intMinute = CInt(Val(strDateArray(4)))
            intSecond = CInt(Val(strDateArray(5)))
            ' The key packs the fields as read into one number, so "05,07,11,14,30,15" gives
            ' 5*10000000000 + 7*100000000 + 11*1000000 + 14*10000 + 30*100 + 15 = 50711143015. The
            ' year enters before the century is added, and the Long literal keeps the product from
            ' overflowing Integer.
            loSortKey = intYear * 10000000000 + intMonth * 100000000 + intDay * 1000000 + intHour * 10000 + intMinute * 100 + intSecond
            ' Two-digit years above 80 go to the 1900s and the rest to the 2000s, so 81 becomes
            ' 1981 and 80 becomes 2080.
            If intYear > 80 Then : intYear += 1900
            Else : intYear += 2000
            End If
            dtDate = New Date(intYear, intMonth, intDay, intHour, intMinute, intSecond)
            strDateShowString = Pronto.DateTime.Date2Str(dtDate) & " " & Pronto.DateTime.Time2HMStr(dtDate)
        Catch ex As Exception
            ' Reached with fewer than six fields or with an impossible date such as month 13. The
            ' key set above is reset to 0, so such an SMS sorts last, and the raw date string is
            ' shown instead.
            loSortKey = 0
            strDateShowString = strDate
        End Try
    End Sub

    Public ReadOnly Property SMSList() As ArrayList
        Get
            ' This returns the live list, so a caller's changes affect this instance directly.
            SMSList = aryLiSMSShow
        End Get
    End Property

    Public ReadOnly Property ChangeFlagSMSRead() As Boolean
        Get
            ChangeFlagSMSRead = boChangeFlagSMSRead
        End Get
    End Property

End Class

''' <summary>
''' class storing a SMS
''' </summary>
Public Class clsSMSData
    Implements IComparable

    Private intObjectID As Int32                'ObjectId storing in the array list
    Private loSortKey_Date As Long              'sort key storing the date which can be compared/sorted
    Private strDateShowString As String         'date show string
    Private strDate As String                   'date string
    Private strText As String                   'text of the SMS
    Private strPhoneNumber As String            'phone number of the SMS
    Private strPhoneNumberName As String        'name of phone number
    Private strStorageIndex As String           'finds the right SMS when reading SMS
    Private strStorageName As String            'store storage name
    Private intStatus As Integer                'status of the SMS
    Private enCoding As ConnectionConfigData.enSMSCODEMODUS          'coding of the SMS
    Private boDeliver As Boolean                'indicates if SMS should be deliverd
    Private strConcatenatedSMSID As String      'ID of the ConcatenatedSMS
    Private intConcatenatedSMSParts As Integer  'number of parts of the ConcatenatedSMS
    Private intConcatenatedSMSPart As Integer   'part of this ConcatenatedSMS

    Private Shared intObjectIDLast As Integer = 0

    Public Sub New(ByVal loSortKey_DatePara As Long, ByVal strStorageIndexPara As String, ByVal strPhoneNumberPara As String, _
        ByVal strDatePara As String, ByVal strTextPara As String, ByVal intStatusPara As Int32, ByVal strStorageNamePara As String, _
        ByVal enCodingPara As ConnectionConfigData.enSMSCODEMODUS, ByVal boDeliverPara As Boolean, ByVal strDateShowStringPara As String, _
        ByVal strConcatenatedSMSIDPara As String, ByVal intConcatenatedSMSPartsPara As Integer, ByVal intConcatenatedSMSPartPara As Integer)
        ' The shared counter keeps rising across StartRead calls, so an ObjectID is never reused
        ' for a newer SMS within one run.
        intObjectIDLast += 1
        intObjectID = intObjectIDLast
        strPhoneNumber = strPhoneNumberPara
        ' The name starts empty and is filled later through UpdatePhoneNoName.
        strPhoneNumberName = ""
        strDateShowString = strDateShowStringPara
        strDate = strDatePara
        strText = strTextPara
        strStorageIndex = strStorageIndexPara
        strStorageName = strStorageNamePara
        intStatus = intStatusPara
        enCoding = enCodingPara
        loSortKey_Date = loSortKey_DatePara
        boDeliver = boDeliverPara
        strConcatenatedSMSID = strConcatenatedSMSIDPara
        intConcatenatedSMSParts = intConcatenatedSMSPartsPara
        intConcatenatedSMSPart = intConcatenatedSMSPartPara
    End Sub

    Public Function Clone() As clsSMSData
        Return CType(MemberwiseClone(), clsSMSData)
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf obj Is clsSMSData Then
            Dim objTmpSMSDataTmp As clsSMSData = CType(obj, clsSMSData)
            Dim intTmp As Integer = Sortkey.CompareTo(objTmpSMSDataTmp.Sortkey)
            ' The result is inverted so that ArrayList.Sort orders by descending key, which puts
            ' the newest SMS first.
            If intTmp > 0 Then : intTmp = -1
            ElseIf intTmp < 0 Then : intTmp = 1
            End If
            Return intTmp
        Else
            ' Only clsSMSData items may share a list that is sorted.
            Throw New ArgumentException("object is not a clsSMSData")
        End If
    End Function

    Public ReadOnly Property PhoneNumberDisplay() As String
        Get
            PhoneNumberDisplay = vsclsCurrentPhoneNumber.MakePhoneNoDisplay(strPhoneNumber, strPhoneNumberName)
        End Get
    End Property

    Public ReadOnly Property PhoneNumber() As String
        Get
            PhoneNumber = strPhoneNumber
        End Get
    End Property

    Public Property PhoneNumberName() As String
        Get
            PhoneNumberName = strPhoneNumberName
        End Get
        Set(ByVal Value As String)
            strPhoneNumberName = Value
        End Set
    End Property

    Public ReadOnly Property SMSDateShowString() As String
        Get
            SMSDateShowString = strDateShowString
        End Get
    End Property

    Public ReadOnly Property SMSDate() As String
        Get
            SMSDate = strDate
        End Get
    End Property

    Public Property SMSText() As String
        Get
            SMSText = strText
        End Get
        Set(ByVal Value As String)
            strText = Value
        End Set
    End Property

    Public ReadOnly Property StorageIndex() As String
        Get
            StorageIndex = strStorageIndex
        End Get
    End Property

    Public ReadOnly Property StorageName() As String
        Get
            StorageName = strStorageName
        End Get
    End Property


    Public ReadOnly Property SMSStatus() As Int32
        Get
            SMSStatus = intStatus
        End Get
    End Property

    Public ReadOnly Property Sortkey() As Long
        Get
            Sortkey = loSortKey_Date
        End Get
    End Property

    Public ReadOnly Property ObjectID() As Int32
        Get
            ObjectID = intObjectID
        End Get
    End Property

    Public ReadOnly Property Coding() As ConnectionConfigData.enSMSCODEMODUS
        Get
            Coding = enCoding
        End Get
    End Property

    Public ReadOnly Property Deliver() As Boolean
        Get
            Deliver = boDeliver
        End Get
    End Property

    Public ReadOnly Property ConcatenatedSMSID() As String
        Get
            ConcatenatedSMSID = strConcatenatedSMSID
        End Get
    End Property

    Public ReadOnly Property ConcatenatedSMSParts() As Int32
        Get
            ConcatenatedSMSParts = intConcatenatedSMSParts
        End Get
    End Property

    Public ReadOnly Property ConcatenatedSMSPart() As Int32
        Get
            ConcatenatedSMSPart = intConcatenatedSMSPart
        End Get
    End Property
End Class


#End Region
