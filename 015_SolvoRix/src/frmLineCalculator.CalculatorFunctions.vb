' Implements the calculator line actions of the form: unit conversion, inserting operators and
' replace variables into the line textbox, adding the line's value to or subtracting it from
' memory, copying the last result, and changing settings. Every change to the line goes through
' SetCalculatorLine, and every spoken message goes through LineCalculatorSpeechOut. The methods
' share the enStatusCalculationLine state. INIT means the line only shows the zero placeholder,
' CALCULATION means the user is building an expression, and RESULT means the line holds a computed
' value. Failures from the calculator object are written to InfoTextBox, and each method swallows
' its own exceptions.
Option Strict Off
Option Explicit On

Imports Pronto
Imports Pronto.Tools

Partial Public Class frmLineCalculator
    Inherits System.Windows.Forms.Form

#Region "Misc"

    ' for handling of line calculator

    ' position of cursor in LineCalculatorTextbox

    ' text for speak output of line calculator

    ' flag for insert replace var in line calculator - line (.flag = 1 for insert replace var)

    ' for making a selection in line calculator textbox

    ' flag on init calculator textbox if change calculator line by programm

    ' String of Result Last

    ' STATUS of CALCULATIONLINE
    Public Enum ENUM_STATUS_CALCULATIONLINE_TYP
        ''' <summary>
        ''' Set by SetCalculationLineToStatusInit; the next insert clears the zero placeholder
        ''' instead of appending to it.
        ''' </summary>
        INIT = 0
        ''' <summary>
        ''' Set whenever text is inserted into or replaced in the line.
        ''' </summary>
        CALCULATION = 1
        ''' <summary>
        ''' Set after a successful conversion; InsertMathOperation restores it after inserting an
        ''' operator.
        ''' </summary>
        RESULT = 2
        LAST = 3
    End Enum

#End Region

#Region "Controls"

#End Region

#Region "Calculator Functionality"

    ''' <summary>
    ''' Converts the part of the line after the first equal marker, so "2*3=6" converts "6". Because
    ''' Substring skips exactly one character past the match, the marker is treated as one character
    ''' long. Both the original line and the conversion go into the calculation history. On success
    ''' the line becomes the converted value and is spoken; on failure the line is kept and the
    ''' error text is shown.
    ''' </summary>
    Private Sub OnConversion(ByVal enMathConversion As clsLineCalculator.ENUM_MATHCONVERSION_TYP)
        Try
            Dim intError As Integer
            Dim strTextConverted As String
            Dim strConversion As String = ""
            InfoTextBox.Text = ""
            ManageInfoBoxVisible(False)
            Dim strCalculationandLast As String
            strCalculationandLast = GetCalculatorLine()
            strTextConverted = strCalculationandLast
            Try
                ' Guarded by length because IndexOf with an empty marker returns 0 and would drop
                ' the first character.
                If objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual.Length > 0 Then
                    Dim intEqualIndex As Integer = strTextConverted.IndexOf(objclsLineCalculator.Get_LineCalculator_Strings.strIDEqual)
                    If intEqualIndex >= 0 Then
                        strTextConverted = strTextConverted.Substring(intEqualIndex + 1)
                    End If
                End If
            Catch ex As Exception
            End Try

            ' A line ending in the marker, such as "5=", leaves nothing to convert: the full line
            ' is still recorded and the textbox is cleared.
            If strTextConverted.Length = 0 Then
                If strCalculationandLast.Length > 0 Then
                    objclsLineCalculator.SetListWithCalculationAndResultLast(strCalculationandLast)
                End If
                SetCalculatorLine(strTextConverted)
            Else
                ' A nonzero return means strConversion holds the error message instead of a
                ' converted value.
                intError = objclsLineCalculator.MakeConversion(enMathConversion, strTextConverted, strConversion)
                If intError = 0 Then
                    Check_OutputCommaInPlaceOfPoint(strConversion)
                    ' Order matters: the original line is recorded before its result, so the
                    ' history reads calculation then result.
                    objclsLineCalculator.SetListWithCalculationAndResultLast(strCalculationandLast)
                    objclsLineCalculator.SetListWithCalculationAndResultLast(strConversion)
                    SetCalculatorLine(strConversion)
                    LineCalculatorTextBox.Focus()
                    enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.RESULT
                    ' Kept with points or commas as displayed; OnCopyResultIntoClipboard copies
                    ' this value.
                    Me.m_strResultLast = strConversion
                    boMakeLineCalculatorTextBoxSelection = True
                    Dim strSpeakString As String = strConversion
                    If strSpeakString.Length > 0 Then
                        Me.m_strSpeakString = strSpeakString
                        Me.LineCalculatorSpeechOut(strSpeakString)
                    End If
                Else
                    objclsLineCalculator.SetListWithCalculationAndResultLast(strCalculationandLast)
                    ManageInfoBoxVisible(True)
                    InfoTextBox.Text = strConversion
                    InfoTextBox.Focus()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Captures the status before inserting, because InsertInCalculationLine always ends in
    ''' CALCULATION. If the line held a result, the status is put back to RESULT and the
    ''' text-changed handling is run directly, so the operator continues the previous result.
    ''' </summary>
    Private Sub InsertMathOperation(ByVal enOperator As clsLineCalculator.ENUM_MATHOPERATION_TYP)

        Try
            Dim currentstatus As ENUM_STATUS_CALCULATIONLINE_TYP
            currentstatus = enStatusCalculationLine
            ' The operator text is looked up in the operand collection by the enum value.
            InsertInCalculationLine(Me.objclsLineCalculator.objclsCollectionOperands.Item(enOperator), intCursorPositionLineCalculatorTextBox)
            ' only for contains result (last calculation) the last calculation also before adding math operator
            If currentstatus = ENUM_STATUS_CALCULATIONLINE_TYP.RESULT Then
                enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.RESULT
                Me.OnLineCalculatorTextBox_TextChanged()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts text at the caret, or at intPosition when the textbox is not focused, and moves the
    ''' caret after the inserted text. Example: line "12+3", caret at 2, insert "*" gives "12" + "*"
    ''' + "+3" = "12*+3", with the caret at 2 + 1 = 3.
    ''' </summary>
    Private Sub InsertInCalculationLine(ByVal strTextInsert As String, ByVal intPosition As Integer)
        ' make insert of math operation or string in textbox 'CalculationLine' in current position of cursor
        Try
            Dim intNewCursorPosition As Integer = 0
            ' In INIT the zero placeholder is cleared first, so the insert replaces "0" and then
            ' takes the empty-line branch below.
            If enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.INIT Then
                SetCalculatorLine("")
            End If
            Dim strNewCalculationLine As String
            ' The live caret wins over the passed position whenever the textbox has focus.
            If LineCalculatorTextBox.Focused Then
                intPosition = LineCalculatorTextBox.SelectionStart
            End If
            ' At or before the start of an empty line, the line becomes just the inserted text and
            ' the caret goes to its end.
            If intPosition <= 0 Then
                If GetCalculatorLine.Length = 0 Then
                    enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
                    SetCalculatorLine(strTextInsert)
                    LineCalculatorTextBox.Focus()
                    LineCalculatorTextBox.Select(strTextInsert.Length, 0)
                    Exit Sub
                End If
                intPosition = 0
            End If

            ' A position at or past the last character appends. Example: "12+3" with position 4
            ' becomes "12+3*", and the caret target is 0 + 6, one past the new length.
            If intPosition > GetCalculatorLine.Length - 1 Then
                intPosition = 0
                strNewCalculationLine = GetCalculatorLine() + strTextInsert
                intNewCursorPosition = strNewCalculationLine.Length + 1
            Else
                ' At position 0 the text is prepended and the caret lands right after it.
                If intPosition = 0 Then
                    intNewCursorPosition = strTextInsert.Length
                    strNewCalculationLine = strTextInsert + GetCalculatorLine()
                Else
                    intNewCursorPosition = strTextInsert.Length
                    strNewCalculationLine = GetCalculatorLine.Substring(0, intPosition) + strTextInsert + LineCalculatorTextBox.Text.Substring(intPosition)
                End If
            End If
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            SetCalculatorLine(strNewCalculationLine)
            LineCalculatorTextBox.Focus()
            LineCalculatorTextBox.Select(intPosition + intNewCursorPosition, 0)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resets the line after memory operations; the placeholder text comes from strResultZero.
    ''' </summary>
    Private Sub SetCalculationLineToStatusInit()
        ' set settings into calculationline if status is init to init values
        ' means set calculationline to '0'
        Try
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.INIT
            SetCalculatorLine(objclsLineCalculator.strResultZero)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Puts the caret at a stored start position if one was set and lies inside the text; otherwise
    ''' it goes to the end. A stored value of -1 means none.
    ''' </summary>
    Private Sub OnMakeLineCalculatorTextBoxGotFocus()
        Try
            If intStartPositionLineCalculatorTextBoxSelection < 0 Then
                LineCalculatorTextBox.Select(GetCalculatorLine.Length, 0)
            Else
                ' A stored position equal to or past the text length falls back to the end of the
                ' line.
                If GetCalculatorLine.Length > intStartPositionLineCalculatorTextBoxSelection Then
                    LineCalculatorTextBox.Select(intStartPositionLineCalculatorTextBoxSelection, 0)
                Else
                    LineCalculatorTextBox.Select(GetCalculatorLine.Length, 0)
                End If
            End If
        Catch ex As Exception
            Try
            Catch ex2 As Exception
                LineCalculatorTextBox.Select(GetCalculatorLine.Length, 0)
            End Try
        End Try
        ' Reset after every focus, so a stored position applies to a single focus only.
        intStartPositionLineCalculatorTextBoxSelection = -1
    End Sub

    ''' <summary>
    ''' Evaluates the line first, then evaluates memory + "(" + value + ")" with the same
    ''' calculator. Example: memory "10" and line "2*3" give "6", then "10+(6)" gives "16", which is
    ''' stored. The brackets keep a negative value valid, as in "10+(-4)". Empty memory is treated
    ''' as strResultZero.
    ''' </summary>
    Private Sub OnAddToMemory()
        Try
            Dim intError As Integer
            Dim strResult As String
            Dim strMemoryAndOperatorAndResult As String
            Dim strSpeech As String
            Dim strLastResult As String = ""
            Dim strText As String = GetCalculatorLine()
            MakeCalculate(strText, strLastResult, intError)
            ' If the line itself fails, memory is left unchanged and the line and its error text
            ' are shown.
            If intError <> 0 Then
                ' error
                ManageInfoBoxVisible(True)
                InfoTextBox.Text = strText & " " & strLastResult

                InfoTextBox.Focus()
                Exit Sub
            End If
            strText = objclsLineCalculator.GetMemoryListLast()
            If strText.Length = 0 Then
                strText = objclsLineCalculator.strResultZero
            End If
            strMemoryAndOperatorAndResult = strText & objclsLineCalculator.Get_LineCalculator_Strings.strIDPlus & objclsLineCalculator.Get_LineCalculator_Strings.strIDBracketOpen & strLastResult & objclsLineCalculator.Get_LineCalculator_Strings.strIDBracketClose
            strResult = ""
            MakeCalculate(strMemoryAndOperatorAndResult, strResult, intError)
            ' Only a successful sum replaces memory. The spoken message uses the line's value, not
            ' the new memory total, and the line then returns to the zero placeholder.
            If intError = 0 Then
                objclsLineCalculator.SetMemoryListLast(strResult)
                strSpeech = strLastResult & " " & objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageMemoryPlus
                m_strSpeakString = strSpeech
                Me.LineCalculatorSpeechOut(strSpeech)
                SetCalculationLineToStatusInit()
            Else
                ManageInfoBoxVisible(True)
                InfoTextBox.Text = strMemoryAndOperatorAndResult & " " & strResult
                InfoTextBox.Focus()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors OnAddToMemory with minus, so memory "10" and line "6" evaluate "10-(6)" to "4".
    ''' strText is reused for the built expression, so a failure in the second step shows that
    ''' expression.
    ''' </summary>
    Private Sub OnSubFromMemory()
        Try
            Dim intError As Integer
            Dim strResult As String = ""
            Dim strSpeech As String
            Dim strLastResult As String = ""
            Dim strText As String = GetCalculatorLine()
            MakeCalculate(strText, strLastResult, intError)

            If intError <> 0 Then
                ' error
                ManageInfoBoxVisible(True)
                InfoTextBox.Text = strText & " " & strLastResult

                InfoTextBox.Focus()
                Exit Sub
            End If

            strText = objclsLineCalculator.GetMemoryListLast()
            If strText.Length = 0 Then
                strText = objclsLineCalculator.strResultZero
            End If

            strText = strText & objclsLineCalculator.Get_LineCalculator_Strings.strIDMinus & objclsLineCalculator.Get_LineCalculator_Strings.strIDBracketOpen & strLastResult & objclsLineCalculator.Get_LineCalculator_Strings.strIDBracketClose
            MakeCalculate(strText, strResult, intError)
            If intError = 0 Then
                objclsLineCalculator.SetMemoryListLast(strResult)
                strSpeech = strLastResult & " " & objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageMemoryMinus
                m_strSpeakString = strSpeech
                Me.LineCalculatorSpeechOut(strSpeech)
                SetCalculationLineToStatusInit()
            Else
                ManageInfoBoxVisible(True)
                InfoTextBox.Text = strText & " " & strResult

                InfoTextBox.Focus()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the raw line text, not its evaluated value, in replace variable 1, 2 or 3. Any other
    ''' number stores nothing but still writes the settings and speaks the confirmation.
    ''' </summary>
    Private Sub OnInsertCalculatorLineInReplaceVar(ByVal intReplaceVarNo As Integer)
        ' insert content in operator.replace var1..3
        Try
            Dim strCalculatorLine As String
            strCalculatorLine = GetCalculatorLine()
            Select Case intReplaceVarNo
                Case 1
                    objclsLineCalculator.PropReplaceVar1 = strCalculatorLine
                Case 2
                    objclsLineCalculator.PropReplaceVar2 = strCalculatorLine
                Case 3
                    objclsLineCalculator.PropReplaceVar3 = strCalculatorLine
            End Select
            Me.WriteLineCalculatorSettings(clsLineCalculator.structLineCalculatorSettings)
            If objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageInsertReplaceVar.Length > 0 Then
                m_strSpeakString = objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageInsertReplaceVar
                Me.LineCalculatorSpeechOut(objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageInsertReplaceVar)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Speaks the message prefix, the spoken name of the matching replace-variable operator, and
    ''' the stored text. Nothing is spoken when the prefix string is empty.
    ''' </summary>
    Private Sub OnSpeakReplaceVar(ByVal intReplaceVarNo As Integer)
        Try
            Dim strMessage As String = ""
            Dim strReplaceVar As String = ""
            Dim enOperator As clsLineCalculator.ENUM_MATHOPERATION_TYP
            Select Case intReplaceVarNo
                Case 1
                    strReplaceVar = objclsLineCalculator.PropReplaceVar1
                    enOperator = clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR1
                Case 2
                    strReplaceVar = objclsLineCalculator.PropReplaceVar2
                    enOperator = clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR2
                Case 3
                    strReplaceVar = objclsLineCalculator.PropReplaceVar3
                    enOperator = clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR3
            End Select
            If objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageSpeakReplaceVar.Length > 0 Then
                strMessage = objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageSpeakReplaceVar & " " & objclsLineCalculator.GetOperandsSpeaking(enOperator) & " " & strReplaceVar
            End If
            If strMessage.Length > 0 Then
                m_strSpeakString = strMessage
                Me.LineCalculatorSpeechOut(strMessage)

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole line with the stored variable rather than inserting it at the caret.
    ''' </summary>
    Private Sub OnInsertReplaceVarInCalculatorLine(ByVal intReplaceVarNo As Integer)
        ' insert replace var in calculator line
        Try
            Dim strReplaceVar As String = ""
            Select Case intReplaceVarNo
                Case 1
                    strReplaceVar = objclsLineCalculator.PropReplaceVar1
                Case 2
                    strReplaceVar = objclsLineCalculator.PropReplaceVar2
                Case 3
                    strReplaceVar = objclsLineCalculator.PropReplaceVar3
            End Select
            enStatusCalculationLine = ENUM_STATUS_CALCULATIONLINE_TYP.CALCULATION
            SetCalculatorLine(strReplaceVar)
            LineCalculatorTextBox.Focus()
            Me.boMakeLineCalculatorTextBoxSelection = True
            ' The speak flag is turned back on after every call, including on an exception, so a
            ' caller can turn off speech for one call only.
            If Me.m_boLineCalculatorSpeak Then
                Dim strMessage As String
                strMessage = objclsLineCalculator.Make_SpeakStringCaclulationLine(GetCalculatorLine(), False)
                If strMessage.Length > 0 Then
                    m_strSpeakString = strMessage
                    m_intSpeakInsertReplaceVarInCalculatorLineFlag = 1
                    Me.LineCalculatorSpeechOut(strMessage)
                End If
            End If
            Me.m_boLineCalculatorSpeak = True
        Catch ex As Exception
            Me.m_boLineCalculatorSpeak = True
        End Try
    End Sub

    ''' <summary>
    ''' The clipboard receives the last result as stored. The spoken copy applies the comma setting
    ''' and removes spaces before appending the confirmation text.
    ''' </summary>
    Private Sub OnCopyResultIntoClipboard()
        Try
            Tools.Clipboard.SetData(Tools.Clipboard.ClipboardFormats.UnicodeText, m_strResultLast)
            Dim strDisplay As String = m_strResultLast
            Check_OutputCommaInPlaceOfPoint(strDisplay)
            strDisplay = strDisplay.Replace(" ", "")
            strDisplay = strDisplay & " " & objclsLineCalculator.Get_LineCalculator_Strings.strSpeachMessageCopyIntoClipboard
            If strDisplay.Length > 0 Then
                m_strSpeakString = strDisplay
                Me.LineCalculatorSpeechOut(strDisplay)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The settings form is initialised from the shared settings each time it is shown, so it
    ''' always opens with the current values.
    ''' </summary>
    Private Sub OnSettings()
        ' open form showing setting of calculator (output comma in place of point...)
        Try
            objfrmLineCalculatorSettings.Init_frmLineCalculatorSettings(clsLineCalculator.structLineCalculatorSettings)
            objfrmLineCalculatorSettings.Show()
            objfrmLineCalculatorSettings.BringToFront()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the speak-result-only, comma and decimal-places fields into the shared settings;
    ''' other fields keep their values. The result is then written out.
    ''' </summary>
    Private Sub OnEvent_Setting_ValueChanged(ByVal structLineCalculatorSettingsPara As clsLineCalculator.SETTING_LINECALCULATOR_STRUCT) _
            Handles objfrmLineCalculatorSettings.Event_Setting_ValueChanged
        ' sub event setting value changed
        Try
            clsLineCalculator.structLineCalculatorSettings.intOnCalculationSpeakResultOnly = structLineCalculatorSettingsPara.intOnCalculationSpeakResultOnly
            clsLineCalculator.structLineCalculatorSettings.intOutputCommaInPlaceOfPoint = structLineCalculatorSettingsPara.intOutputCommaInPlaceOfPoint
            clsLineCalculator.structLineCalculatorSettings.intPostDecimalPositions = structLineCalculatorSettingsPara.intPostDecimalPositions
            Me.WriteLineCalculatorSettings(clsLineCalculator.structLineCalculatorSettings)
        Catch ex As Exception
        End Try
        ' Outside the Try, so focus returns to the line even if copying or writing the settings
        ' fails.
        LineCalculatorTextBox.Focus()
    End Sub

#End Region

#Region "Functions / Procedures"
    ''' <summary>
    ''' Returns an empty string if the textbox text cannot be read, so callers can rely on Length.
    ''' </summary>
    Private Function GetCalculatorLine() As String
        Try
            Return LineCalculatorTextBox.Text
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub SetCalculatorLine(ByVal strText As String)
        Try
            ' The flag is True only while the text is being assigned, which lets the text-change
            ' handling tell program writes from typing.
            boChangeCalculatorLineByProgramm = True
            LineCalculatorTextBox.Text = strText
            boChangeCalculatorLineByProgramm = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' All spoken output in this form passes through here, so an exception from the reader never
    ''' reaches the caller.
    ''' </summary>
    Public Sub LineCalculatorSpeechOut(ByVal strSpeakText As String)
        ' line calculator speech out
        Try
            m_FormReader.SpeechOut(strSpeakText, True, Nothing, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Works on the caller's variable through ByRef. Example: "3.5" becomes "3,5" when the setting
    ''' is nonzero.
    ''' </summary>
    Public Sub Check_OutputCommaInPlaceOfPoint(ByRef strText As String)
        ' output comma in place of point if OutputCommaInPlaceOfPoint is selected
        Try
            If clsLineCalculator.structLineCalculatorSettings.intOutputCommaInPlaceOfPoint <> 0 Then
                strText = strText.Replace(".", ",")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These jump helpers move the reader to one menu item each and ignore any exception.
    ''' </summary>
    Private Sub OnJumpToMenuItem_Mathfunctions()
        Try
            m_FormReader.JumpToMenuItem(MI_math_functions)
        Catch
        End Try
    End Sub

    Private Sub OnJumpToMenuItem_Userconstant()
        Try
            m_FormReader.JumpToMenuItem(MI_UserConstant)
        Catch
        End Try
    End Sub

    Private Sub OnJumpToMenuItem_Conversion()
        Try
            m_FormReader.JumpToMenuItem(MI_conversion)
        Catch
        End Try
    End Sub

    Private Sub OnJumpToMenuItem_Edit()
        Try
            m_FormReader.JumpToMenuItem(MI_edit)
        Catch
        End Try
    End Sub

    Private Sub OnJumpToMenuItem_View()
        Try
            m_FormReader.JumpToMenuItem(MI_view)
        Catch
        End Try
    End Sub

    Private Sub OnJumpToMenuItem_Extra()
        Try
            m_FormReader.JumpToMenuItem(MI_extra)
        Catch
        End Try
    End Sub

#End Region

#Region " AppManager "

    ''' <summary>
    ''' Any menu click reported by the app manager brings this form up; the clicked item is not
    ''' examined.
    ''' </summary>
    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles m_AppManager.On_MenuItemClick
        Me.ShowMe()
    End Sub

#End Region

#Region " FormReader "

    Private Sub m_FormReader_ON_MenuOpened() Handles m_FormReader.ON_MenuOpened

    End Sub
    Private Sub m_FormReader_ON_MenuClosed(ByVal manually As Boolean) Handles m_FormReader.ON_MenuClosed
    End Sub

#End Region

End Class
