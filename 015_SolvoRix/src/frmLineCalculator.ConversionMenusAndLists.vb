' Routes menu clicks for unit conversions, variable insertion, variable speech and clipboard copy
' into shared routines, and implements the calculator-line actions: calculating, clearing,
' backspacing, stepping through the calculation history and the memory list. Most actions put text
' into the line with SetCalculatorLine, give the text box focus, set
' boMakeLineCalculatorTextBoxSelection, and then may speak. Text sent to LineCalculatorSpeechOut
' is first stored in m_strSpeakString. m_boLineCalculatorSpeak acts as a per-call mute that every
' navigation routine sets back to True, even when an exception occurs. History entries are stored
' as the calculation, then strIDEqual, then the result.
Imports System.Windows.Forms
Imports SolvoRix.clsLineCalculator

Partial Public Class frmLineCalculator
    Inherits System.Windows.Forms.Form

#Region "Fields"
#End Region

#Region "convert handler"
    ''' <summary>
    ''' The Handles clause, not the method name, ties this handler to MI_FahrenheitInCelsius. Any
    ''' exception from OnConversion is caught and discarded, so the click ends quietly.
    ''' </summary>
    Private Sub MenuItem17_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_FahrenheitInCelsius.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.FAHRENHEIT_IN_CELSIUS)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Each conversion handler differs only in the ENUM_MATHCONVERSION_TYP value it passes to
    ''' OnConversion. The enum names are used exactly as declared, including their spelling.
    ''' </summary>
    Private Sub MenuItem18_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InchInCentimetre.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.INCH_IN_CENTIMETERE)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MI_CelsiusInFahrenheit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_CelsiusInFahrenheit.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.CELSIUS_IN_FAHRENHEIT)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MI_CentimetreInInch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_CentimetreInInch.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.CENTIMETERE_IN_INCH)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MI_FeetInMeter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_FeetInMeter.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.FEET_IN_METER)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MI_MeterInFeet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_MeterInFeet.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.METER_IN_FEET)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MI_OzInKg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_OzInKg.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.OZ_IN_KG)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MI_KgInOz_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_KgInOz.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.KG_IN_OZ)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Despite the "To" in its name, this handler is bound to MI_GallonInLiter and requests
    ''' GALLON_IN_LITER.
    ''' </summary>
    Private Sub MI_GallonToLiter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_GallonInLiter.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.GALLON_IN_LITER)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MI_LiterInGallon_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_LiterInGallon.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.LITER_IN_GALLON)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' This handler and the next form the angle pair. Each is bound through Handles to the radians
    ''' or degree menu item, not by its MenuItem number.
    ''' </summary>
    Private Sub MenuItem19_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_RadiansInDegree.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.RADIANS_IN_DEGREE)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuItem20_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_DegreeInRadians.Click
        Try
            OnConversion(ENUM_MATHCONVERSION_TYP.DEGEREE_IN_RADIANS)
        Catch ex As Exception
        End Try

    End Sub

#End Region



#Region "insert replace var in calculator line menu"
    ''' <summary>
    ''' The X, Y and Z menu entries map to the indices 1, 2 and 3. The same 1-based numbering is
    ''' used by the insert-into and speak regions below.
    ''' </summary>
    Private Sub MenuItem24_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertXEntry.Click
        Try
            OnInsertReplaceVarInCalculatorLine(1)
        Catch ex As Exception
        End Try

    End Sub
    Private Sub MenuItem43_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertYEntry.Click
        Try
            OnInsertReplaceVarInCalculatorLine(2)
        Catch ex As Exception
        End Try

    End Sub
    Private Sub MenuItem44_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertZEntry.Click
        Try
            OnInsertReplaceVarInCalculatorLine(3)
        Catch ex As Exception
        End Try

    End Sub
#End Region


#Region "insert calculator line in replace var menu"
    ''' <summary>
    ''' This is the reverse direction: the calculator line goes into replace variable 1, 2 or 3,
    ''' matching the X, Y and Z items.
    ''' </summary>
    Private Sub MenuItem25_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertInX.Click
        Try
            OnInsertCalculatorLineInReplaceVar(1)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MenuItem45_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertInY.Click
        Try
            OnInsertCalculatorLineInReplaceVar(2)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MenuItem51_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertInZ.Click
        Try
            OnInsertCalculatorLineInReplaceVar(3)
        Catch ex As Exception
        End Try
    End Sub
#End Region


