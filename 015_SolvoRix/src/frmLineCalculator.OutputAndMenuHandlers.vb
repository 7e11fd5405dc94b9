' Filters and rewrites the screen reader's speech and Braille output for the calculator line,
' reacts to edits of that line, keeps focus on it, and routes menu commands to calculator
' operations. Several flags tie these handlers together: m_strSpeakString and
' m_boLineCalculatorSpeakNextString decide which speech events are silenced after the program
' speaks a message, and the two verbalized and insert flags step from 1 to 2 to 0 across
' successive speech events. Selection requests are not applied where they are raised. Handlers set
' boMakeLineCalculatorTextBoxSelection and the timer tick applies them. Every menu handler
' swallows exceptions and forwards to one calculator method.
Imports System.Threading
Imports System.Text
Imports TR = System.Text.RegularExpressions
Imports Pronto
Partial Public Class frmLineCalculator
    Inherits System.Windows.Forms.Form

#Region " declaration"


#End Region

    ''' <summary>
    ''' Silences an event by emptying both ByRef strings, or replaces content with spoken text,
    ''' before the reader outputs it. The checks run in a fixed order and the first one that exits
    ''' wins. A return that leaves content untouched lets the text through unchanged. Any exception
    ''' is swallowed, so changes made before it still apply.
    ''' </summary>
    Private Sub FormReader_ON_SpeechOut(ByVal C As FormReader.clsControl, ByRef content As String, ByRef label As String, ByRef ContentSpeechControl As ParserControl) Handles m_FormReader.ON_SpeechOut
        Dim strSpeak As String
        Try

            ' This exit comes before the flag resets, so a flag left at 2 stays there until an
            ' event arrives while verbosity is not None.
            If ContentSpeechControl.verbosity = enVerbosity.None Then
                Exit Sub
            End If

            ' This check runs first, so the event after a matched line is silenced even when
            ' speech is otherwise on.
            If m_intSpeakCalulatorLineVerbalizedFlag = 2 Then
                m_intSpeakCalulatorLineVerbalizedFlag = 0
                content = ""
                label = ""
                Exit Sub
            End If

            ' Only one flag is reset per event. If both flags are 2, the first check consumes one
            ' event and this check silences the next one, so two events in a row are dropped.
            If m_intSpeakInsertReplaceVarInCalculatorLineFlag = 2 Then
                m_intSpeakInsertReplaceVarInCalculatorLineFlag = 0
                content = ""
                label = ""
                Exit Sub
            End If

            ' Focus announcements only get the application name in front. The suppression rules
            ' below never apply to them.
            If FormReader.IsFocusedElementMessage = True Then
                ' Exiting here skips the m_strSpeakString comparison, so a focus message never
                ' uses up the pending silence or the echo match.
                content = objclsLineCalculator.str.strApplicationLineCalculator + " " + content
                Exit Sub
            End If

            ' content and label are joined with no separator. For example, content "5" and label
            ' "x" give "5x", and that joined text is what gets compared with m_strSpeakString and
            ' the calculator line.
            strSpeak = ""
            If content IsNot Nothing Then
                strSpeak = content
            End If
            If label IsNot Nothing Then
                strSpeak += label
            End If

            ' Only the first event whose text differs from m_strSpeakString is silenced. Setting
            ' the flag lets later ones through.
            If m_boLineCalculatorSpeakNextString = False Then
                If String.Compare(m_strSpeakString, strSpeak) <> 0 Then
                    m_boLineCalculatorSpeakNextString = True
                    content = ""
                    label = ""
                    Exit Sub
                End If
            End If

            ' With the speak switch off, every event that reaches this point is silenced,
            ' including focus-free events for other controls.
            If m_boLineCalculatorSpeak = False Then
                content = ""
                label = ""
                Exit Sub
            End If

            ' The control is matched by its Left:Top position, not by reference, so any control at
            ' the same spot is treated as the calculator line.
            If C.C.Left.ToString + ":" + C.C.Top.ToString = LineCalculatorTextBox.Left.ToString + ":" + LineCalculatorTextBox.Top.ToString Then
                ' The echo of our own message is dropped from the comparison string. The armed
                ' flags move to 2, so the next event is silenced.
                If String.Compare(m_strSpeakString, strSpeak) = 0 Then
                    ' A flag still at 0 stays at 0. Only a flag at 1 moves to 2 on this echo.
                    If m_intSpeakCalulatorLineVerbalizedFlag = 1 Then
                        m_intSpeakCalulatorLineVerbalizedFlag = 2
                    End If
                    If m_intSpeakInsertReplaceVarInCalculatorLineFlag = 1 Then
                        m_intSpeakInsertReplaceVarInCalculatorLineFlag = 2
                    End If
                    ' Clearing the stored text stops a later event with the same wording from
                    ' being taken for another echo.
                    m_strSpeakString = ""
                Else
                    ' Only the whole line or a single typed character is turned into words. Any
                    ' other text is spoken unchanged.
                    If String.Compare(strSpeak, GetCalculatorLine) = 0 Then
                        ' The whole line goes through the converter, and the label is cleared so
                        ' it is not spoken after the converted line.
                        content = objclsLineCalculator.Make_SpeakStringCaclulationLine(strSpeak, False)
                        label = ""
                    Else
                        ' For example, a one-character text is converted on its own. A
                        ' two-character fragment that is not the whole line is spoken as it
                        ' stands.
                        If strSpeak.Length = 1 Then
                            content = objclsLineCalculator.Make_SpeakStringCaclulationLine(strSpeak, False)
                            label = ""
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The line's control is found here by reference, whereas the speech handler compares screen
    ''' position.
    ''' </summary>
    Private Sub FormReader_ON_BrailleOut(ByVal C As FormReader.clsControl, ByRef S As String, ByRef A As String) Handles m_FormReader.ON_BrailleOut
        Try
            ' Clears only the extra part A for the calculator line. The line text S still goes to
            ' Braille.
            If C.C Is LineCalculatorTextBox Then
                A = ""
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same calculation as the execute-calculation menu item. Any failure is discarded.
    ''' </summary>
    Private Sub CalculateButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            OnCalculate()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as the clear-calculation-line menu item.
    ''' </summary>
    Private Sub ClearButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            OnClearCalculationLine()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Holds no logic itself. All edit handling is in OnLineCalculatorTextBox_TextChanged.
    ''' </summary>
    Private Sub LineCalculatorTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LineCalculatorTextBox.TextChanged
        OnLineCalculatorTextBox_TextChanged()
    End Sub

    ''' <summary>
    ''' Runs on every text change of the calculator line. The steps are: reject forbidden
    ''' characters; stop if the program itself is changing the text; on the first user key, drop the
    ''' starting placeholder; and in RESULT state, decide from what the user typed whether to start
    ''' a new calculation or continue from the shown result. Status changes go to
    ''' enStatusCalculationLine. Caret placement is left to the timer through
    ''' boMakeLineCalculatorTextBoxSelection and intStartPositionLineCalculatorTextBoxSelection.
    ''' </summary>
    Private Sub OnLineCalculatorTextBox_TextChanged()
        Dim strReturn As String
        Dim strErrMsg As String
        Dim intLeftMark As Integer
        Dim strMark As String
        Dim strLineEndWithoutBlanks As String
        Dim intPosEqual As Integer
        Dim strLineEnd As String
        Dim intPos As Integer
        Dim i As Integer

        Try
            ' Starts empty because CeckNotAllowedChars fills it with the detail that follows the
            ' spoken prefix.
            strErrMsg = ""

            'check input 
            strReturn = GetCalculatorLine()
            ' This check runs before the boChangeCalculatorLineByProgramm test, so text set by the
            ' program is checked too. On a hit, the message is spoken and the selection is put at
            ' intLeftMark.
            If objclsLineCalculator.CeckNotAllowedChars(strReturn, strErrMsg, intLeftMark) = 1 Then
                ' Writes strReturn back into the line as it stands after the character check.
                SetCalculatorLine(strReturn)
                strErrMsg = objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageNotAllowedChar + " " + strErrMsg
                ' The message is stored before LineCalculatorSpeechOut, so when the reader echoes
                ' it at the line's position, ON_SpeechOut matches it as our own text.
                m_strSpeakString = strErrMsg
                LineCalculatorSpeechOut(strErrMsg)
                intStartPositionLineCalculatorTextBoxSelection = intLeftMark
                boMakeLineCalculatorTextBoxSelection = True
                ' With this False, ON_SpeechOut silences the first following event whose text
                ' differs from the message, for example the announcement of the changed line, so
                ' the error message is not talked over.
                m_boLineCalculatorSpeakNextString = False
                m_strSpeakString = strErrMsg
                Exit Sub
            End If

            ''for this moment do nothing
            If boChangeCalculatorLineByProgramm = True Then
                ' Edits made by the program stop here, so they never change the status or strip
                ' the placeholder.
                Exit Sub
            End If

            ' INIT holds only until the first user edit. From then on the status is CALCULATION
            ' until a result is shown.
            If enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.INIT Then
                ''user starts with input
                enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                strReturn = GetCalculatorLine()
                ' Only the first placeholder zero is removed. The user's first key replaces it
                ' instead of being added to it.
                intPos = strReturn.IndexOf(objclsLineCalculator.strResultZero)
                ' If the placeholder is missing, the text is left as typed, but the status still
                ' moves to CALCULATION.
                If intPos >= 0 Then
                    strReturn = strReturn.Remove(intPos, objclsLineCalculator.strResultZero.Length)
                    SetCalculatorLine(strReturn)
                    boMakeLineCalculatorTextBoxSelection = True
                End If
            End If


            '------------------------------
            'Result: User changes the result
            If enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.RESULT Then

                ''get result in calculator line, when exists
                intPosEqual = GetCalculatorLine().LastIndexOf(objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual)

                ' LastIndexOf is used, so with several equal markers only the text after the last
                ' one counts as the result. Without any marker the line drops back to CALCULATION
                ' unchanged.
                If intPosEqual < 0 Then
                    'problem user block the result mode
                    enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                    Exit Sub
                End If

                ' Empty means no character before the caret was found. The caret-restore steps
                ' below then do nothing.
                strMark = ""
                ' Reset so that a mark position from an earlier edit is not applied to this one.
                intStartPositionLineCalculatorTextBoxSelection = -1

                Try
                    ' The caret position comes after the user's keystroke, so the character before
                    ' it is usually the one just typed.
                    intPos = LineCalculatorTextBox.SelectionStart
                    ' strMark is the character just before the caret. With the caret at 0,
                    ' Substring throws, the error is caught, and strMark stays empty.
                    strMark = GetCalculatorLine().Substring(intPos - 1, 1)
                Catch ex As Exception
                End Try

                ' Everything after the equal marker, meaning the old result together with whatever
                ' the user typed around it.
                strLineEnd = GetCalculatorLine().Substring(intPosEqual + objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual.Length)
                strLineEndWithoutBlanks = strLineEnd

                ''delete all leading blanks
                Try
                    ' Keeps the result text without its leading blanks. The non-digit branches
                    ' below continue the calculation from this text.
                    While strLineEndWithoutBlanks.StartsWith(" ")
                        strLineEndWithoutBlanks = strLineEndWithoutBlanks.Remove(0, " ".Length)
                    End While
                Catch ex As Exception
                End Try

                ' The comparisons below use a copy with every blank removed.
                ' strLineEndWithoutBlanks keeps its inner blanks for writing back.
                strLineEnd = strLineEnd.Replace(" ", "")
                ' This changes the stored result itself, so later comparisons are also free of
                ' blanks.
                m_strResultLast = m_strResultLast.Replace(" ", "")

                ''original result you can't change
                If strLineEnd.Length < m_strResultLast.Length Then
                    ' A shorter tail means part of the result was deleted. The status changes but
                    ' the text is left as the user edited it.
                    enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                    Exit Sub
                End If
                ''deeds with empty string are easy not to allow
                If m_strResultLast.Length = 0 Then
                    ' With no stored result there is nothing to compare against, so the edit is
                    ' treated as a plain calculation.
                    enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                    Exit Sub
                End If
                ' Equal after blank removal means only spacing changed, so the line stays in
                ' result mode.
                If String.Compare(strLineEnd, m_strResultLast) = 0 Then
                    Exit Sub
                End If

                'problem the char is inserted not at the beginning of result 
                intPos = strLineEnd.IndexOf(m_strResultLast)
                ' The result is still whole, so removing it leaves only the typed characters. For
                ' example, with result "12", typing "5" before or after it gives "512" or "125",
                ' which reduces to "5", a digit, so the line becomes "5". Typing "+" after it
                ' instead leaves "+", and the line becomes "12+".
                If intPos >= 0 Then
                    strLineEnd = strLineEnd.Remove(intPos, m_strResultLast.Length)
                    If strLineEnd.Length = 0 Then
                        Exit Sub
                    End If
                    ' Char.IsNumber is true for any Unicode numeric character, not just 0 to 9. A
                    ' leading digit starts a new calculation, so the typed text replaces the whole
                    ' line: "57" becomes "7".
                    If Char.IsNumber(strLineEnd(0)) Then
                        ''input is first char of the result: fine
                        enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                        SetCalculatorLine(strLineEnd)
                        boMakeLineCalculatorTextBoxSelection = True
                    Else
                        ''Problem the first char of result was changed 
                        enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                        SetCalculatorLine(strLineEndWithoutBlanks)
                        boMakeLineCalculatorTextBoxSelection = True
                        ' This puts the caret back after the typed character. For example, with
                        ' line "12+" and strMark "+", LastIndexOf gives 2 and the selection start
                        ' becomes 3, at the end.
                        If strMark.Length > 0 Then
                            intPos = strLineEndWithoutBlanks.LastIndexOf(strMark)
                            If intPos >= 0 Then
                                intStartPositionLineCalculatorTextBoxSelection = intPos + 1
                            End If
                        End If
                    End If
                    ' This exit keeps the character-by-character pass below only for results that
                    ' the typed text split apart.
                    Exit Sub
                End If

                'increase the result 
                For i = 0 To m_strResultLast.Length - 1
                    ' The result was split by a character typed inside it. Each result character
                    ' removes its first match, so with result "12" and text "152", removing "1"
                    ' gives "52" and removing "2" leaves "5". A typed character that equals a
                    ' result digit can be removed in place of that digit.
                    intPos = strLineEnd.IndexOf(m_strResultLast.Substring(i, 1))
                    If intPos >= 0 Then
                        strLineEnd = strLineEnd.Remove(intPos, 1)
                    End If
                Next
                ' Nothing is left when only characters of the result remained. The line is then
                ' kept as it is, in RESULT state.
                If strLineEnd.Length = 0 Then
                    Exit Sub
                End If
                ' Same choice as in the contiguous case: a leading digit replaces the line, and
                ' anything else continues from the result with its leading blanks removed.
                If Char.IsNumber(strLineEnd(0)) Then
                    ''input is first char of the result: fine
                    enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                    SetCalculatorLine(strLineEnd)
                    boMakeLineCalculatorTextBoxSelection = True
                Else
                    ''Problem the first char of result was changed 
                    enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                    SetCalculatorLine(strLineEndWithoutBlanks)
                    boMakeLineCalculatorTextBoxSelection = True
                    If strMark.Length > 0 Then
                        intPos = strLineEndWithoutBlanks.LastIndexOf(strMark)
                        If intPos >= 0 Then
                            intStartPositionLineCalculatorTextBoxSelection = intPos + 1
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any failure ends the handler. Status and line changes made before it are kept.
            strErrMsg = "UNKNOWN"
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set even when no mark position is pending. The timer then handles selection with
    ''' whatever start position is currently stored.
    ''' </summary>
    Private Sub LineCalculatorTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles LineCalculatorTextBox.GotFocus
        Try

            ' The selection is not set here. The timer applies it on its next tick.
            boMakeLineCalculatorTextBoxSelection = True

        Catch ex As Exception
        End Try
    End Sub

    Private Sub LineCalculatorTextBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles LineCalculatorTextBox.LostFocus
        ' Stores the caret while the line still has focus. The memory-insert menu command reads it
        ' after focus has moved to the menu.
        intCursorPositionLineCalculatorTextBox = LineCalculatorTextBox.SelectionStart
    End Sub

    Private Sub OnMyDeactivate(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Stopping the timer keeps the tick from pulling focus back into this form while another
        ' window is active.
        LineCalculatorTimer.Enabled = False
    End Sub

    Private Sub frmLineCalculator_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Focus is taken here, and the timer then takes it back each tick for as long as the form
        ' stays active.
        LineCalculatorTextBox.Focus()
        ' Restarts the polling that applies selections and takes focus back. OnMyDeactivate turns
        ' it off again.
        LineCalculatorTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Polls rather than acting at once, so selection and focus are set after the event that
    ''' requested them has finished.
    ''' </summary>
    Private Sub LineCalculatorTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LineCalculatorTimer.Tick
        Try

            If boMakeLineCalculatorTextBoxSelection = True Then
                ' The flag is cleared before the call. A new request made during the call is then
                ' handled on the next tick, and a failing call is not repeated every tick.
                boMakeLineCalculatorTextBoxSelection = False
                OnMakeLineCalculatorTextBoxGotFocus()
            End If

            ' Focus is only taken back while InfoTextBox is hidden, so shown information can still
            ' be read.
            If (Not InfoTextBox.Visible AndAlso Not LineCalculatorTextBox.Focused) Then
                ' Taken on every tick, so a click elsewhere in the form loses focus again by the
                ' next tick unless InfoTextBox is visible.
                LineCalculatorTextBox.Focus()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The handler names do not match the menu items. The Handles clause shows which item each one
    ''' serves: here MI_power inserts POW. The handlers that follow work the same way, each passing
    ''' its own enum value.
    ''' </summary>
    Private Sub MenuItem60_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_power.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.POW)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem59_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_square_root.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.SQRT)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem61_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_logarithm.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.LN)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem62_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_Base10_logarithm.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.LOG)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem47_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_plus.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.PLUS)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem63_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_modulo.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.MODULO)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem48_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_minus.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem49_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_multiplication.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.MULT)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem50_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_division.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.DIV)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The degree and radians sine items map to SIN and SINR. The cosine and tangent groups below
    ''' follow the same pairing.
    ''' </summary>
    Private Sub MenuItem65_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_sine_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.SIN)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem66_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_sine_radians.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.SINR)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem67_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_sine_hyperbolic_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.SINH)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem68_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_sine_arcus_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.ASIN)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem70_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_cosine_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.COS)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem71_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_cosine_radians.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.COSR)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem72_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_cosine_hyperbolic_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.COSH)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem73_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_cosine_arcus_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.ACOS)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem75_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_tangent_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.TAN)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem76_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_tangent_radians.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.TANR)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem77_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_tangent_hyperbolic_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.TANH)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem78_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_tangent_arcus_degree.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.ATAN)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem80_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_pi.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.PI_CONST)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem81_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_Euler.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.EULER_CONST)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' MI_InsertX, MI_InsertY and MI_InsertZ pass REPLACE_VAR1, REPLACE_VAR2 and REPLACE_VAR3 in
    ''' that order.
    ''' </summary>
    Private Sub MenuItem23_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertX.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR1)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem41_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertY.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR2)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem42_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_InsertZ.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR3)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem82_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_bracket_open.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_OPEN)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem83_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_bracket_close.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_CLOSE)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem58_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_percent.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.PERCENT)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_exp.Click
        Try
            InsertMathOperation(clsLineCalculator.ENUM_MATHOPERATION_TYP.EXP)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shares OnClearCalculationLine with ClearButton_Click, so both clear the line the same way.
    ''' </summary>
    Private Sub MenuItem4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_clear_calculation_line.Click
        Try
            OnClearCalculationLine()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_clear_character_backward.Click
        Try
            OnClearCharacterBackward()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The list navigation items for next, previous and last call separate methods, one per
    ''' direction.
    ''' </summary>
    Private Sub MenuItem8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_calculator_line_list_next.Click
        Try
            OnGetListWithCalculationAndResultNextSpeak()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_calculator_line_list_previous.Click
        Try
            OnGetListWithCalculationAndResultPreviousSpeak()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_calculator_line_list_last.Click
        Try
            OnGetListWithCalculationAndResultLast()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem27_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_list_next.Click
        Try
            ' The three memory-list navigation items all pass True.
            OnGetMemoryListNext(True)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem29_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_list_previous.Click
        Try
            OnGetMemoryListPrevious(True)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem30_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_list_last.Click
        Try
            OnGetMemoryListLast(True)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem34_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_last_insert.Click
        Try
            ' Uses the caret saved at LostFocus, because the menu has focus at this point.
            OnGetMemoryListLastAndInsert(intCursorPositionLineCalculatorTextBox)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Calls OnSetMemoryListLast, while memory plus and memory minus below call their own methods.
    ''' </summary>
    Private Sub MenuItem35_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_add.Click
        Try
            OnSetMemoryListLast()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem36_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_plus.Click
        Try
            OnAddToMemory()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem37_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_minus.Click
        Try
            OnSubFromMemory()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Triggers verbalized speech of the line. ON_SpeechOut uses its verbalized flag to silence the
    ''' event that follows the matching echo.
    ''' </summary>
    Private Sub MenuItem39_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_speakcalculationlineverbalized.Click
        Try
            OnSpeakCalulatorLineVerbalized()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem40_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_settings.Click
        Try
            OnSettings()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Calls the same OnCalculate as CalculateButton_Click.
    ''' </summary>
    Private Sub MenuItem85_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_execute_calculation.Click
        Try
            OnCalculate()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem14_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_last_and_clear.Click
        Try
            OnGetMemoryListLastAndClear()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem13_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_memory_list_clear.Click
        Try
            OnClearMemoryList()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the list of calculations and results. The memory list is cleared by its own menu item
    ''' above.
    ''' </summary>
    Private Sub MenuItem12_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_calculator_line_list_clear.Click
        Try
            OnClearListWithCalculationAndResult()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuItem15_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_speak_memory_list_last.Click
        Try
            OnSpeakMemoryListLast()
        Catch ex As Exception
        End Try
    End Sub

End Class