#Region "speak replac var"
    ''' <summary>
    ''' The speak handlers pass the same 1 to 3 index, so X, Y and Z stay in the same order in all
    ''' three menus.
    ''' </summary>
    Private Sub MenuItem28_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_SpeakX.Click
        Try
            OnSpeakReplaceVar(1)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MenuItem52_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_SpeakY.Click
        Try
            OnSpeakReplaceVar(2)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MenuItem53_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_SpeakZ.Click
        Try
            OnSpeakReplaceVar(3)
        Catch ex As Exception
        End Try
    End Sub
#End Region




    ''' <summary>
    ''' As with the other handlers, a failure while copying is caught here and the click has no
    ''' further effect.
    ''' </summary>
    Private Sub MenuItem55_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_CopyResultIntoClipboard.Click
        Try
            OnCopyResultIntoClipboard()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The rest of the file writes the status through this property. It becomes RESULT after a
    ''' successful calculation or when a recalled history entry contains strIDEqual, and CALCULATION
    ''' after edits, clears and memory recalls.
    ''' </summary>
    Public Property enStatusCalculationLine() As ENUM_STATUS_CALCULATIONLINE_TYP
        Get
            Return m_enStatusCalculationLine
        End Get
        Set(ByVal value As ENUM_STATUS_CALCULATIONLINE_TYP)
            m_enStatusCalculationLine = value
        End Set
    End Property

    ''' <summary>
    ''' Show is called only for a hidden form. BringToFront runs in both cases, so a form that is
    ''' visible but covered also comes forward.
    ''' </summary>
    Private Sub ShowMe()
        If Me.Visible = False Then Me.Show()
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' Calculates the current line. On success, the history entry and the displayed line become
    ''' expression + strIDEqual + result and may be spoken. On failure, the bare expression is still
    ''' stored, and the error text appears in the info box.
    ''' </summary>
    Private Sub OnCalculate()
        Dim intRetVal As Integer
        Dim strResult As String = ""
        Dim strSpeakString As String
        Try
            ' Clearing the old speech text and hiding the info box first means an earlier error
            ' message does not stay visible over a new, successful result.
            m_strSpeakString = ""
            InfoTextBox.Text = ""
            ManageInfoBoxVisible(False)

            Dim strCalculate As String
            Dim strCalculateCompare As String

            strCalculate = GetCalculatorLine()
            ' This keeps the line as it was before MakeCalculate trims it, for the comparison
            ' after the line has been rewritten.
            strCalculateCompare = strCalculate
            ' strCalculate is ByRef and comes back cut at the first strIDEqual. For example, a
            ' line holding "2*4", strIDEqual and "8" is recalculated as "2*4", so the old result
            ' is not appended a second time.
            MakeCalculate(strCalculate, strResult, intRetVal)
            ' intRetVal 0 means success. Any other value means strResult holds a message, which
            ' the else branch shows in InfoTextBox.
            If intRetVal = 0 Then
                objclsLineCalculator.SetListWithCalculationAndResultLast _
                                (strCalculate + objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual + strResult)
                SetCalculatorLine _
                             (strCalculate + objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual + strResult)
                LineCalculatorTextBox.Focus()
                enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.RESULT
                m_strResultLast = strResult
                boMakeLineCalculatorTextBoxSelection = True

                ' The setting value 0 speaks the whole verbalized line. Any other value speaks
                ' only the result text.
                If clsLineCalculator.structLineCalculatorSettings.intOnCalculationSpeakResultOnly = 0 Then
                    strSpeakString = objclsLineCalculator.Make_SpeakStringCaclulationLine(GetCalculatorLine(), False)
                Else
                    strSpeakString = strResult
                End If
                If strSpeakString.Length > 0 Then
                    m_strSpeakString = strSpeakString
                    strCalculate = GetCalculatorLine()
                    ' m_boLineCalculatorSpeakNextString is True only if the line read back now
                    ' equals the text read before calculating. Any change to the displayed line
                    ' makes it False.
                    If String.Compare(strCalculateCompare, strCalculate) = 0 Then
                        m_boLineCalculatorSpeakNextString = True
                    Else
                        m_boLineCalculatorSpeakNextString = False
                    End If
                    LineCalculatorSpeechOut(strSpeakString)
                End If
            Else
                ' The expression is stored even when it fails, so it can be recalled from history
                ' and corrected.
                objclsLineCalculator.SetListWithCalculationAndResultLast(strCalculate)
                ManageInfoBoxVisible(True)
                InfoTextBox.Text = strResult
                InfoTextBox.Focus()
            End If
        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' All three parameters are ByRef: the caller gets back the trimmed expression, the result or
    ''' message text, and the return code.
    ''' </summary>
    Private Sub MakeCalculate(ByRef strCalculate As String, ByRef strResult As String, ByRef intRetVal As Integer)
        Try
            Try
            ' The Length check matters because String.IndexOf with an empty string returns 0,
            ' which would cut the expression down to nothing.
            If objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual.Length > 0 Then
                Dim inTIndex As Integer
                inTIndex = strCalculate.IndexOf(objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual)
                ' Only the text before the first separator is kept. For example, "10/4",
                ' strIDEqual, "2.5" becomes "10/4".
                If inTIndex >= 0 Then strCalculate = strCalculate.Substring(0, inTIndex)
            End If
            Catch ex As Exception
                Exit Sub
            End Try
            ' The result text goes through Check_OutputCommaInPlaceOfPoint only on success, so a
            ' message returned in strResult is left untouched.
            intRetVal = objclsLineCalculator.Calculate(strCalculate, strResult)
            If intRetVal = 0 Then
                Check_OutputCommaInPlaceOfPoint(strResult)
            End If
        Catch ex As Exception
            ' Any exception is reported as return code 1, which sends OnCalculate into its error
            ' branch.
            intRetVal = 1
        End Try
    End Sub
    ''' <summary>
    ''' Resets the line to its initial status, refocuses it, and speaks the clear-line message from
    ''' the string table.
    ''' </summary>
    Private Sub OnClearCalculationLine()
        Try
            SetCalculationLineToStatusInit()
            LineCalculatorTextBox.Focus()
            boMakeLineCalculatorTextBoxSelection = True
            m_strSpeakString = objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageClearCalculatorLine
            LineCalculatorSpeechOut(objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageClearCalculatorLine)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Deletes the character left of the caret, like Backspace, and speaks that character followed
    ''' by the clear-character message.
    ''' </summary>
    Private Sub OnClearCharacterBackward()
        Dim intPosition As Integer
        Dim strText As String
        Dim strResult As String
        Dim strSpeakText As String

        Try
            intPosition = LineCalculatorTextBox.SelectionStart
            ' With the caret at position 0 there is nothing to the left to remove.
            If intPosition <= 0 Then Exit Sub


            strText = GetCalculatorLine()
            If strText.Length = 0 Then Exit Sub
            Try
            ' The character is read before Remove runs, because afterwards it is gone. For
            ' example, with "12+3" and the caret at 3, "+" is spoken and the line becomes "123".
            strSpeakText = strText.Substring(intPosition - 1, 1)

            strSpeakText = objclsLineCalculator.Make_SpeakStringCaclulationLine(strSpeakText, False)
            strSpeakText = strSpeakText + " " + objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageClearCharacter
            Catch ex As Exception
                ' If the character cannot be verbalized, nothing is spoken, but the deletion below
                ' still runs.
                strSpeakText = ""
            End Try
            If strSpeakText.Length > 0 Then
                m_strSpeakString = strSpeakText
                LineCalculatorSpeechOut(strSpeakText)
            End If

            strResult = strText.Remove(intPosition - 1, 1)
            ' Any edit turns the line back into a calculation, even if it showed a result before.
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            SetCalculatorLine(strResult)
            ' The caret is set after SetCalculatorLine, one place to the left. Repeated deletes
            ' therefore keep moving leftward from the same point.
            LineCalculatorTextBox.SelectionStart = intPosition - 1
            m_boLineCalculatorSpeakNextString = False
        Catch ex As Exception
        End Try
    End Sub


    'Speak calculator line with verbalized numbers 
    Private Sub OnSpeakCalulatorLineVerbalized()
        ' Reads the current line, verbalizes its numbers, and speaks it. The flag is set to 1
        ' before speaking so the speech is marked as a verbalized-line reading.
        Dim strCalculatorLine As String

        Try
            strCalculatorLine = GetCalculatorLine()
            strCalculatorLine = objclsLineCalculator.Make_SpeakStringCaclulationLine(strCalculatorLine, False)
            If strCalculatorLine.Length > 0 Then
                m_strSpeakString = strCalculatorLine
                m_intSpeakCalulatorLineVerbalizedFlag = 1
                LineCalculatorSpeechOut(strCalculatorLine)
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Empties the calculation history, then speaks the configured confirmation only if that
    ''' message text is not empty.
    ''' </summary>
    Private Sub OnClearListWithCalculationAndResult()
        Dim strSpakString As String

        Try
            objclsLineCalculator.ClearListWithCalculationAndResult()
            strSpakString = objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageClearListWithCalculationAndResult
            If strSpakString.Length > 0 Then
                m_strSpeakString = strSpakString
                LineCalculatorSpeechOut(strSpakString)
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Loads the newest history entry into the line as a calculation. The speech flag is cleared
    ''' while the line is replaced and set back to True at the end and in Catch, so a failure does
    ''' not leave speech muted.
    ''' </summary>
    Private Sub OnGetListWithCalculationAndResultLast()
        Dim strSpeakString As String
        Try
            m_boLineCalculatorSpeak = False
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            SetCalculatorLine _
                         (objclsLineCalculator.GetListWithCalculationAndResultLast)
            LineCalculatorTextBox.Focus()
            boMakeLineCalculatorTextBoxSelection = True
            If m_boLineCalculatorSpeak = True Then
                strSpeakString = objclsLineCalculator.Make_SpeakStringCaclulationLine(GetCalculatorLine(), False)
                If strSpeakString.Length > 0 Then
                    m_strSpeakString = strSpeakString
                    LineCalculatorSpeechOut(strSpeakString)
                End If
            End If
            m_boLineCalculatorSpeak = True
        Catch ex As Exception
            m_boLineCalculatorSpeak = True
        End Try
    End Sub

    Private Sub OnGetListWithCalculationAndResultNextSpeak()
        OnGetListWithCalculationAndResultNext(True)
    End Sub
    Private Sub OnGetListWithCalculationAndResultNextSpeakNot()
        OnGetListWithCalculationAndResultNext(False)
    End Sub
    ''' <summary>
    ''' Moves to the next history entry. With boSpeak False, speech is muted for this call only, and
    ''' the next-string flag is cleared as well.
    ''' </summary>
    Private Sub OnGetListWithCalculationAndResultNext(ByVal boSpeak As Boolean)
        Dim strSpeakString As String
        Try
            If boSpeak = False Then m_boLineCalculatorSpeak = False
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION

            Dim strTmp As String
            Dim inTIndex As Integer
            strTmp = objclsLineCalculator.GetListWithCalculationAndResultNext

            ' LastIndexOf finds the final separator, so the text after it is taken as the result.
            ' An entry without a separator, such as a stored failed calculation, keeps status
            ' CALCULATION and leaves m_strResultLast unchanged.
            inTIndex = strTmp.LastIndexOf(objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual)
            If inTIndex >= 0 Then
                ' Substring keeps the separator itself, which the next Replace removes. For
                ' example, "7*6", strIDEqual, " 42" becomes "42" once the spaces are stripped.
                m_strResultLast = strTmp.Substring(inTIndex)
                m_strResultLast = m_strResultLast.Replace(objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual, "")
                m_strResultLast = m_strResultLast.Replace(" ", "")
                enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.RESULT
            End If
            SetCalculatorLine(strTmp)
            LineCalculatorTextBox.Focus()
            boMakeLineCalculatorTextBoxSelection = True

            If m_boLineCalculatorSpeak = True Then
                strSpeakString = objclsLineCalculator.Make_SpeakStringCaclulationLine(GetCalculatorLine(), False)
                If strSpeakString.Length > 0 Then
                    m_strSpeakString = strSpeakString
                    LineCalculatorSpeechOut(strSpeakString)
                End If
            End If

            If boSpeak = False Then m_boLineCalculatorSpeakNextString = False
            ' The mute lasts only for this call. The flag is restored here and in Catch so later
            ' actions speak again.
            m_boLineCalculatorSpeak = True
        Catch ex As Exception
            m_boLineCalculatorSpeak = True
        End Try
    End Sub


    Private Sub OnGetListWithCalculationAndResultPreviousSpeak()
        OnGetListWithCalculationAndResultPrevious(True)
    End Sub
    Private Sub OnGetListWithCalculationAndResultPreviousSpeakNot()
        OnGetListWithCalculationAndResultPrevious(False)
    End Sub
    ''' <summary>
    ''' This mirrors the next-entry routine but steps backward through the history, with the same
    ''' result extraction and the same mute handling.
    ''' </summary>
    Private Sub OnGetListWithCalculationAndResultPrevious(ByVal boSpeak As Boolean)
        Dim strSpeakString As String
        Try
            If boSpeak = False Then m_boLineCalculatorSpeak = False
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            Dim strTmp As String
            Dim inTIndex As Integer
            strTmp = objclsLineCalculator.GetListWithCalculationAndResultPrevious
            inTIndex = strTmp.LastIndexOf(objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual)
            If inTIndex >= 0 Then
                m_strResultLast = strTmp.Substring(inTIndex)
                m_strResultLast = m_strResultLast.Replace(objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual, "")
                m_strResultLast = m_strResultLast.Replace(" ", "")
                enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.RESULT
            End If
            SetCalculatorLine(strTmp)
            LineCalculatorTextBox.Focus()
            boMakeLineCalculatorTextBoxSelection = True

            If m_boLineCalculatorSpeak = True Then
                strSpeakString = objclsLineCalculator.Make_SpeakStringCaclulationLine(GetCalculatorLine(), False)
                If strSpeakString.Length > 0 Then
                    m_strSpeakString = strSpeakString
                    LineCalculatorSpeechOut(strSpeakString)
                End If
            End If
            If boSpeak = False Then m_boLineCalculatorSpeakNextString = False
            m_boLineCalculatorSpeak = True
        Catch ex As Exception
            m_boLineCalculatorSpeak = True
        End Try
    End Sub

    ''' <summary>
    ''' Stores the whole current line as the newest memory entry, including any result part, then
    ''' speaks the insert confirmation if one is configured.
    ''' </summary>
    Private Sub OnSetMemoryListLast()
        Try
            objclsLineCalculator.SetMemoryListLast(GetCalculatorLine())
            If objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageInsertMemoryEntry.Length > 0 Then
                m_strSpeakString = objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageInsertMemoryEntry
                LineCalculatorSpeechOut(objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageInsertMemoryEntry)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The shortcut entry point always speaks the recalled memory line.
    ''' </summary>
    Private Sub SCOnGetMemoryListLast()
        OnGetMemoryListLast(True)
    End Sub
    ''' <summary>
    ''' Replaces the line with the newest memory entry and marks it as a calculation. boSpeak False
    ''' mutes the speech for this call only.
    ''' </summary>
    Private Sub OnGetMemoryListLast(ByVal boSpeak As Boolean)
        Dim strSpeakString As String
        Try
            If boSpeak = False Then m_boLineCalculatorSpeak = False
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            SetCalculatorLine(objclsLineCalculator.GetMemoryListLast())
            LineCalculatorTextBox.Focus()
            boMakeLineCalculatorTextBoxSelection = True
            If m_boLineCalculatorSpeak = True Then
                strSpeakString = objclsLineCalculator.Make_SpeakStringCaclulationLine(GetCalculatorLine(), False)

                If strSpeakString.Length > 0 Then
                    m_strSpeakString = strSpeakString
                    LineCalculatorSpeechOut(strSpeakString)
                End If
            End If
            m_boLineCalculatorSpeak = True
        Catch ex As Exception
            m_boLineCalculatorSpeak = True
        End Try
    End Sub
    Private Sub SCOnGetMemoryListLastAndInsert()
        ' The insertion point comes from intCursorPositionLineCalculatorTextBox, not from the
        ' current selection.
        OnGetMemoryListLastAndInsert(intCursorPositionLineCalculatorTextBox)
    End Sub
    ''' <summary>
    ''' The newest memory entry is inserted at intPosition instead of replacing the line. The raw
    ''' entry text is then spoken without verbalizing.
    ''' </summary>
    Private Sub OnGetMemoryListLastAndInsert(ByVal intPosition As Integer)
        Dim strSpeakString As String
        Try
            strSpeakString = objclsLineCalculator.GetMemoryListLast
            InsertInCalculationLine(strSpeakString, intPosition)
            If strSpeakString.Length > 0 Then
                m_strSpeakString = strSpeakString
                LineCalculatorSpeechOut(strSpeakString)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Speaks the newest memory entry without changing the calculator line or its status.
    ''' </summary>
    Private Sub OnSpeakMemoryListLast()
        Dim strSpeakString As String
        Try
            strSpeakString = objclsLineCalculator.GetMemoryListLast
            If strSpeakString.Length > 0 Then
                m_strSpeakString = strSpeakString
                LineCalculatorSpeechOut(strSpeakString)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Empties the memory list, then speaks the configured confirmation only if that text is not
    ''' empty.
    ''' </summary>
    Private Sub OnClearMemoryList()
        Dim strSpeakString As String
        Try
            objclsLineCalculator.ClearMemoryList()
            strSpeakString = objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageClearMemoryList
            If strSpeakString.Length > 0 Then
                m_strSpeakString = strSpeakString
                LineCalculatorSpeechOut(strSpeakString)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The entry is read with GetMemoryListLast before GetMemoryListLastAndClear runs, so the
    ''' spoken message can name it. If that read fails, strResult stays "" and the message is spoken
    ''' without the value.
    ''' </summary>
    Private Sub OnGetMemoryListLastAndClear()
        Dim strError As String
        Dim strResult As String
        Try
            strResult = ""
            Try
                strResult = objclsLineCalculator.GetMemoryListLast()
            Catch ex As Exception
            End Try
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            SetCalculatorLine(objclsLineCalculator.GetMemoryListLastAndClear())
            LineCalculatorTextBox.Focus()
            boMakeLineCalculatorTextBoxSelection = True
            ' The message is the last-entry text, the value and the set-and-cleared text, joined
            ' by single spaces.
            strError = objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageLastMemoryEntry + " " + _
                strResult + " " + objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageSetAndCleared
            If strError.Length > 0 Then
                m_strSpeakString = strError
                LineCalculatorSpeechOut(strError)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub OnGetMemoryListNextSpeak()
        OnGetMemoryListNext(True)
    End Sub
    Private Sub OnGetMemoryListNextSpeakNot()
        OnGetMemoryListNext(False)
    End Sub
    ''' <summary>
    ''' Steps forward through the memory list using the same mute pattern as history navigation. No
    ''' result is extracted, so the status is always CALCULATION.
    ''' </summary>
    Private Sub OnGetMemoryListNext(ByVal boSpeak As Boolean)
        Dim strSpeakString As String

        Try
            If boSpeak = False Then m_boLineCalculatorSpeak = False
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            SetCalculatorLine(objclsLineCalculator.GetMemoryListNext())
            LineCalculatorTextBox.Focus()
            boMakeLineCalculatorTextBoxSelection = True
            If m_boLineCalculatorSpeak = True Then
                strSpeakString = objclsLineCalculator.Make_SpeakStringCaclulationLine(GetCalculatorLine(), False)
                If strSpeakString.Length > 0 Then
                    m_strSpeakString = strSpeakString
                    LineCalculatorSpeechOut(strSpeakString)
                End If
            End If
            m_boLineCalculatorSpeak = True
        Catch ex As Exception
            m_boLineCalculatorSpeak = True
        End Try
    End Sub

    Private Sub OnGetMemoryListPreviousSpeak()
        OnGetMemoryListPrevious(True)
    End Sub
    Private Sub OnGetMemoryListPreviousSpeakNot()
        OnGetMemoryListPrevious(False)
    End Sub
    ''' <summary>
    ''' Steps backward through the memory list. Apart from the direction, it matches
    ''' OnGetMemoryListNext.
    ''' </summary>
    Private Sub OnGetMemoryListPrevious(ByVal boSpeak As Boolean)
        Dim strSpeakString As String
        Try
            If boSpeak = False Then m_boLineCalculatorSpeak = False
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            SetCalculatorLine(objclsLineCalculator.GetMemoryListPrevious)
            LineCalculatorTextBox.Focus()
            boMakeLineCalculatorTextBoxSelection = True
            If m_boLineCalculatorSpeak = True Then
                strSpeakString = objclsLineCalculator.Make_SpeakStringCaclulationLine(GetCalculatorLine(), False)
                If strSpeakString.Length > 0 Then
                    m_strSpeakString = strSpeakString
                    LineCalculatorSpeechOut(strSpeakString)
                End If
            End If
            m_boLineCalculatorSpeak = True
        Catch ex As Exception
            m_boLineCalculatorSpeak = True
        End Try
    End Sub

    ''' <summary>
    ''' The label and text box are switched together. Disabling them while hidden also keeps Tab and
    ''' focus from landing on an invisible info box.
    ''' </summary>
    Private Sub ManageInfoBoxVisible(ByVal boVisible As Boolean)
        Try
            With Me.InfoLabel
                .Visible = boVisible
                .Enabled = boVisible
            End With

            With Me.InfoTextBox
                .Visible = boVisible
                .Enabled = boVisible
            End With
        Catch ex As Exception

        End Try
    End Sub


End Class
