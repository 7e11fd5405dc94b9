' Evaluates one-line arithmetic expressions typed as text, converts single numbers between units,
' and keeps two short lists of earlier lines and memory values, with every operator spelling taken
' from a localizable string set. Setup runs in two steps: MyInit loads strings and settings and
' creates the lists, then MyPostInit builds the token tables that every later search relies on, so
' Calculate needs both to have run. Calculate hands the text to MakeCalculate, which replaces
' constants, checks characters and brackets, then repeatedly takes the innermost bracket group and
' reduces it one operator at a time, choosing each operator with SearchOperation and computing it
' with ExecuteOperation. Results travel as strings: each computed piece is spliced back into the
' text until no operator or bracket remains, and the final string is rounded to the configured
' number of decimals. A separate path spaces out a calculation line and can swap operator tokens
' for their spoken strings.
Imports System.Text
Imports System.Math
Imports System.Char

Imports Pronto.FormReader

''' <summary>
''' One calculator instance owns its token tables, history list and memory list. The settings
''' structure is Shared, so the decimal count and the three user constants are common to all
''' instances.
''' </summary>
Public Class clsLineCalculator
    ''' <summary>
    ''' Letter looked for in a formatted number to detect exponent notation; NumberToString then
    ''' switches to fixed-point output.
    ''' </summary>
    Private Const C_EXPONENTIAL_WRITING_CHARACTER As String = "E"
    ''' <summary>
    ''' Returned by the memory getters when the memory list is empty or an access throws, so an
    ''' empty memory reads as zero.
    ''' </summary>
    Private Const C_MEMORY_LIST_EMPTY_VALUE = "0"
    ''' <summary>
    ''' Trailing digit stripped by NumberStringTrimLeftAfterPostDecimalPosition, and the starting
    ''' value of strResultZero.
    ''' </summary>
    Private Const C_ZERO = "0"
    ''' <summary>
    ''' Both decimal separators are recognised when trailing zeros are trimmed, the point checked
    ''' first.
    ''' </summary>
    Private Const C_POSSIBLE_POSTDECIMALPOINT_POINT = "."
    Private Const C_POSSIBLE_POSTDECIMALPOINT_COMMA = ","


    ''' <summary>
    ''' The characters of a plain number: digits and both separators. They seed the
    ''' allowed-character tables, let CheckMinusAsMathPreSign tell a subtraction from a sign, and
    ''' split number runs from operator runs when a line is prepared for speech.
    ''' </summary>
    Public Const C_ALLOWEDFIXCHARSIN_TERM = "1234567890,."
    ''' <summary>
    ''' Every character that may appear in a line, built by BuildStringAllowedChars from the number
    ''' characters, each token's characters, a space and the equal token; CeckNotAllowedChars tests
    ''' single characters against it.
    ''' </summary>
    Public m_strAllowedChars As String
    ''' <summary>
    ''' Operator and constant tokens, each stored at the index equal to its ENUM_MATHOPERATION_TYP
    ''' value, so Item(enum) yields a token and GetOperation maps a token back to its operation
    ''' through IndexOf.
    ''' </summary>
    Public objclsCollectionOperands As SolvoRix.clsCollectionStringList
    ''' <summary>
    ''' The same tokens ordered longest first, without the empty entries. Searches walk this order
    ''' and mask what they find, so a long token such as SINR is consumed before a shorter one
    ''' inside it such as SIN can match.
    ''' </summary>
    Public objclsCollectionOperandsSortedByLength As SolvoRix.clsCollectionStringList
    ''' <summary>
    ''' Spoken form of each operation, indexed by enum value and read through GetOperandsSpeaking.
    ''' </summary>
    Public objclsCollectionOperandsSpeaking As SolvoRix.clsCollectionStringList
    ''' <summary>
    ''' Tokens longest first, then each number character on its own;
    ''' CeckDeepNotAllowedCharsAndReplaceMathConstant masks these in order, and whatever stays
    ''' unmasked is a character that is not allowed.
    ''' </summary>
    Dim objclsCollectionCheckAllowedChars As SolvoRix.clsCollectionStringList

    ''' <summary>
    ''' Recent calculation lines, oldest first, capped at C_MEMORYLISTS_COUNT entries.
    ''' </summary>
    Dim objclsCollectionListWithCalculationAndResult As SolvoRix.clsCollectionStringList
    ''' <summary>
    ''' Memory values, oldest first, with the same cap.
    ''' </summary>
    Dim objclsCollectionMemory As SolvoRix.clsCollectionStringList
    ''' <summary>
    ''' Browse offset counted back from the newest history entry: 0 is the newest, Count - 1 the
    ''' oldest. Calculate and MakeConversion set it to 0 after each success.
    ''' </summary>
    Dim intCollectionWithCalculationAndResultListPtr As Integer
    ''' <summary>
    ''' Browse offset into the memory list, counted back from the newest the same way; -1 marks that
    ''' no browsing has happened since the last insert or removal, and both browse getters turn it
    ''' into a valid offset before use.
    ''' </summary>
    Dim intCollectionMemoryListPtr As Integer

    ''' <summary>
    ''' Bracket counts from the most recent CeckBrackets call.
    ''' </summary>
    Dim intBracketsOpen As Integer
    Dim intBracketsClose As Integer
    ''' <summary>
    ''' Position, within the current term, of the operator MakeCalculate is about to execute,
    ''' written by SearchOperation.
    ''' </summary>
    Dim intPositionOperatorExecute As Integer
    Dim intPositionOperatorPrior As Integer
    Dim intPositionOperatorNext As Integer
    ''' <summary>
    ''' Operation chosen for the current reduction step in MakeCalculate.
    ''' </summary>
    Dim enOperation As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP
    ''' <summary>
    ''' Length of the chosen operation's token, which tells MakeCalculate where operand 2 begins.
    ''' </summary>
    Dim intOperationStringLength As Integer
    ''' <summary>
    ''' Detail text placed after the localized message when Calculate reports an error; Calculate
    ''' clears it at the start of every call.
    ''' </summary>
    Dim m_strError As String
    ''' <summary>
    ''' Result reported when the line is empty once spaces are removed.
    ''' </summary>
    Public strResultZero As String = C_ZERO

    ''' <summary>
    ''' Decimal places kept for the degree-based trigonometric, hyperbolic and inverse functions,
    ''' which absorbs Double noise: COS 90 yields about 6.1E-17 before rounding and 0 after.
    ''' </summary>
    Private C_ROUND_DECIMAL As Integer = 12
    ''' <summary>
    ''' Maximum entries kept in both the history and the memory list; the oldest entry is dropped
    ''' first.
    ''' </summary>
    Private C_MEMORYLISTS_COUNT As Integer = 10

    ''' <summary>
    ''' Separator mode read by ChangeCommaAndPoint: 1 turns points into commas, any other value
    ''' turns commas into points. With 2, every input is normalised to points.
    ''' </summary>
    Private intChangePointAndComma As Integer = 2

    ''' <summary>
    ''' Localized tokens and messages; parsing reads its operator spellings from here.
    ''' </summary>
    Public str As LineCalculator_Strings
    ''' <summary>
    ''' Persisted user settings, read and written through LineCalculator.XML.
    ''' </summary>
    Private sett As LineCalculator_Settings

    ''' <summary>
    ''' Public mirror of the user settings; the Shared instance below is the copy that calculations
    ''' read.
    ''' </summary>
    Public Structure SETTING_LINECALCULATOR_STRUCT
        ''' <summary>
        ''' Decimal places for results; CheckSettings keeps the stored value at 0 or above.
        ''' </summary>
        Dim intPostDecimalPositions As Integer
        ''' <summary>
        ''' The two flags are meant as 0 or 1; CheckSettings resets any other stored value to 0.
        ''' </summary>
        Dim intOnCalculationSpeakResultOnly As Integer
        Dim intOutputCommaInPlaceOfPoint As Integer
        ''' <summary>
        ''' Values for the three user-constant tokens; a value may be a whole line with an equal
        ''' sign, of which only the part after it is inserted.
        ''' </summary>
        Dim strReplaceVar1Value As String
        Dim strReplaceVar2Value As String
        Dim strReplaceVar3Value As String
    End Structure
    ''' <summary>
    ''' Shared by all instances, so Calculate, MakeConversion and the PropReplaceVar properties of
    ''' every calculator object see the same decimal count and user constants.
    ''' </summary>
    Public Shared structLineCalculatorSettings As New SETTING_LINECALCULATOR_STRUCT


    ''' <summary>
    ''' Field-for-field counterpart of the strError texts in LineCalculator_Strings.
    ''' </summary>
    Public Structure LINECALCULATOR_ERROR_STRUCT
        Dim strErrorGeneral As String
        Dim strErrorCalculation As String
        Dim strErrorCharNotAllowed As String
        Dim strErrorTooManyBracketsOpen As String
        Dim strErrorTooManyBracketsClose As String
        Dim strErrorMissingBracketOpen As String
        Dim strErrorMissingBracketClose As String
        Dim strErrorMissingOperand1 As String
        Dim strErrorMissingOperand2 As String
        Dim strErrorTooManyDecimalCharOperand As String
        Dim strErrorMissingOperation As String
        Dim strErrorOperationNotAllowed As String
        Dim strErrorEmptyTerm As String
        Dim strErrorNotANumber As String
        Dim strErrorInfinity As String
        Dim strErrorOverflow As String
        Dim strErrorDivByZero As String
    End Structure

    ''' <summary>
    ''' Field-for-field counterpart of the strSpeachMessage texts in LineCalculator_Strings.
    ''' </summary>
    Public Structure LINECALCULATOR_SPEECHMESSAGES_STRUCT
        Dim strClearCalculatorLine As String
        Dim strNotAllowedChar As String
        Dim strClearCharacter As String
        Dim strInsertMemoryEntry As String
        Dim strMemoryPlus As String
        Dim strMemoryMinus As String
        Dim strClearMemoryList As String
        Dim strClearListWithCalculationAndResult As String
        Dim strInsertReplaceVar As String
        Dim strSpeakReplaceVar As String
        Dim strCopyIntoClipboard As String
    End Structure


    ''' <summary>
    ''' Internal outcome of MakeCalculate and the conversion helpers; Calculate and MakeConversion
    ''' turn each value into a localized message and hand the caller only 0 or 1.
    ''' </summary>
    Private Enum ENUM_CALCULATE_RETVAL As Integer
        SUCESS = 0
        CALCULATE
        CHAR_NOT_ALLOWED
        TOO_MANY_BRACKETS_OPEND
        TOO_MANY_BRACKETS_CLOSED
        MISSING_BRACKET_OPEN
        MISSING_BRACKET_CLOSE
        MISSSING_OPERAND1
        MISSSING_OPERAND2
        TOO_MANY_DECIMALCHAR_OPERAND
        MISSSING_OPERATION
        OPERATION_NOT_ALLOWED
        EMPTY_TERM
        NOT_A_NUMBER
        INFINITY
        OVERFLOW
        ERROR_UNKNOWN
        DIV_BY_ZERO
    End Enum

    ''' <summary>
    ''' Operations and constants. Each value is also the index of its token in
    ''' objclsCollectionOperands and of its spoken form in objclsCollectionOperandsSpeaking. NON
    ''' means no operation was found; LAST is what GetOperation returns for an unknown token and
    ''' what SearchOperation returns when a search throws, and MakeCalculate reports it as a
    ''' calculation error.
    ''' </summary>
    Public Enum ENUM_MATHOPERATION_TYP As Integer
        NON = 0
        BRACKETS_OPEN
        BRACKETS_CLOSE
        REPLACE_VAR1
        REPLACE_VAR2
        REPLACE_VAR3
        PI_CONST
        EULER_CONST
        DIV
        MINUS
        MULT
        PLUS
        PERCENT
        MODULO
        POW
        EXP
        SQRT
        LOG
        LN
        SIN
        COS
        TAN
        SINR
        COSR
        TANR
        SINH
        COSH
        TANH
        ASIN
        ACOS
        ATAN
        LAST
    End Enum

    ''' <summary>
    ''' Precedence classes used by SearchOperation: a higher value is executed first. NON marks
    ''' anything that is not executed as an operator, such as a bracket, a constant or a minus
    ''' acting as a sign.
    ''' </summary>
    Public Enum ENUM_MATHOPERATIONSORT_TYP As Integer
        NON = 0
        MINUS_PLUS
        MULT_DIV
        MATHFUNCTION
        LAST
    End Enum

    ''' <summary>
    ''' Selects the formula applied by MakeConversion.
    ''' </summary>
    Public Enum ENUM_MATHCONVERSION_TYP As Integer
        FAHRENHEIT_IN_CELSIUS = 0
        CELSIUS_IN_FAHRENHEIT
        INCH_IN_CENTIMETERE
        CENTIMETERE_IN_INCH
        FEET_IN_METER
        METER_IN_FEET
        OZ_IN_KG
        KG_IN_OZ
        GALLON_IN_LITER
        LITER_IN_GALLON
        RADIANS_IN_DEGREE
        DEGEREE_IN_RADIANS
        LAST
    End Enum

    Public Enum ENUM_LINECALCULATOR_SHORTCUT As Integer
        FIRST = 0

        EXECUTE_CALCULATION
        EXECUTE_CALCULATION2
        CLEAR_CALCULATION_LINE
        CLEAR_CHAR_BACKWARD
        CALCULATION_AND_RESULT_LAST
        CALCULATION_AND_RESULT_NEXT
        CALCULATION_AND_RESULT_PREVIOUS
        MEMORY_ADD
        MEMORY_LAST_INSERT
        MEMORY_LAST
        MEMORY_LAST_AND_CLEAR
        MEMORY_NEXT
        MEMORY_PREVIOUS
        MEMORY_PLUS
        MEMORY_MINUS
        SPEAK_CLCULATIONLINE_VERBALIZED

        SETTINGDIALOG
        SPEAK_MEMORY
        MEMORY_CLEAR
        CALCULATION_AND_RESULT_CLEAR
        MENU_MATHFUNCTIONS
        MENU_USERCONSTANT
        MENU_CONVERSION
        MENU_EDIT
        MENU_VIEW
        MENU_EXTRA

        LAST
    End Enum

    ''' <summary>
    ''' Has to run before MyPostInit and before any calculation. Creates the string set with its
    ''' built-in defaults and hands it to the form reader's LocalizeStrings with LineCalculator.XML,
    ''' reads the user settings from the same file, copies them into the shared structure and
    ''' creates empty history and memory lists. Every exception is swallowed, so a failure leaves
    ''' later fields unset and the caller gets no signal.
    ''' </summary>
    Public Sub MyInit(ByRef objFormReader As Pronto.FormReader)
        Try
            str = New LineCalculator_Strings
            sett = New LineCalculator_Settings
            objFormReader.LocalizeStrings(str, "LineCalculator.XML", "")
            ' ReadUserData fills sett before InitSetting copies it into the shared structure, so
            ' these two calls keep this order.
            ReadUserData(sett, "LineCalculator.XML", "")
            InitSetting()
            ' Each MyInit call starts with empty history and memory and both browse offsets at 0.
            objclsCollectionListWithCalculationAndResult = New clsCollectionStringList
            objclsCollectionMemory = New clsCollectionStringList
            ' The three operand tables are created together and only once;
            ' InitclsCollectionOperands fills them later, in MyPostInit.
            If objclsCollectionOperands Is Nothing Then
                objclsCollectionOperands = New SolvoRix.clsCollectionStringList
                objclsCollectionOperandsSortedByLength = New SolvoRix.clsCollectionStringList
                objclsCollectionCheckAllowedChars = New SolvoRix.clsCollectionStringList
            End If
            intCollectionWithCalculationAndResultListPtr = 0
            intCollectionMemoryListPtr = 0
            'fill mathoperation speaking with dummy data
            Try
                ' Pads the speaking list with one blank string per enum value from NON to LAST;
                ' the spoken strings are then inserted at their enum positions ahead of the
                ' padding.
                If objclsCollectionOperandsSpeaking Is Nothing Then
                    objclsCollectionOperandsSpeaking = New SolvoRix.clsCollectionStringList
                End If
                For enOperationTemp As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON To SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST
                    objclsCollectionOperandsSpeaking.Add("")
                Next
            Catch ex As Exception
            End Try

            ' Reads str, so it has to follow the localisation above.
            Fill_CollectionOperandsSpeaking()

        Catch ex3 As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Second setup step, after MyInit: fills the operand tables from the localized tokens, derives
    ''' the allowed-character string from them and clamps the stored settings.
    ''' BuildStringAllowedChars reads objclsCollectionOperands, so it has to follow
    ''' InitclsCollectionOperands.
    ''' </summary>
    Public Sub MyPostInit()
        Try
            InitclsCollectionOperands()
            BuildStringAllowedChars()
            CheckSettings()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the live string object, not a copy, so changes made through it affect this
    ''' calculator.
    ''' </summary>
    Public Function Get_LineCalculator_Strings() As LineCalculator_Strings
        Return str
    End Function

    ''' <summary>
    ''' Clamps the persisted settings in sett: a negative decimal count becomes 0, and a flag
    ''' outside 0..1 becomes 0, e.g. 2 turns into 0. Only sett changes here; the shared structure
    ''' was copied from sett in MyInit and keeps its own values.
    ''' </summary>
    Private Sub CheckSettings()
        Try
            'init settings
            If sett.intPostDecimalPositions < 0 Then
                sett.intPostDecimalPositions = 0
            End If
            If sett.intOnCalculationSpeakResultOnly < 0 Then
                sett.intOnCalculationSpeakResultOnly = 0
            End If
            If sett.intOnCalculationSpeakResultOnly > 1 Then
                sett.intOnCalculationSpeakResultOnly = 0
            End If
            If sett.intOutputCommaInPlaceOfPoint < 0 Then
                sett.intOutputCommaInPlaceOfPoint = 0
            End If
            If sett.intOutputCommaInPlaceOfPoint > 1 Then
                sett.intOutputCommaInPlaceOfPoint = 0
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies all six fields into sett and saves sett with WriteUserData under the file name MyInit
    ''' reads. The shared structure that calculations read is not updated here; it is Public Shared
    ''' and also reachable through the PropReplaceVar properties.
    ''' </summary>
    Public Sub WriteLineCalculatorSettings(ByVal structLineCalculatorSettingsPara As SETTING_LINECALCULATOR_STRUCT)
        Try
            sett.intOnCalculationSpeakResultOnly = structLineCalculatorSettingsPara.intOnCalculationSpeakResultOnly
            sett.intOutputCommaInPlaceOfPoint = structLineCalculatorSettingsPara.intOutputCommaInPlaceOfPoint
            sett.intPostDecimalPositions = structLineCalculatorSettingsPara.intPostDecimalPositions
            sett.strReplaceVar1Value = structLineCalculatorSettingsPara.strReplaceVar1Value
            sett.strReplaceVar2Value = structLineCalculatorSettingsPara.strReplaceVar2Value
            sett.strReplaceVar3Value = structLineCalculatorSettingsPara.strReplaceVar3Value
            WriteUserData(sett, "LineCalculator.XML", "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts each spoken string at the index of its enum value in ascending order, ahead of the
    ''' blank padding added in MyInit, which is the index match GetOperandsSpeaking relies on. NON
    ''' gets a single space and LAST keeps a blank.
    ''' </summary>
    Private Sub Fill_CollectionOperandsSpeaking()
        Try

            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON, " ")
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_OPEN, str.strIDSpeakBracketOpen)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_CLOSE, str.strIDSpeakBracketClose)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR1, str.strIDSpeakReplaceVar1)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR2, str.strIDSpeakReplaceVar2)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR3, str.strIDSpeakReplaceVar3)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PI_CONST, str.strIDSpeakPI)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.EULER_CONST, str.strIDSpeakEULER)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.DIV, str.strIDSpeakDIV)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS, str.strIDSpeakMINUS)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MULT, str.strIDSpeakMULT)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PLUS, str.strIDSpeakPLUS)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PERCENT, str.strIDSpeakPERCENT)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MODULO, str.strIDSpeakMODULO)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.POW, str.strIDSpeakPOWER)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.EXP, str.strIDSpeakEXP)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SQRT, str.strIDSpeakSQRT)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LOG, str.strIDSpeakLOG)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LN, str.strIDSpeakLN)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SIN, str.strIDSpeakSIN)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COS, str.strIDSpeakCOS)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TAN, str.strIDSpeakTAN)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINR, str.strIDSpeakSINR)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSR, str.strIDSpeakCOSR)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANR, str.strIDSpeakTANR)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINH, str.strIDSpeakSINH)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSH, str.strIDSpeakCOSH)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANH, str.strIDSpeakTANH)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ASIN, str.strIDSpeakASIN)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ACOS, str.strIDSpeakACOS)
            objclsCollectionOperandsSpeaking.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ATAN, str.strIDSpeakATAN)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Copies the loaded settings field by field into the shared structure that Calculate,
    ''' MakeConversion and the user-constant properties read.
    ''' </summary>
    Private Sub InitSetting()
        structLineCalculatorSettings.intOnCalculationSpeakResultOnly = sett.intOnCalculationSpeakResultOnly
        structLineCalculatorSettings.intOutputCommaInPlaceOfPoint = sett.intOutputCommaInPlaceOfPoint
        structLineCalculatorSettings.intPostDecimalPositions = sett.intPostDecimalPositions
        structLineCalculatorSettings.strReplaceVar1Value = sett.strReplaceVar1Value
        structLineCalculatorSettings.strReplaceVar2Value = sett.strReplaceVar2Value
        structLineCalculatorSettings.strReplaceVar3Value = sett.strReplaceVar3Value
    End Sub

    ''' <summary>
    ''' Public entry for evaluating a line. Returns 0 with the rounded result in strResult, or 1
    ''' with a localized message built from the error kind, the detail in m_strError and, for some
    ''' kinds, the text MakeCalculate left in strResult. An exception outside MakeCalculate also
    ''' gives 1 but leaves strResult as it was at that moment.
    ''' </summary>
    Public Function Calculate(ByVal strCalculatePara As String, ByRef strResult As String) As Integer
        Try
            ' Cleared first so that detail from an earlier call cannot appear in this call's
            ' message.
            m_strError = ""
            Dim intRetval As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL
            intRetval = MakeCalculate(strCalculatePara, strResult)
            If intRetval = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS Then
                ' Rounds to the shared decimal count and trims trailing zeros; 1/3 with the
                ' default 8 places becomes 0.33333333, and 7/2 becomes 3.5.
                CorrectionPostDecimalPositions(structLineCalculatorSettings.intPostDecimalPositions, strResult)
                ' A new result restarts history browsing from the newest entry.
                intCollectionWithCalculationAndResultListPtr = 0
                Calculate = 0
                Exit Function
            End If
            Select Case intRetval
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                    strResult = str.strErrorCalculation + " " + m_strError + " " + strResult
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CHAR_NOT_ALLOWED
                    strResult = str.strErrorCharNotAllowed + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.DIV_BY_ZERO
                    strResult = str.strErrorDivByZero + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.EMPTY_TERM
                    strResult = str.strErrorEmptyTerm + " " + m_strError + " " + strResult
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.INFINITY
                    strResult = str.strErrorInfinity + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSING_BRACKET_CLOSE
                    strResult = str.strErrorMissingBracketClose + " " + m_strError + " " + strResult
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSING_BRACKET_OPEN
                    strResult = str.strErrorMissingBracketOpen + " " + m_strError + " " + strResult
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERAND1
                    strResult = str.strErrorMissingOperand1 + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERAND2
                    strResult = str.strErrorMissingOperand2 + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.TOO_MANY_DECIMALCHAR_OPERAND
                    strResult = str.strErrorTooManyDecimalCharOperand + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERATION
                    strResult = str.strErrorMissingOperation + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.NOT_A_NUMBER
                    strResult = str.strErrorNotANumber + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.OPERATION_NOT_ALLOWED
                    strResult = str.strErrorOperationNotAllowed + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.OVERFLOW
                    strResult = str.strErrorOverflow + " " + m_strError
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.TOO_MANY_BRACKETS_CLOSED
                    strResult = str.strErrorTooManyBracketsClose + " " + m_strError + " " + strResult
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.TOO_MANY_BRACKETS_OPEND
                    strResult = str.strErrorTooManyBracketsOpen + " " + m_strError + " " + strResult
                Case Else
                    strResult = str.strErrorGeneral + " " + m_strError + " " + strResult
            End Select
            ' Every failure kind, including ones with no message of their own, reports 1.
            Calculate = 1
        Catch ex2 As Exception
            Calculate = 1
        End Try
    End Function

    ''' <summary>
    ''' Converts one plain number, accepting a leading minus, digits, ',' and '.'; commas become
    ''' points. Returns 1 for other characters, an exception or a failed conversion, with the error
    ''' message in strResult.
    ''' </summary>
    Public Function MakeConversion(ByVal enMathConversion As SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP, ByVal strConversionPara As String, ByRef strResult As String) As Integer
        ' Spaces are dropped and commas become points before validation, so both separators reach
        ' the formula as a point.
        Try
            Dim enErroRetvalLocal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL

            strConversionPara = strConversionPara.Replace(" ", "")
            strConversionPara = strConversionPara.Replace(",", ".")
            ' Passes only an optional leading minus followed by digits and separators; otherwise
            ' the leftover characters come back in strResult for the message, e.g. 12kg reports
            ' kg.
            If CheckConversionString(strConversionPara, strResult) = False Then
                strResult = str.strErrorCharNotAllowed + " " + strResult
                Return 1
            End If
            ' Each helper writes its own result string and sets enErroRetvalLocal to SUCESS or
            ' ERROR_UNKNOWN.
            Select Case enMathConversion
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.FAHRENHEIT_IN_CELSIUS
                    MakeConversion_FahrenheitInCelsius(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.CELSIUS_IN_FAHRENHEIT
                    MakeConversion_CelsiusInFahrenheit(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.INCH_IN_CENTIMETERE
                    MakeConversion_InchInCentimetre(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.CENTIMETERE_IN_INCH
                    MakeConversion_CentimetreInInch(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.FEET_IN_METER
                    MakeConversion_FeetInMeter(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.METER_IN_FEET
                    MakeConversion_MeterInFeet(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.OZ_IN_KG
                    MakeConversion_OzInKg(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.KG_IN_OZ
                    MakeConversion_KgInOz(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.GALLON_IN_LITER
                    MakeConversion_GallonInLiter(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.LITER_IN_GALLON
                    MakeConversion_LiterInGallon(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.RADIANS_IN_DEGREE
                    MakeConversion_RadiansInDegree(strConversionPara, strResult, enErroRetvalLocal)
                Case SolvoRix.clsLineCalculator.ENUM_MATHCONVERSION_TYP.DEGEREE_IN_RADIANS
                    MakeConversion_DegreeInRadians(strConversionPara, strResult, enErroRetvalLocal)
            End Select
            ' A successful conversion is rounded like a calculation result and also restarts
            ' history browsing.
            If enErroRetvalLocal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS Then
                CorrectionPostDecimalPositions(structLineCalculatorSettings.intPostDecimalPositions, strResult)
                intCollectionWithCalculationAndResultListPtr = 0
                Return 0
            End If
            ' Only CHAR_NOT_ALLOWED has its own message; the helpers report every other failure as
            ' ERROR_UNKNOWN, which becomes the general error text.
            Select Case enErroRetvalLocal
                Case SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CHAR_NOT_ALLOWED
                    strResult = str.strErrorCharNotAllowed + " " + strResult
                Case Else
                    strResult = str.strErrorGeneral + " " + strResult
            End Select
            Return 1
        Catch ex5 As Exception
            ' An unexpected exception gives 1 with an empty strResult rather than a message.
            strResult = ""
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Appends a line to the history unless it equals the newest entry under a case-sensitive
    ''' String.Compare, then drops the oldest entries beyond C_MEMORYLISTS_COUNT. Adding 2+2=4 twice
    ''' in a row stores it once; adding it after another line stores it again.
    ''' </summary>
    Public Sub SetListWithCalculationAndResultLast(ByVal strInsert As String)
        Try
            If objclsCollectionListWithCalculationAndResult.Count = 0 Then
                objclsCollectionListWithCalculationAndResult.Add(strInsert)
            Else
                Try
                    If String.Compare(strInsert, objclsCollectionListWithCalculationAndResult.Item(objclsCollectionListWithCalculationAndResult.Count - 1)) <> 0 Then
                        objclsCollectionListWithCalculationAndResult.Add(strInsert)
                    End If
                Catch ex As Exception
                    ' If the newest entry cannot be read, the line is added anyway.
                    objclsCollectionListWithCalculationAndResult.Add(strInsert)
                End Try
                ' With the cap of 10, the eleventh stored line removes index 0, the oldest one.
                Do While objclsCollectionListWithCalculationAndResult.Count > C_MEMORYLISTS_COUNT
                    objclsCollectionListWithCalculationAndResult.RemoveAt(0)
                Loop
            End If
        Catch ex6 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Empties the history; the browse offset is left as it is, and the getters check Count before
    ''' using it.
    ''' </summary>
    Public Sub ClearListWithCalculationAndResult()
        Try
            objclsCollectionListWithCalculationAndResult.Clear()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Newest history entry, or an empty string when there is none or an access throws.
    ''' </summary>
    Public Function GetListWithCalculationAndResultLast() As String
        Try
            If objclsCollectionListWithCalculationAndResult.Count = 0 Then
                Return ""
            End If
            Return (objclsCollectionListWithCalculationAndResult.Item(objclsCollectionListWithCalculationAndResult.Count - 1))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Moves one step toward the newest entry and returns it; the offset stops at 0, so repeated
    ''' calls keep returning the newest. With A, B, C stored (C newest) and the offset at 2, calls
    ''' return B, then C, then C again.
    ''' </summary>
    Public Function GetListWithCalculationAndResultNext() As String
        Try
            If objclsCollectionListWithCalculationAndResult.Count = 0 Then
                Return ""
            End If
            intCollectionWithCalculationAndResultListPtr = intCollectionWithCalculationAndResultListPtr - 1
            If intCollectionWithCalculationAndResultListPtr < 0 Then
                intCollectionWithCalculationAndResultListPtr = 0
            End If
            Return (objclsCollectionListWithCalculationAndResult.Item(objclsCollectionListWithCalculationAndResult.Count - 1 - intCollectionWithCalculationAndResultListPtr))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Moves one step toward the oldest entry, stopping at Count - 1. The step happens before the
    ''' read, so from offset 0 the first call returns the entry just before the newest: with A, B, C
    ''' stored it returns B, then A, then A again.
    ''' </summary>
    Public Function GetListWithCalculationAndResultPrevious() As String
        Try
            If objclsCollectionListWithCalculationAndResult.Count = 0 Then
                Return ""
            End If
            intCollectionWithCalculationAndResultListPtr = intCollectionWithCalculationAndResultListPtr + 1
            If intCollectionWithCalculationAndResultListPtr >= objclsCollectionListWithCalculationAndResult.Count Then
                intCollectionWithCalculationAndResultListPtr = objclsCollectionListWithCalculationAndResult.Count - 1
            End If
            Return (objclsCollectionListWithCalculationAndResult.Item(objclsCollectionListWithCalculationAndResult.Count - 1 - intCollectionWithCalculationAndResultListPtr))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Appends a value without any duplicate check, drops the oldest beyond the cap, and sets the
    ''' offset to -1, so the next Next call lands on the newest value and the next Previous call on
    ''' the one before it.
    ''' </summary>
    Public Sub SetMemoryListLast(ByVal strText As String)
        Try
            objclsCollectionMemory.Add(strText)
            Do While objclsCollectionMemory.Count > C_MEMORYLISTS_COUNT
                objclsCollectionMemory.RemoveAt(0)
            Loop
            intCollectionMemoryListPtr = -1
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Newest memory value without removing it, or 0 when the list is empty.
    ''' </summary>
    Public Function GetMemoryListLast() As String
        Try
            If objclsCollectionMemory.Count = 0 Then
                Return C_MEMORY_LIST_EMPTY_VALUE
            End If
            Return (objclsCollectionMemory.Item(objclsCollectionMemory.Count - 1))
        Catch
            Return C_MEMORY_LIST_EMPTY_VALUE
        End Try
    End Function

    ''' <summary>
    ''' Empties the memory list; the offset is left alone and every getter handles an empty list.
    ''' </summary>
    Public Sub ClearMemoryList()
        Try
            objclsCollectionMemory.Clear()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removes and returns the newest value, like a pop; an empty list yields 0 and removes
    ''' nothing. The offset goes back to -1 because the entries counted from the newest have moved
    ''' by one.
    ''' </summary>
    Public Function GetMemoryListLastAndClear() As String
        Try
            If objclsCollectionMemory.Count = 0 Then
                Return C_MEMORY_LIST_EMPTY_VALUE
            End If
            Dim strReturn As String
            strReturn = objclsCollectionMemory.Item(objclsCollectionMemory.Count - 1)
            objclsCollectionMemory.RemoveAt((objclsCollectionMemory.Count - 1))
            intCollectionMemoryListPtr = -1
            Return strReturn
        Catch
            Return C_MEMORY_LIST_EMPTY_VALUE
        End Try
    End Function

    ''' <summary>
    ''' Steps toward the newest value and clamps the offset at 0, so from -1 the first call returns
    ''' the newest.
    ''' </summary>
    Public Function GetMemoryListNext() As String
        Try
            If objclsCollectionMemory.Count = 0 Then
                Return C_MEMORY_LIST_EMPTY_VALUE
            End If
            intCollectionMemoryListPtr = intCollectionMemoryListPtr - 1
            If intCollectionMemoryListPtr < 0 Then
                intCollectionMemoryListPtr = 0
            End If
            Return (objclsCollectionMemory.Item(objclsCollectionMemory.Count - 1 - intCollectionMemoryListPtr))
        Catch
            Return C_MEMORY_LIST_EMPTY_VALUE
        End Try
    End Function

    ''' <summary>
    ''' Steps toward the oldest value; a negative offset is first raised to 0, so from -1 the first
    ''' call returns the second newest. The offset stops at Count - 1, and with a single entry every
    ''' call returns that entry.
    ''' </summary>
    Public Function GetMemoryListPrevious() As String
        Try
            If objclsCollectionMemory.Count = 0 Then
                Return C_MEMORY_LIST_EMPTY_VALUE
            End If
            If intCollectionMemoryListPtr < 0 Then
                intCollectionMemoryListPtr = 0
            End If
            intCollectionMemoryListPtr = intCollectionMemoryListPtr + 1
            If intCollectionMemoryListPtr >= objclsCollectionMemory.Count Then
                intCollectionMemoryListPtr = objclsCollectionMemory.Count - 1
            End If
            Return (objclsCollectionMemory.Item(objclsCollectionMemory.Count - 1 - intCollectionMemoryListPtr))
        Catch
            Return C_MEMORY_LIST_EMPTY_VALUE
        End Try
    End Function

    ''' <summary>
    ''' Builds the three token tables from the localized strings. Entries go in at their enum value,
    ''' with empty strings at NON and LAST so the indices line up. The sorted list and the
    ''' allowed-character list then take tokens by falling length, keeping enum order among equal
    ''' lengths: with the defaults, SQRT and SINR come before MOD and SIN, these before PI and LN,
    ''' and the single-character tokens last.
    ''' </summary>
    Private Sub InitclsCollectionOperands()
        Try
            objclsCollectionOperands.Insert(0, "")
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_OPEN, str.strIDBracketOpen)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_CLOSE, str.strIDBracketClose)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR1, str.strIDReplaceVar1)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR2, str.strIDReplaceVar2)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR3, str.strIDReplaceVar3)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PI_CONST, str.strIDPi)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.EULER_CONST, str.strIDEuler)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.DIV, str.strIDDiv)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS, str.strIDMinus)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MULT, str.strIDMult)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PLUS, str.strIDPlus)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PERCENT, str.strIDPercent)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MODULO, str.strIDModulo)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.POW, str.strIDPow)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.EXP, str.strIDExp)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SQRT, str.strIDSqrt)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LOG, str.strIDLog)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LN, str.strIDLn)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SIN, str.strIDSin)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COS, str.strIDCos)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TAN, str.strIDTan)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINR, str.strIDSinR)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSR, str.strIDCosR)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANR, str.strIDTanR)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINH, str.strIDSinH)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSH, str.strIDCosH)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANH, str.strIDTanH)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ASIN, str.strIDASin)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ACOS, str.strIDACos)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ATAN, str.strIDATan)
            objclsCollectionOperands.Insert(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST, "")

            'fill objclsCollectionOperandsSortedByLength and objclsCollectionCheckAllowedChars
            Dim i As Integer
            ' Longest token length, the starting point of the descending pass below.
            Dim intLngMax As Integer = 0

            'find biggest operation length
            For i = 0 To objclsCollectionOperands.Count - 1
                If objclsCollectionOperands.Item(i).Length > intLngMax Then
                    intLngMax = objclsCollectionOperands.Item(i).Length
                End If
            Next

            'fill objclsCollectionOperandsSortedByLength and objclsCollectionCheckAllowedChars
            Do While intLngMax > 0
                ' One sweep over all tokens per length, from the longest down to 1; the two empty
                ' entries have length 0 and never enter either list.
                For i = 0 To objclsCollectionOperands.Count - 1
                    If objclsCollectionOperands.Item(i).Length = intLngMax Then
                        objclsCollectionCheckAllowedChars.Add(objclsCollectionOperands.Item(i))
                        objclsCollectionOperandsSortedByLength.Add(objclsCollectionOperands.Item(i))
                    End If
                Next
                intLngMax = intLngMax - 1
            Loop
            ' Single number characters go after all tokens, so every token has been masked before
            ' its digits or letters are looked at on their own.
            For i = 0 To C_ALLOWEDFIXCHARSIN_TERM.Length - 1
                objclsCollectionCheckAllowedChars.Add(C_ALLOWEDFIXCHARSIN_TERM.Substring(i, 1))
            Next

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Reduces the line to one number string. For 2*(3+4)-1: the innermost group 3+4 gives 7, the
    ''' line becomes 2*7-1, then * outranks - so 2*7 gives 14-1, and 13 with nothing around it ends
    ''' the loop. Error returns leave the text to display in m_strError or strResult; any exception
    ''' becomes CALCULATE.
    ''' </summary>
    Private Function MakeCalculate(ByVal strCalculatePara As String, ByRef strResult As String) As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL
        Try
            Dim boCalculateFinish As Boolean = False
            Dim boCalculateSingleTermFinish As Boolean
            Dim strTerm As String
            Dim strTermPre As String
            Dim strTermPost As String
            Dim intPositionBracketOpen As Integer
            Dim intPositionBracketClose As Integer
            Dim strOperand1Pre As String
            Dim strOperand2Post As String
            Dim strResultSingleTerm As String = ""
            Dim intRetvalLocal As Integer
            Dim intPositionOperationTemp As Integer

            ' strResult starts empty; error paths that do not set it leave it empty.
            strResult = ""
            ' Separators are unified first, then spaces removed and letters uppercased, so tokens
            ' match in any case and every separator is a point from here on.
            ChangeCommaAndPoint(strCalculatePara, strCalculatePara)
            strCalculatePara = strCalculatePara.Replace(" ", "")
            strCalculatePara = strCalculatePara.ToUpper
            ' An empty or all-space line counts as success with strResultZero.
            If strCalculatePara.Length = 0 Then
                strResult = strResultZero
                Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
            End If

            'check all chars allowed
            intRetvalLocal = CeckDeepNotAllowedCharsAndReplaceMathConstant(strCalculatePara, m_strError)
            ' Constants and user variables were replaced by their values in the call above, before
            ' brackets are checked; any character that is neither part of a token nor part of a
            ' number stops the calculation here.
            If intRetvalLocal <> 0 Then
                strResult = m_strError
                If intRetvalLocal = 1 Then
                    Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CHAR_NOT_ALLOWED
                Else
                    Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                End If
            End If

            ' Only counts are compared here; an order error such as )( passes and is found inside
            ' the loop.
            intRetvalLocal = CeckBrackets(strCalculatePara)
            If intRetvalLocal <> 0 Then
                'brakets error
                If intRetvalLocal = 1 Then
                    Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.TOO_MANY_BRACKETS_OPEND
                ElseIf intRetvalLocal = 2 Then
                    Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.TOO_MANY_BRACKETS_CLOSED
                Else
                    Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                End If
            End If

            ' Each pass evaluates one innermost bracket group, or the whole line once no brackets
            ' remain, and splices the result back into the line.
            Do Until boCalculateFinish
                ' The first closing bracket always closes an innermost group, and its partner is
                ' the last opening bracket before it.
                intPositionBracketClose = strCalculatePara.IndexOf(objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_CLOSE))
                ' No closing bracket left: a remaining opening bracket is an error; otherwise the
                ' whole line is the term and nothing surrounds it.
                If intPositionBracketClose < 0 Then
                    intPositionBracketOpen = strCalculatePara.LastIndexOf(objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_OPEN))
                    If intPositionBracketOpen >= 0 Then
                        'Missing bracket close
                        m_strError = strCalculatePara
                        ' The whole line is shown with the message.
                        Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSING_BRACKET_CLOSE
                    Else
                        strTerm = strCalculatePara
                        strTermPre = ""
                        strTermPost = ""
                        intPositionBracketClose = strCalculatePara.Length - 1
                        intPositionBracketOpen = 0
                    End If
                Else
                    'detect open bracket
                    intPositionBracketOpen = strCalculatePara.Substring(0, intPositionBracketClose).LastIndexOf(objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_OPEN))
                    If intPositionBracketOpen < 0 Then
                        'Missing bracket open
                        m_strError = strCalculatePara.Substring(0, intPositionBracketClose) + objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_CLOSE)
                        Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSING_BRACKET_OPEN
                    Else
                        ' The term excludes both brackets: in 2*(3+4)-1 the open bracket is at 2
                        ' and the close at 6, so the term is 3+4, the text before is 2* and the
                        ' text after is -1.
                        strTerm = strCalculatePara.Substring(intPositionBracketOpen + 1, intPositionBracketClose - intPositionBracketOpen - 1)
                        strTermPre = strCalculatePara.Substring(0, intPositionBracketOpen)
                        If strCalculatePara.Length = intPositionBracketClose - 1 Then
                            strTermPost = ""
                        Else
                            strTermPost = strCalculatePara.Substring(intPositionBracketClose + 1)
                        End If
                    End If
                End If

                ' Checks how operators follow each other inside the term before anything is
                ' computed.
                intRetvalLocal = CeckNotAllowedOperations(strTerm, m_strError)
                If intRetvalLocal <> 0 Then
                    strResult = m_strError
                    ' The validator returns 1 on an exception, 2 and 3 for operators chained in a
                    ' way it rejects, 4 for a minus with nothing after it, 5 for an empty term
                    ' such as (), and 6 for a function written right after a number.
                    Select Case intRetvalLocal
                        Case 1
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                        Case 2
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.OPERATION_NOT_ALLOWED
                        Case 3
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.OPERATION_NOT_ALLOWED
                        Case 4
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERAND2
                        Case 5
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.EMPTY_TERM
                        Case 6
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERATION
                    End Select
                End If

                ' Inner loop: one operator per pass until the term is a bare number.
                boCalculateSingleTermFinish = False
                Do Until boCalculateSingleTermFinish

                    'initialise
                    strOperand1Pre = ""
                    strOperand2Post = ""
                    'search math order
                    SearchOperation(strTerm, 0, True, True, enOperation, intPositionOperatorExecute)

                    ' The search just above picks the operator with the highest precedence (see
                    ' SearchOperation for ties and minus signs). A minus returned at position 0 is
                    ' the sign of the first number, so the search restarts after it; for -3 the
                    ' restarted search finds nothing and the term is taken as the number -3.
                    If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS And intPositionOperatorExecute = 0 Then
                        SearchOperation(strTerm, objclsCollectionOperands.Item(enOperation).Length, True, True, enOperation, intPositionOperatorExecute)
                    End If
                    ' LAST means the search threw; NON means no operator remains, so the term
                    ' itself is the result.
                    If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST Then
                        Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                    ElseIf enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON Then
                        strResultSingleTerm = strTerm
                        Exit Do
                    End If
                    intOperationStringLength = objclsCollectionOperands.Item(enOperation).Length
                    Dim enPreOperation As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP
                    Dim enCheckOperation As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP
                    Dim enPostOperation As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP
                    Dim strNotAllowedOperationSearchResult As String = ""
                    ' An operator at position 0 has no operand 1, as with a prefix function in
                    ' SQRT9.
                    If intPositionOperatorExecute = 0 Then
                        strOperand1Pre = ""
                    Else
                        ' Searches backwards from the operator, without precedence, for the
                        ' nearest earlier operation. Operand 1 is the text between that operation
                        ' and the operator, and everything up to and including that operation is
                        ' kept aside in strNotAllowedOperationSearchResult so it can be put back
                        ' in front of the result.
                        SearchOperation(strTerm, intPositionOperatorExecute, False, False, enPreOperation, intPositionOperationTemp)
                        If enPreOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST Then
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                        ElseIf enPreOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON Then
                            ' No earlier operation: operand 1 is everything before the operator,
                            ' e.g. 2 in 2*7-1.
                            intPositionOperationTemp = 0
                            strOperand1Pre = strTerm.Substring(intPositionOperationTemp, intPositionOperatorExecute - (intPositionOperationTemp + objclsCollectionOperands.Item(enPreOperation).Length))
                        Else

                            ' An earlier minus needs care because it may be the sign of operand 1
                            ' rather than a subtraction.
                            If enPreOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS Then
                                ' The minus sits right before the operator, as in -SIN30: operand
                                ' 1 stays empty and the minus is kept in front, so the term
                                ' becomes -0.5 after the function is computed.
                                If intPositionOperationTemp + objclsCollectionOperands.Item(enPreOperation).Length = intPositionOperatorExecute Then
                                    strOperand1Pre = ""
                                    strNotAllowedOperationSearchResult = strTerm.Substring(0, intPositionOperatorExecute)
                                ElseIf intPositionOperationTemp = 0 Then
                                    ' A minus at position 0 that is not adjacent is the sign of
                                    ' operand 1, which then runs from the start: -3 in -3*4.
                                    strOperand1Pre = strTerm.Substring(0, intPositionOperatorExecute)
                                Else
                                    ' A minus further inside: the operation before it is looked
                                    ' up, and when the position test below holds, that operation
                                    ' becomes the left boundary and the minus stays in operand 1
                                    ' as its sign; otherwise operand 1 starts right after the
                                    ' minus.
                                    Dim intPositionTemp = intPositionOperationTemp - 1
                                    SearchOperation(strTerm, intPositionTemp, False, False, enCheckOperation, intPositionTemp)
                                    If intPositionTemp + objclsCollectionOperands.Item(enPreOperation).Length = intPositionOperationTemp Then
                                        intPositionOperationTemp = intPositionTemp
                                        enPreOperation = enCheckOperation
                                    End If
                                    strOperand1Pre = strTerm.Substring(intPositionOperationTemp + objclsCollectionOperands.Item(enPreOperation).Length, intPositionOperatorExecute - (intPositionOperationTemp + objclsCollectionOperands.Item(enPreOperation).Length))
                                    strNotAllowedOperationSearchResult = strTerm.Substring(0, intPositionOperationTemp + objclsCollectionOperands.Item(enPreOperation).Length)
                                End If
                            Else
                                ' Any other earlier operation simply bounds operand 1: in 1+2*3
                                ' the * at 3 gets operand 1 = 2, and 1+ is kept aside.
                                strOperand1Pre = strTerm.Substring(intPositionOperationTemp + objclsCollectionOperands.Item(enPreOperation).Length, intPositionOperatorExecute - (intPositionOperationTemp + objclsCollectionOperands.Item(enPreOperation).Length))
                                strNotAllowedOperationSearchResult = strTerm.Substring(0, intPositionOperationTemp + objclsCollectionOperands.Item(enPreOperation).Length)
                            End If
                        End If
                    End If

                    ' Text from the next operation on, kept aside so it can follow the result when
                    ' the term is rebuilt.
                    Dim strNotAllowedOperationSearchResultPost As String = ""
                    'get next operation
                    If intPositionOperatorExecute = strTerm.Length - 1 Then
                        ' An operator in the last character position has nothing after it.
                        m_strError = strTerm
                        Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERAND2
                    End If
                    ' Searches forward from just past the operator, without precedence, for the
                    ' next operation; operand 2 ends there.
                    SearchOperation(strTerm, intPositionOperatorExecute + intOperationStringLength, True, False, enPostOperation, intPositionOperationTemp)
                    If enPostOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST Then
                        Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                    Else
                        ' No later operation: operand 2 runs to the end of the term and nothing
                        ' follows it.
                        If intPositionOperationTemp < 0 Then
                            intPositionOperationTemp = strTerm.Length
                            strOperand2Post = strTerm.Substring(intPositionOperatorExecute + intOperationStringLength)
                        Else
                            strOperand2Post = strTerm.Substring(intPositionOperatorExecute + intOperationStringLength, intPositionOperationTemp - (intPositionOperatorExecute + intOperationStringLength))
                            ' A minus directly after the operator is the sign of operand 2, as in
                            ' 3*-2, so the search continues past it and operand 2 becomes -2.
                            If intPositionOperationTemp = intPositionOperatorExecute + intOperationStringLength AndAlso enPostOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS Then
                                SearchOperation(strTerm, intPositionOperationTemp + 1, True, False, enPostOperation, intPositionOperationTemp)
                                If enPostOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST Then
                                    Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                                ElseIf intPositionOperationTemp < 0 Then
                                    intPositionOperationTemp = strTerm.Length
                                    strOperand2Post = strTerm.Substring(intPositionOperatorExecute + intOperationStringLength)
                                Else
                                    strOperand2Post = strTerm.Substring(intPositionOperatorExecute + intOperationStringLength, intPositionOperationTemp - (intPositionOperatorExecute + intOperationStringLength))
                                End If
                            End If
                            ' From the next operation to the end of the term; empty when operand 2
                            ' ran to the end.
                            strNotAllowedOperationSearchResultPost = strTerm.Substring(intPositionOperationTemp)
                        End If
                    End If

                    'calculate
                    intRetvalLocal = ExecuteOperation(enOperation, strOperand1Pre, strOperand2Post, strResultSingleTerm)

                    ' ExecuteOperation computed the single operation just above. Its codes: 1 and
                    ' 2 missing operands, 3 division by zero, 4 a function with a number before
                    ' it, 5 a minus with no left operand, 6 NaN, 7 infinity, 8 overflow, 9 and 10
                    ' too many separators in operand 1 or 2; anything else is a general
                    ' calculation error.
                    If intRetvalLocal <> 0 Then
                        If intRetvalLocal = 1 Then
                            m_strError = objclsCollectionOperands.Item(enOperation) + " " + strOperand2Post
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERAND1
                        ElseIf intRetvalLocal = 2 Then
                            m_strError = strOperand1Pre + " " + objclsCollectionOperands.Item(enOperation)
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERAND2
                        ElseIf intRetvalLocal = 3 Then
                            ' The detail joins operand 1, the operator and operand 2, e.g. 5/ 0
                            ' for 5/0.
                            m_strError = strOperand1Pre + objclsCollectionOperands.Item(enOperation) + " " + strOperand2Post
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.DIV_BY_ZERO
                        ElseIf intRetvalLocal = 4 Then
                            m_strError = strOperand1Pre + " " + objclsCollectionOperands.Item(enOperation)
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERATION
                        ElseIf intRetvalLocal = 5 Then

                            ' A minus with no left operand is accepted only when nothing surrounds
                            ' it in the term; then the inner loop ends with whatever result string
                            ' ExecuteOperation wrote.
                            If strNotAllowedOperationSearchResult.Length <> 0 Then
                                m_strError = objclsCollectionOperands.Item(enOperation) + " " + strOperand2Post
                                Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERAND1
                            ElseIf strNotAllowedOperationSearchResultPost.Length <> 0 Then
                                m_strError = objclsCollectionOperands.Item(enOperation) + " " + strOperand2Post
                                Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.MISSSING_OPERAND1
                            End If
                            boCalculateSingleTermFinish = True
                        ElseIf intRetvalLocal = 6 Then
                            m_strError = strOperand1Pre + objclsCollectionOperands.Item(enOperation) + " " + strOperand2Post
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.NOT_A_NUMBER
                        ElseIf intRetvalLocal = 7 Then
                            m_strError = strOperand1Pre + objclsCollectionOperands.Item(enOperation) + " " + strOperand2Post
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.INFINITY
                        ElseIf intRetvalLocal = 8 Then
                            m_strError = strOperand1Pre + objclsCollectionOperands.Item(enOperation) + " " + strOperand2Post
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.OVERFLOW
                        ElseIf intRetvalLocal = 9 Then
                            ' For separator errors only the offending operand is shown.
                            m_strError = strOperand1Pre
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.TOO_MANY_DECIMALCHAR_OPERAND
                        ElseIf intRetvalLocal = 10 Then
                            m_strError = strOperand2Post
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.TOO_MANY_DECIMALCHAR_OPERAND
                        Else
                            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
                        End If
                    End If
                    ' Rebuilds the term around the result: 2*7-1 becomes the empty prefix, 14, and
                    ' -1, that is 14-1.
                    strTerm = strNotAllowedOperationSearchResult + strResultSingleTerm + strNotAllowedOperationSearchResultPost
                Loop
                ' Puts the group's result in place of the brackets; the outer loop ends only when
                ' the group had nothing before or after it.
                strCalculatePara = strTermPre + strResultSingleTerm + strTermPost
                If strTermPre.Length = 0 AndAlso strTermPost.Length = 0 Then
                    boCalculateFinish = True
                End If
            Loop
            ' With no brackets and no operators left, the line itself is the result string.
            strResult = strCalculatePara 'calculation finished result available
            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            Return SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.CALCULATE
        End Try
    End Function

    Public Function GetResultInStringIfExist(ByVal strCalculation As String) As String
        Try
            If str.strIDEqual.Length > 0 Then
                Dim intPos As Integer = strCalculation.LastIndexOf(str.strIDEqual)
                If intPos >= 0 Then
                    strCalculation = strCalculation.Substring(intPos + 1)
                End If
            End If
            Return strCalculation
        Catch ex6 As Exception
            Return strCalculation
        End Try
    End Function

    ''' <summary>
    ''' Replaces every occurrence of one constant token with its value. The search runs in
    ''' strCalculateReplacePara, a shadow copy in which handled tokens are masked, and each hit is
    ''' cut from both strings at the same index; the shadow receives as many mask characters as the
    ''' value has, so both strings keep equal length and later indices still line up. Returns True
    ''' only when something was replaced.
    ''' </summary>
    Private Function ReplaceMathConstants(ByVal strOperationPara As String, ByRef strCalculateReplacePara As String, ByRef strCalculatePara As String) As Boolean
        Try
            Dim intPos As Integer
            Dim strReplaceChars As String
            Dim strValueTemp As String
            Dim intCount As Integer
            Dim boReplaceAvailable As Boolean
            Dim boReplaced As Boolean
            Dim enOperation As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP

            strValueTemp = ""
            boReplaceAvailable = False
            boReplaced = False
            enOperation = GetOperation(strOperationPara)
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PI_CONST Then
                boReplaceAvailable = True
                ' PI and E use the runtime's default string form of Math.PI and Math.E.
                strValueTemp = PI.ToString
            ElseIf enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.EULER_CONST Then
                boReplaceAvailable = True
                strValueTemp = Math.E.ToString
            ElseIf enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR1 Then
                boReplaceAvailable = True
                ' A user constant has its commas turned into points, and if it holds a whole line
                ' with an equal sign, only the part after it is used.
                ChangeCommaAndPoint(strValueTemp, PropReplaceVar1)
                strValueTemp = GetResultInStringIfExist(strValueTemp)
            ElseIf enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR2 Then
                boReplaceAvailable = True
                ChangeCommaAndPoint(strValueTemp, PropReplaceVar2)
                strValueTemp = GetResultInStringIfExist(strValueTemp)
            ElseIf enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.REPLACE_VAR3 Then
                boReplaceAvailable = True
                ChangeCommaAndPoint(strValueTemp, PropReplaceVar3)
                strValueTemp = GetResultInStringIfExist(strValueTemp)
            End If

            If boReplaceAvailable Then
                ' Works from the rightmost occurrence; each replaced spot is masked in the shadow
                ' copy, so the inserted digits cannot match again. Longer tokens were masked
                ' before this runs, so with the default tokens the E inside EXP is not replaced by
                ' Euler's number.
                intPos = strCalculateReplacePara.LastIndexOf(strOperationPara)
                Do Until intPos < 0
                    boReplaced = True

                    strCalculateReplacePara = strCalculateReplacePara.Remove(intPos, strOperationPara.Length)
                    strReplaceChars = ""
                    For intCount = 1 To strValueTemp.Length
                        strReplaceChars = strReplaceChars + str.strIDReplaceChar
                    Next
                    strCalculateReplacePara = strCalculateReplacePara.Insert(intPos, strReplaceChars)
                    strCalculatePara = strCalculatePara.Remove(intPos, strOperationPara.Length)
                    strCalculatePara = strCalculatePara.Insert(intPos, strValueTemp)

                    intPos = strCalculateReplacePara.LastIndexOf(strOperationPara)
                Loop
            End If
            Return boReplaced
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Computes one operation from operand strings and returns 0 with the result in strResult, or
    ''' an error code: 8 for an OverflowException, 101 for any other exception such as an operand
    ''' string that cannot be converted. Arithmetic runs in Decimal; powers, roots, logarithms and
    ''' trigonometry go through Double and are checked for NaN and infinity before being stored
    ''' back. For codes 1 to 7 strResult is still written, from a deResult that stayed 0.
    ''' </summary>
    Private Function ExecuteOperation(ByVal enOperation As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP, ByVal strOperand1 As String, ByVal strOperand2 As String, ByRef strResult As String) As Integer
        Try
            Dim boErrorOperand1 As Boolean
            Dim boErrorOperand2 As Boolean
            Dim dbGradInRadians As Double
            Dim intRetCode As Integer
            Dim boIntegerCalculationOK As Boolean
            Dim dbResultDouble As Double
            Dim deOperand1 As Decimal
            Dim deOperand2 As Decimal
            Dim deResult As Decimal

            intRetCode = 0
            boIntegerCalculationOK = False
            ' At most one comma and at most one point per operand; which operand fails decides
            ' between codes 9 and 10.
            If CheckCountDecimalChar(strOperand1) = False Then
                Return 9
            End If

            If CheckCountDecimalChar(strOperand2) = False Then
                Return 10
            End If

            ' The boErrorOperand flags are True when the operand is present; an empty operand
            ' counts as 0 and is reported by the checks below. A non-empty string goes through
            ' Visual Basic's implicit String-to-Decimal conversion, which throws for text it
            ' cannot read.
            If strOperand1.Length = 0 Then
                deOperand1 = 0
                boErrorOperand1 = False
            Else
                deOperand1 = strOperand1
                boErrorOperand1 = True
            End If

            If strOperand2.Length = 0 Then
                deOperand2 = 0
                boErrorOperand2 = False
            Else
                deOperand2 = strOperand2
                boErrorOperand2 = True
            End If

            ' Binary operators need both operands; when both are missing, the later check wins and
            ' the code is 2.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PLUS Then
                If boErrorOperand1 = False Then
                    intRetCode = 1
                End If
                If boErrorOperand2 = False Then
                    intRetCode = 2
                End If
                If intRetCode = 0 Then
                    deResult = deOperand1 + deOperand2
                End If
            End If

            ' A missing left operand of a minus gets its own code 5, which lets MakeCalculate
            ' treat a lone leading minus as a sign.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS Then
                If boErrorOperand1 = False Then
                    intRetCode = 5
                End If
                If boErrorOperand2 = False Then
                    intRetCode = 2
                End If
                If intRetCode = 0 Then
                    deResult = deOperand1 - deOperand2
                End If
            End If

            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MULT Then
                If boErrorOperand1 = False Then intRetCode = 1
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    deResult = deOperand1 * deOperand2
                End If
            End If

            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.DIV Then
                If boErrorOperand1 = False Then intRetCode = 1
                ' A missing divisor and a zero divisor both give code 3.
                If boErrorOperand2 = False OrElse deOperand2 = 0 Then intRetCode = 3
                If intRetCode = 0 Then
                    deResult = deOperand1 / deOperand2
                End If
            End If

            ' a%b takes b percent of a: 200%15 gives (15/100)*200 = 30.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PERCENT Then
                If boErrorOperand1 = False Then intRetCode = 1
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    deResult = (deOperand2 / 100) * deOperand1
                End If
            End If

            ' The Decimal remainder carries the sign of operand 1 and is moved up by operand 2
            ' when negative: for -7 and 3 the remainder is -1, then 3 + -1 = 2.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MODULO Then
                If boErrorOperand1 = False Then intRetCode = 1
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    ' Stored in a Double so the same NaN and infinity checks as the other
                    ' functions apply.
                    dbResultDouble = deOperand1 Mod deOperand2
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            If dbResultDouble < 0 Then
                                dbResultDouble = deOperand2 + dbResultDouble
                            End If
                            deResult = dbResultDouble
                        End If
                    End If
                End If
            End If

            ' Whole positive operands use repeated Decimal multiplication, which stays exact: 2
            ' POW 3 runs 2, 4, 8. A Decimal overflow in that loop is swallowed by the inner Catch,
            ' leaving boIntegerCalculationOK False so the Double path below runs instead.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.POW Then
                If boErrorOperand1 = False Then intRetCode = 1
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then

                    'try fast exponent calcution for integer numbers
                    Try
                        If deOperand1 = Math.Ceiling(deOperand1) AndAlso deOperand2 = Math.Ceiling(deOperand2) AndAlso deOperand1 > Decimal.Zero AndAlso deOperand2 > Decimal.Zero Then
                            Dim intCount As Integer
                            deResult = deOperand1
                            intCount = 1
                            ' Performs deOperand2 - 1 multiplications; an exponent of 1 leaves
                            ' operand 1 unchanged.
                            Do Until intCount >= deOperand2
                                deResult = deResult * deOperand1
                                intCount = intCount + 1
                            Loop
                            boIntegerCalculationOK = True
                        End If
                    Catch

                    End Try
                    ' Fractional, zero or negative operands use Double; a finite result beyond
                    ' Decimal's range throws OverflowException when stored in deResult, which
                    ' becomes code 8.
                    If boIntegerCalculationOK = False Then
                        dbResultDouble = Convert.ToDouble(deOperand1) ^ Convert.ToDouble(deOperand2)
                        If CheckDoubleNumber(dbResultDouble) = False Then
                            intRetCode = 6
                        Else
                            If CheckDoubleInfinity(dbResultDouble) = False Then
                                intRetCode = 7
                            Else
                                deResult = dbResultDouble
                            End If
                        End If
                    End If
                End If
            End If

            ' a EXP b is a times ten to the power b: 1.5 EXP 3 gives 1500.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.EXP Then
                If boErrorOperand1 = False Then intRetCode = 1
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Convert.ToDouble(deOperand1) * Math.Pow(10, Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                        End If
                    End If
                End If
            End If

            ' Prefix functions take only operand 2; text in front of SQRT, LOG or LN is code 1.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SQRT Then
                If boErrorOperand1 = True Then intRetCode = 1
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Sqrt(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                        End If
                    End If
                End If
            End If

            ' Base-10 logarithm; an operand of 0 gives negative infinity (code 7) and a negative
            ' operand NaN (code 6).
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LOG Then
                If boErrorOperand1 = True Then intRetCode = 1
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Log10(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                        End If
                    End If
                End If
            End If

            ' Natural logarithm, with the same edge cases as LOG.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LN Then
                If boErrorOperand1 = True Then intRetCode = 1
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Log(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                        End If
                    End If
                End If
            End If

            ' Degree-based: SIN 30 works on 30 degrees. A number in front of the function is code
            ' 4, reported as a missing operation. The result is rounded to C_ROUND_DECIMAL places.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SIN Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbGradInRadians = DegreeToRadians(deOperand2)
                    dbResultDouble = Math.Sin(dbGradInRadians)
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If

            ' Radian form: the operand goes to Math.Sin unchanged and the result is not rounded.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINR Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Sin(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                        End If
                    End If
                End If
            End If

            ' Degree-based cosine, rounded like SIN, so COS 90 gives 0.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COS Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbGradInRadians = DegreeToRadians(deOperand2)
                    dbResultDouble = Math.Cos(dbGradInRadians)
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If

            ' Radian cosine, unrounded.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSR Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Cos(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                        End If
                    End If
                End If
            End If

            ' Degree-based tangent; TAN 90 yields a large finite number, because the radian value
            ' for 90 degrees in Double is not exactly a right angle.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TAN Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbGradInRadians = DegreeToRadians(deOperand2)
                    dbResultDouble = Math.Tan(dbGradInRadians)
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If

            ' Radian tangent, unrounded.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANR Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Tan(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                        End If
                    End If
                End If
            End If

            ' Hyperbolic sine built from Math.Exp; the operand is treated as degrees and converted
            ' to radians first, like SIN.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINH Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbGradInRadians = DegreeToRadians(deOperand2)
                    dbResultDouble = (Math.Exp(dbGradInRadians) - Math.Exp(-dbGradInRadians)) / 2
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If

            ' Hyperbolic cosine, also from degrees converted to radians.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSH Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbGradInRadians = DegreeToRadians(deOperand2)
                    dbResultDouble = (Math.Exp(dbGradInRadians) + Math.Exp(-dbGradInRadians)) / 2
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If

            ' Hyperbolic tangent as the ratio of the two Exp expressions, from degrees converted
            ' to radians.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANH Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbGradInRadians = DegreeToRadians(deOperand2)
                    dbResultDouble = (Math.Exp(dbGradInRadians) - Math.Exp(-dbGradInRadians)) / (Math.Exp(dbGradInRadians) + Math.Exp(-dbGradInRadians))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = dbResultDouble
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If

            ' Inverse functions return degrees: ASIN 1 gives 90 after RadiansToDegree and
            ' rounding. An operand outside -1..1 makes Math.Asin return NaN, code 6.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ASIN Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Asin(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = RadiansToDegree(dbResultDouble)
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If

            ' ACOS 0 gives 90; operands outside -1..1 give NaN.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ACOS Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Acos(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = RadiansToDegree(dbResultDouble)
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If

            ' Any finite operand is valid; ATAN 1 gives 45.
            If enOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ATAN Then
                If boErrorOperand1 = True Then intRetCode = 4
                If boErrorOperand2 = False Then intRetCode = 2
                If intRetCode = 0 Then
                    dbResultDouble = Math.Atan(Convert.ToDouble(deOperand2))
                    If CheckDoubleNumber(dbResultDouble) = False Then
                        intRetCode = 6
                    Else
                        If CheckDoubleInfinity(dbResultDouble) = False Then
                            intRetCode = 7
                        Else
                            deResult = RadiansToDegree(dbResultDouble)
                            deResult = Math.Round(deResult, C_ROUND_DECIMAL)
                        End If
                    End If
                End If
            End If
            ' Formatted through the Decimal overload of NumberToString.
            strResult = NumberToString(deResult)

            Return intRetCode
        Catch exOverflow As OverflowException
            ' Decimal overflow in the arithmetic above, or when a Double result too large for
            ' Decimal is stored in deResult.
            Return 8
        Catch
            Return 101
        End Try
    End Function

    ''' <summary>
    ''' Converts through the Double's default string form parsed with NumberStyles.Float, which
    ''' accepts exponent notation such as 1E-05.
    ''' </summary>
    Private Function CTypeDoubleToDecimal(ByVal dbVal As Double) As Decimal
        Return Decimal.Parse(dbVal.ToString, Globalization.NumberStyles.Float)
    End Function

    ''' <summary>
    ''' Writes strSource into strResult with separators unified by intChangePointAndComma; the
    ''' target parameter comes first. Passing the same variable for both, as MakeCalculate does,
    ''' converts in place.
    ''' </summary>
    Private Sub ChangeCommaAndPoint(ByRef strResult As String, ByVal strSource As String)
        If intChangePointAndComma = 1 Then
            strResult = strSource.Replace(".", ",")
        Else
            strResult = strSource.Replace(",", ".")
        End If
    End Sub

    ''' <summary>
    ''' Formats with the general format and switches to 28 fixed decimals when that output contains
    ''' the exponent letter after its first character.
    ''' </summary>
    Private Function NumberToString(ByVal Result As Decimal) As String
        Try
            Dim strTemp As String
            strTemp = Result.ToString("G")
            If strTemp.IndexOf(SolvoRix.clsLineCalculator.C_EXPONENTIAL_WRITING_CHARACTER) > 0 Then
                strTemp = Result.ToString("F28")
            End If
            Return strTemp
        Catch
            Return Result.ToString("G")
        End Try
    End Function

    ''' <summary>
    ''' Removes trailing zeros only when a point or comma appears after the first character, then
    ''' removes a trailing separator: 12.500 becomes 12.5, 12.000 becomes 12, and 1200 stays as it
    ''' is. On an exception the input comes back unchanged.
    ''' </summary>
    Private Function NumberStringTrimLeftAfterPostDecimalPosition(ByVal strNumberPara As String) As String
        Try
            Dim strNumberTemp = strNumberPara
            Do Until strNumberTemp.EndsWith(C_ZERO) = False
                If strNumberTemp.IndexOf(C_POSSIBLE_POSTDECIMALPOINT_POINT) > 0 Then
                    strNumberTemp = strNumberTemp.Remove(strNumberTemp.Length - 1, 1)
                ElseIf strNumberTemp.IndexOf(C_POSSIBLE_POSTDECIMALPOINT_COMMA) > 0 Then
                    strNumberTemp = strNumberTemp.Remove(strNumberTemp.Length - 1, 1)
                Else
                    Exit Do
                End If
            Loop
            If strNumberTemp.EndsWith(C_POSSIBLE_POSTDECIMALPOINT_POINT) Then
                strNumberTemp = strNumberTemp.Remove(strNumberTemp.Length - 1, 1)
            End If
            If strNumberTemp.EndsWith(C_POSSIBLE_POSTDECIMALPOINT_COMMA) Then
                strNumberTemp = strNumberTemp.Remove(strNumberTemp.Length - 1, 1)
            End If
            Return strNumberTemp
        Catch
            Return strNumberPara
        End Try
    End Function

    ''' <summary>
    ''' Same rule for the Double results of the conversions, with 17 fixed decimals as the fallback.
    ''' </summary>
    Private Function NumberToString(ByVal Result As Double) As String
        Try
            Dim strTemp As String
            strTemp = Result.ToString("G")
            If strTemp.IndexOf(SolvoRix.clsLineCalculator.C_EXPONENTIAL_WRITING_CHARACTER) > 0 Then
                strTemp = Result.ToString("F17")
            End If
            Return strTemp
        Catch
            Return Result.ToString("G")
        End Try
    End Function

    ''' <summary>
    ''' Rounds a result string to the given decimal places and trims it. Math.Round on Decimal sends
    ''' halves to the even digit, so 2.345 to 2 places gives 2.34 and 2.355 gives 2.36. A place
    ''' count outside 0 to 28, which Math.Round rejects, or an unreadable string raises an exception
    ''' that is swallowed, leaving strResult unchanged. An empty string is left alone.
    ''' </summary>
    Private Sub CorrectionPostDecimalPositions(ByVal intPostDecimalPositionsPara As Integer, ByRef strResult As String)
        Try
            If strResult.Length = 0 Then
                Exit Sub
            End If
            Dim deResultTemp As Decimal
            deResultTemp = strResult
            ' Rounding also caps the scale, so e.g. 1.50000 rounded to 8 places keeps its trailing
            ' zeros for the trim step below.
            deResultTemp = Math.Round(deResultTemp, intPostDecimalPositionsPara)
            strResult = NumberToString(deResultTemp)
            strResult = NumberStringTrimLeftAfterPostDecimalPosition(strResult)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True when the operand has at most one comma and at most one point, counted separately: 1.5
    ''' and 1,2.5 pass, 1.2.3 fails. An empty operand passes.
    ''' </summary>
    Private Function CheckCountDecimalChar(ByVal strOperand As String) As Boolean
        Try
            If strOperand.Length = 0 Then
                Return True
            End If
            Dim intPosition As Integer
            Dim intCounter As Integer
            intCounter = 0
            intPosition = strOperand.IndexOf(",")
            Do Until intPosition < 0
                intCounter = intCounter + 1
                If intCounter > 1 Then
                    Return False
                End If
                strOperand = strOperand.Remove(intPosition, ",".Length)
                intPosition = strOperand.IndexOf(",")
            Loop
            intCounter = 0
            intPosition = strOperand.IndexOf(".")
            Do Until intPosition < 0
                intCounter = intCounter + 1
                If intCounter > 1 Then
                    Return False
                End If
                strOperand = strOperand.Remove(intPosition, ".".Length)
                intPosition = strOperand.IndexOf(".")
            Loop
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Radians times 180 over pi; Math.PI gives 180.
    ''' </summary>
    Private Function RadiansToDegree(ByVal rad As Double) As Double
        Try
            Return rad * (180 / Math.PI)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Degrees times pi over 180; 180 gives Math.PI. The Decimal input is converted to Double
    ''' first.
    ''' </summary>
    Private Function DegreeToRadians(ByVal grad As Decimal) As Double
        Try
            Return (Math.PI * Convert.ToDouble(grad)) / 180.0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' True when the value is a number; False only for NaN.
    ''' </summary>
    Private Function CheckDoubleNumber(ByVal dbNumer As Double) As Boolean
        Try
            If [Double].IsNaN(dbNumer) Then
                Return False
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the value is finite; positive and negative infinity both give False.
    ''' </summary>
    Private Function CheckDoubleInfinity(ByVal dbNumer As Double) As Boolean
        Try
            If [Double].IsInfinity(dbNumer) Then
                Return False
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function CeckNotAllowedOperations(ByVal strTerm As String, ByRef strError As String) As Integer
        Try
            'check the operators at the beginning of the string

            If strTerm.Length = 0 Then
                ' An empty term, e.g. from (), has no detail text.
                strError = ""
                Return 5
            End If
            Dim intPosition As Integer = -1
            Dim intPositionPre As Integer = -1
            Dim intPositionPrePre As Integer = -1
            Dim intPositionPre2 As Integer = -1

            Dim boCeckNotAllowedOperationsFinish As Boolean
            Dim strOperationPre As String = ""
            Dim strOperationNext As String = ""
            Dim strOperationPre2 As String = ""
            Dim strOperationPrePre2 As String = ""

            'check begin string
            intPosition = GetPositionNextOperation(strTerm, strOperationNext)
            ' A leading minus or prefix function is consumed up front and becomes the latest
            ' operation, so -3 and SQRT9 start validly; any other leading operator is left for the
            ' loop.
            If intPosition = 0 Then
                If strOperationNext = objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS) Then
                    strTerm = strTerm.Substring(intPosition + strOperationNext.Length)
                    intPositionPre2 = intPosition
                    strOperationPre = strOperationNext
                ElseIf NeedsOperationOtherOperationBetweenPreviousOperand(strOperationNext) Then
                    strTerm = strTerm.Substring(intPosition + strOperationNext.Length)
                    intPositionPre2 = intPosition
                    strOperationPre = strOperationNext
                End If
            End If

            boCeckNotAllowedOperationsFinish = False
            Do Until boCeckNotAllowedOperationsFinish
                intPosition = GetPositionNextOperation(strTerm, strOperationNext)
                ' No further operation: the whole term has been checked.
                If intPosition < 0 Then
                    'finished
                    boCeckNotAllowedOperationsFinish = True
                Else
                    ' Positions from here on are relative to the remaining text, so position 0
                    ' means this operation directly follows the previous one.
                    strTerm = strTerm.Substring(intPosition + strOperationNext.Length)
                    If intPosition = 0 Then
                        'pre and next next to each other
                        If NeedsOperationOtherOperationBetweenPreviousOperand(strOperationNext) = False Then
                            'combine pre and next
                            intPositionPrePre = intPositionPre
                            ' Shifts the chain back by one: the old latest becomes the second, the
                            ' second the third, and the new operation the latest. This happens
                            ' when the new operation is not a prefix function, or when the one
                            ' before it is not, e.g. * then SIN in 3*SIN30.
                            strOperationPrePre2 = strOperationPre2
                            intPositionPre = intPositionPre2
                            strOperationPre2 = strOperationPre
                            intPositionPre2 = intPosition
                            strOperationPre = strOperationNext
                        ElseIf NeedsOperationOtherOperationBetweenPreviousOperand(strOperationPre) = False Then
                            'combine pre and next
                            intPositionPrePre = intPositionPre
                            strOperationPrePre2 = strOperationPre2
                            intPositionPre = intPositionPre2
                            strOperationPre2 = strOperationPre
                            intPositionPre2 = intPosition
                            strOperationPre = strOperationNext
                        Else
                            ' Two prefix functions in a row, as in SQRTSIN30, replace the latest
                            ' without growing the chain, so nested functions pass.
                            intPositionPre2 = intPosition
                            strOperationPre = strOperationNext
                        End If
                        ' A chain of three is rejected: 3*--2 returns 3 with *--.
                        If intPositionPrePre <> -1 Then
                            'combined 3 operands are not allowd
                            strError = strOperationPrePre2 + strOperationPre2 + strOperationPre
                            Return 3
                        End If
                        ' Two chained: a trailing minus needs text after it (3*- gives 4 with *-),
                        ' and any other second operation has to be a prefix function.
                        If intPositionPre <> -1 Then
                            If strOperationPre = objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS) Then
                                If strTerm.Length = 0 Then
                                    'check operand on right side of minus
                                    strError = strOperationPrePre2 + strOperationPre2 + strOperationPre
                                    Return 4
                                End If
                            Else
                                If NeedsOperationOtherOperationBetweenPreviousOperand(strOperationPre) = False Then
                                    strError = strOperationPrePre2 + strOperationPre2 + strOperationPre
                                    Return 2
                                End If
                            End If
                        End If
                    Else
                        ' A prefix function after a number, while no operation has been seen yet
                        ' in this term, has no operator between them: 3SIN30 gives 6 with SIN.
                        If NeedsOperationOtherOperationBetweenPreviousOperand(strOperationNext) Then
                            If intPositionPre2 < 0 Then
                                strError = strOperationNext
                                Return 6
                            End If
                        End If

                        ' A number separated the operations, so the chain restarts with this
                        ' operation alone.
                        intPositionPrePre = -1
                        strOperationPrePre2 = ""
                        intPositionPre = -1
                        strOperationPre2 = ""
                        intPositionPre2 = intPosition
                        strOperationPre = strOperationNext
                    End If
                End If
            Loop

            Return 0
        Catch
            strError = ""
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' True for the prefix functions that take only a right operand: SQRT, LOG, LN and the
    ''' trigonometric, hyperbolic and inverse functions. POW, EXP, MOD and the percent token are
    ''' binary and give False.
    ''' </summary>
    Private Function NeedsOperationOtherOperationBetweenPreviousOperand(ByVal strOperation As String) As Boolean
        Try
            Dim boRetval As Boolean = False
            Select Case GetOperation(strOperation)
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SQRT
                    boRetval = True
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LOG, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LN
                    boRetval = True
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SIN, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COS, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TAN
                    boRetval = True
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINR, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSR, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANR
                    boRetval = True
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINH, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSH, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANH
                    boRetval = True
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ASIN, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ACOS, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ATAN
                    boRetval = True
            End Select
            Return boRetval
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the earliest occurrence of any token in the term and returns its position with the
    ''' token in strOperation, or -1 when none occurs. On equal positions the earlier list entry,
    ''' the longer token, wins, so SINR30 reports SINR rather than SIN.
    ''' </summary>
    Private Function GetPositionNextOperation(ByVal strTerm As String, ByRef strOperation As String) As Integer
        Try
            Dim intPositionFound As Integer
            Dim i As Integer
            Dim intPositionFoundTemp As Integer

            intPositionFound = -1
            For i = 0 To Me.objclsCollectionOperandsSortedByLength.Count - 1
                intPositionFoundTemp = strTerm.IndexOf(Me.objclsCollectionOperandsSortedByLength.Item(i))
                If intPositionFoundTemp >= 0 Then
                    If intPositionFound = -1 Then
                        intPositionFound = intPositionFoundTemp
                        strOperation = Me.objclsCollectionOperandsSortedByLength.Item(i)
                    Else
                        If intPositionFoundTemp < intPositionFound Then
                            intPositionFound = intPositionFoundTemp
                            strOperation = Me.objclsCollectionOperandsSortedByLength.Item(i)
                        End If
                    End If
                End If
            Next
            Return intPositionFound
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Called by SearchOperation when the token under examination is a minus, to pass over minus
    ''' signs that are signs rather than subtractions. A minus at position 0 is recorded in
    ''' boOperationMinusAtPosition0 and the next minus is taken instead; then, while the current
    ''' minus follows a character other than a digit or separator, it is masked and the next minus
    ''' is examined. When no further minus exists, the sort class becomes NON so the caller ignores
    ''' it.
    ''' </summary>
    Private Sub SearchOperationMinusSpecialHandling(ByVal strTerm As String, ByVal intCount As Integer, ByVal intStartPosition As Integer, ByRef intPositionTemp As Integer, ByRef boOperationMinusAtPosition0 As Boolean, ByRef intMathOperationTypTemp As Integer, ByRef enOperationTemp As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP)
        Try
            ' A minus at the very start of the search text is recorded, and the next minus in the
            ' term becomes the one under examination.
            If CheckMinusAtPosition0(enOperationTemp, intPositionTemp) Then
                boOperationMinusAtPosition0 = True
                Try
                    intPositionTemp = strTerm.IndexOf(Me.objclsCollectionOperandsSortedByLength.Item(intCount))
                    If intPositionTemp >= 0 Then
                        ReplaceOperationInTerm(Me.objclsCollectionOperandsSortedByLength.Item(intCount), intPositionTemp, strTerm)
                        intPositionTemp = intPositionTemp + intStartPosition
                        enOperationTemp = GetOperation((Me.objclsCollectionOperandsSortedByLength.Item(intCount)))
                        intMathOperationTypTemp = GetMathOperationSort((enOperationTemp))
                    Else
                        intMathOperationTypTemp = SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.NON
                    End If
                Catch
                    intMathOperationTypTemp = SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.NON
                End Try
            End If

            ' Skips over signs: in 3*-2 the minus follows * and is dropped as a candidate.
            Do Until Not CheckMinusAsMathPreSign(enOperationTemp, intPositionTemp, strTerm)
                ReplaceOperationInTerm(Me.objclsCollectionOperandsSortedByLength.Item(intCount), intPositionTemp, strTerm)
                Try
                    intPositionTemp = strTerm.IndexOf(Me.objclsCollectionOperandsSortedByLength.Item(intCount))
                    If intPositionTemp >= 0 Then
                        ReplaceOperationInTerm(Me.objclsCollectionOperandsSortedByLength.Item(intCount), intPositionTemp, strTerm)
                        intPositionTemp = intPositionTemp + intStartPosition
                        enOperationTemp = GetOperation((Me.objclsCollectionOperandsSortedByLength.Item(intCount)))
                        intMathOperationTypTemp = GetMathOperationSort((enOperationTemp))
                    Else
                        intMathOperationTypTemp = SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.NON
                    End If
                Catch
                    intMathOperationTypTemp = SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.NON
                End Try
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True when the operation is a minus whose preceding character is not a digit or separator:
    ''' 4-1 gives False, while 3*-2 gives True at its minus. A minus at position 0 makes Substring
    ''' throw, and the Catch returns False.
    ''' </summary>
    Private Function CheckMinusAsMathPreSign(ByVal enOperationTemp As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP, ByVal intPositionTemp As Integer, ByVal strTerm As String) As Boolean
        Try
            If enOperationTemp <> SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS Then
                Return False
            End If
            Dim strPreChar As String = strTerm.Substring(intPositionTemp - 1, 1)
            If C_ALLOWEDFIXCHARSIN_TERM.IndexOf(strPreChar) >= 0 Then
                Return False
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Locates an operation in strTerm and returns it with its position in the full term, NON with
    ''' -1 when there is none, or LAST when an exception occurs. With boNext it looks at the text
    ''' from intStartPosition on, otherwise at the text before it. Each occurrence of each token is
    ''' masked as it is visited, longest tokens first, so a shorter token inside a longer one is
    ''' never seen.
    ''' </summary>
    Private Sub SearchOperation(ByVal strTerm As String, ByVal intStartPosition As Integer, ByVal boNext As Boolean, ByVal boMathOrder As Boolean, ByRef enOperationPara As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP, ByRef intPositionOperatorExecutePara As Integer)
        Try
            Dim boOperationMinusAtPosition0 As Boolean = False
            Dim enOperationTemp As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON

            enOperationPara = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON
            intPositionOperatorExecutePara = -1

            Dim intCount As Integer
            Dim intMathOperationTyp As Integer = -1
            Dim intMathOperationTypTemp As Integer
            Dim strOperation As String = ""
            Dim intPositionTemp As Integer
            Dim intPosition As Integer = -1

            ' With precedence, a higher ENUM_MATHOPERATIONSORT_TYP class wins. Among equal
            ' classes, function-class operators pick the rightmost and all others the leftmost, so
            ' 10-2-3 runs 10-2 first and 2POW3POW2 runs 3POW2 first.
            If boNext Then
                If intStartPosition >= strTerm.Length Then
                    'no operator found
                    enOperationPara = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON
                    intPositionOperatorExecutePara = -1
                    Exit Sub
                Else
                    intPosition = -1
                    ' Works on the text from intStartPosition on; strTerm is ByVal, so masking
                    ' here never reaches the caller's term.
                    strTerm = strTerm.Substring(intStartPosition)
                    For intCount = 0 To Me.objclsCollectionOperandsSortedByLength.Count - 1
                        intPositionTemp = strTerm.IndexOf(Me.objclsCollectionOperandsSortedByLength.Item(intCount))
                        Do Until intPositionTemp < 0
                            ReplaceOperationInTerm(Me.objclsCollectionOperandsSortedByLength.Item(intCount), intPositionTemp, strTerm)
                            ' Positions found in the cut text are shifted back to positions in the
                            ' full term.
                            intPositionTemp = intPositionTemp + intStartPosition
                            If boMathOrder Then
                                enOperationTemp = GetOperation((Me.objclsCollectionOperandsSortedByLength.Item(intCount)))
                                intMathOperationTypTemp = GetMathOperationSort((enOperationTemp))
                                If enOperationTemp = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS Then
                                    ' A minus may be a sign; the helper either moves on to a later
                                    ' minus that is a real subtraction or marks it as no
                                    ' candidate.
                                    SearchOperationMinusSpecialHandling(strTerm, intCount, intStartPosition, intPositionTemp, boOperationMinusAtPosition0, intMathOperationTypTemp, enOperationTemp)
                                End If

                                ' Non-executable tokens such as brackets and constants have class
                                ' NON and are never chosen here.
                                If intMathOperationTypTemp > SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.NON Then
                                    If intMathOperationTypTemp > intMathOperationTyp Then
                                        intMathOperationTyp = intMathOperationTypTemp
                                        intPosition = intPositionTemp
                                        strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                                    ElseIf intMathOperationTypTemp = intMathOperationTyp Then
                                        If intPosition = -1 Then
                                            intMathOperationTyp = intMathOperationTypTemp
                                            intPosition = intPositionTemp
                                            strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                                        ElseIf intMathOperationTypTemp = SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MATHFUNCTION Then
                                            If intPositionTemp > intPosition Then
                                                intMathOperationTyp = intMathOperationTypTemp
                                                intPosition = intPositionTemp
                                                strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                                            End If
                                        Else
                                            If intPositionTemp < intPosition Then
                                                intMathOperationTyp = intMathOperationTypTemp
                                                intPosition = intPositionTemp
                                                strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Without precedence the smallest position, the first operation after
                            ' intStartPosition, wins.
                            If boMathOrder = False AndAlso intPositionTemp >= 0 Then
                                If intPosition = -1 Then
                                    intPosition = intPositionTemp
                                    strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                                Else
                                    If intPositionTemp < intPosition Then
                                        intPosition = intPositionTemp
                                        strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                                    End If
                                End If
                            End If
                            ' The occurrence just handled is masked, so this finds the next one
                            ' and the loop ends when none remain.
                            intPositionTemp = strTerm.IndexOf(Me.objclsCollectionOperandsSortedByLength.Item(intCount))
                        Loop
                    Next
                End If
            End If
            ' The backward search works on the text before intStartPosition; nothing lies before
            ' position 0.
            If boNext = False Then
                intPosition = -1
                If intStartPosition = 0 Then
                    'no operator found
                    enOperationPara = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON
                    intPositionOperatorExecutePara = -1
                    Exit Sub
                Else
                    strTerm = strTerm.Substring(0, intStartPosition)
                    For intCount = 0 To Me.objclsCollectionOperandsSortedByLength.Count - 1
                        ' LastIndexOf combined with masking walks the occurrences from right to
                        ' left.
                        intPositionTemp = strTerm.LastIndexOf(Me.objclsCollectionOperandsSortedByLength.Item(intCount))
                        Do Until intPositionTemp < 0
                            ReplaceOperationInTerm(Me.objclsCollectionOperandsSortedByLength.Item(intCount), intPositionTemp, strTerm)
                            If boMathOrder Then
                                enOperationTemp = GetOperation((Me.objclsCollectionOperandsSortedByLength.Item(intCount)))
                                intMathOperationTypTemp = GetMathOperationSort((enOperationTemp))
                                If CheckMinusAtPosition0(enOperationTemp, intPositionTemp) Then
                                    boOperationMinusAtPosition0 = True
                                ElseIf intMathOperationTypTemp > intMathOperationTyp Then
                                    intMathOperationTyp = intMathOperationTypTemp
                                    intPosition = intPositionTemp
                                    strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                                ElseIf (intMathOperationTypTemp = intMathOperationTyp AndAlso intPositionTemp > intPosition) Then
                                    intMathOperationTyp = intMathOperationTypTemp
                                    intPosition = intPositionTemp
                                    strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                                End If
                            End If
                            ' The largest position wins, i.e. the operation nearest to
                            ' intStartPosition.
                            If boMathOrder = False AndAlso intPositionTemp > intPosition Then
                                intPosition = intPositionTemp
                                strOperation = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                            End If
                            intPositionTemp = strTerm.LastIndexOf(Me.objclsCollectionOperandsSortedByLength.Item(intCount))
                        Loop
                    Next
                End If
            End If

            ' No candidate: a minus seen at position 0 is reported as MINUS at 0, which
            ' MakeCalculate treats as a sign and searches past.
            enOperationPara = GetOperation(strOperation)
            If enOperationPara = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON Then
                If boOperationMinusAtPosition0 = True Then
                    enOperationPara = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS
                    intPositionOperatorExecutePara = 0
                Else
                    intPositionOperatorExecutePara = -1
                End If
            Else
                intPositionOperatorExecutePara = intPosition
            End If

        Catch
            ' LAST signals the failure; MakeCalculate turns it into a calculation error.
            enOperationPara = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST
        End Try
    End Sub

    ''' <summary>
    ''' True only for a minus at position 0.
    ''' </summary>
    Private Function CheckMinusAtPosition0(ByVal enOperationTemp As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP, ByVal intPosition As Integer) As Boolean
        Try
            If enOperationTemp = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS AndAlso intPosition = 0 Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites one token occurrence with the mask character, one per token character, keeping
    ''' the term's length and every other position unchanged: 3*SIN30 with SIN at 2 becomes 3*RRR30
    ''' with the default mask.
    ''' </summary>
    Private Sub ReplaceOperationInTerm(ByVal strOperation As String, ByVal intPosition As Integer, ByRef strTerm As String)
        Try
            Dim strTemp As String
            strTemp = strTerm.Substring(0, intPosition)
            Dim intCount As Integer
            For intCount = 1 To strOperation.Length
                strTemp = strTemp + str.strIDReplaceChar
            Next
            strTemp = strTemp + strTerm.Substring(intPosition + strOperation.Length)
            strTerm = strTemp
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Maps a token back to its operation through its index in objclsCollectionOperands: an empty
    ''' string gives NON, and a token that is not in the list gives LAST.
    ''' </summary>
    Public Function GetOperation(ByVal strOperationPara As String) As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP
        Try
            Dim i As Integer
            GetOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST
            If strOperationPara.Length = 0 Then
                GetOperation = SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.NON
                Exit Function
            End If
            ' Index 0 holds the empty entry and empty input has already returned, so only indices
            ' above 0 are taken as operations.
            i = objclsCollectionOperands.IndexOf(strOperationPara)
            If i > 0 Then
                GetOperation = CType(i, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP)
            End If
        Catch
            Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST
        End Try
    End Function

    ''' <summary>
    ''' Precedence class per operation: plus and minus lowest, multiply and divide next, and
    ''' percent, modulo, powers, roots, logarithms and trigonometry together in the highest class.
    ''' Brackets, constants, NON and LAST give NON.
    ''' </summary>
    Private Function GetMathOperationSort(ByVal enOperationPara As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP) As Integer
        Try
            Select Case enOperationPara
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PLUS
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MINUS_PLUS
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.DIV, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MULT
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MULT_DIV
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.PERCENT, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MODULO, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.POW, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.EXP, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SQRT
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MATHFUNCTION
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LOG, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.LN
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MATHFUNCTION
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SIN, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COS, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TAN
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MATHFUNCTION
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINR, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSR, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANR
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MATHFUNCTION
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.SINH, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.COSH, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.TANH
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MATHFUNCTION
                Case SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ASIN, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ACOS, SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.ATAN
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.MATHFUNCTION
                Case Else
                    Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.NON
            End Select
        Catch
            Return SolvoRix.clsLineCalculator.ENUM_MATHOPERATIONSORT_TYP.NON
        End Try
    End Function

    ''' <summary>
    ''' Collects each distinct character of every token after the number characters, then adds a
    ''' space and the equal token; with the default tokens a letter such as S enters once even
    ''' though several tokens use it. Must run after InitclsCollectionOperands.
    ''' </summary>
    Private Sub BuildStringAllowedChars()
        Try
            Dim intCountI As Integer
            Dim intCountJ As Integer
            Dim intPosition As Integer
            m_strAllowedChars = C_ALLOWEDFIXCHARSIN_TERM
            For intCountI = 0 To Me.objclsCollectionOperands.Count - 1
                For intCountJ = 0 To Me.objclsCollectionOperands.Item(intCountI).Length - 1
                    intPosition = m_strAllowedChars.IndexOf(Me.objclsCollectionOperands.Item(intCountI).Chars(intCountJ))
                    If intPosition < 0 Then
                        m_strAllowedChars = m_strAllowedChars + CStr(Me.objclsCollectionOperands.Item(intCountI).Chars(intCountJ))
                    End If
                Next
            Next
            m_strAllowedChars = m_strAllowedChars + " "
            m_strAllowedChars = m_strAllowedChars + str.strIDEqual
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Filters a line character by character against m_strAllowedChars, comparing the uppercased
    ''' character but keeping the original. strCalculatePara receives the allowed characters,
    ''' strErrorPara the removed ones, and intPositonFirstNotAllowedChar the index of the first
    ''' removed one, or 0 when none. Returns 1 if anything was removed, 0 if not, 3 on an exception.
    ''' E.g. 2#+3 keeps 2+3 and reports # at 1.
    ''' </summary>
    Public Function CeckNotAllowedChars(ByRef strCalculatePara As String, ByRef strErrorPara As String, ByRef intPositonFirstNotAllowedChar As Integer) As Integer
        Try
            Dim intCount As Integer
            Dim intRet As Integer
            Dim strCalculationString As String
            Dim strCalculationStringError As String
            Dim boFirstError As Boolean
            boFirstError = False
            strCalculationString = ""
            strCalculationStringError = ""
            intPositonFirstNotAllowedChar = 0
            For intCount = 0 To strCalculatePara.Length - 1
                ' Only single characters are checked here, so letters are accepted in any order as
                ' long as some token contains them.
                intRet = m_strAllowedChars.IndexOf(Char.ToUpper(strCalculatePara.Chars(intCount)))
                If intRet < 0 Then
                    If boFirstError = False Then
                        intPositonFirstNotAllowedChar = intCount
                        boFirstError = True
                    End If
                    strCalculationStringError = strCalculationStringError + strCalculatePara.Chars(intCount)
                Else
                    strCalculationString = strCalculationString + strCalculatePara.Chars(intCount)
                End If
            Next
            strCalculatePara = strCalculationString
            strErrorPara = strCalculationStringError
            If strCalculationStringError.Length > 0 Then
                Return 1
            End If
            Return 0
        Catch
            Return 3
        End Try
    End Function

    ''' <summary>
    ''' Replaces constants and user variables in strCalculatePara with their values and checks that
    ''' nothing else is left over. A shadow copy is masked token by token, longest first and then
    ''' the single number characters; once the mask characters are removed, any remainder consists
    ''' of characters no token or number accounts for and is returned in strErrorPara with code 1.
    ''' Returns 0 when nothing remains and 99 on an exception. E.g. 2#3 leaves #.
    ''' </summary>
    Private Function CeckDeepNotAllowedCharsAndReplaceMathConstant(ByRef strCalculatePara As String, ByRef strErrorPara As String) As Integer
        Try
            Dim strCalculateReplace As String
            Dim intCount As Integer
            Dim boRet As Boolean
            Dim strReplaceChars As String
            Dim intCountJ As Integer

            strCalculateReplace = strCalculatePara
            For intCount = 0 To Me.objclsCollectionCheckAllowedChars.Count - 1
                boRet = ReplaceMathConstants(Me.objclsCollectionCheckAllowedChars.Item(intCount), strCalculateReplace, strCalculatePara)
                ' A non-constant token is masked everywhere at once; a constant that was replaced
                ' is already masked by ReplaceMathConstants.
                If boRet = False Then
                    strReplaceChars = ""
                    For intCountJ = 1 To Me.objclsCollectionCheckAllowedChars.Item(intCount).Length
                        strReplaceChars = strReplaceChars + str.strIDReplaceChar
                    Next
                    strCalculateReplace = strCalculateReplace.Replace(Me.objclsCollectionCheckAllowedChars.Item(intCount), strReplaceChars)
                End If
            Next
            ' All mask characters are removed together; what stays is the set of characters not
            ' accounted for.
            strCalculateReplace = strCalculateReplace.Replace(str.strIDReplaceChar, "")
            If strCalculateReplace.Length = 0 Then
                Return 0
            End If
            strErrorPara = strCalculateReplace
            Return 1
        Catch
            Return 99
        End Try
    End Function


    ''' <summary>
    ''' Counts the first character of the open and close bracket tokens across the line: 0 when the
    ''' counts match, 1 when more open, 2 when more close, 3 on an exception. E.g. ((1+2) gives 1.
    ''' </summary>
    Private Function CeckBrackets(ByVal strCalculatePara As String) As Integer
        Try
            Dim intCount As Integer
            intBracketsOpen = 0
            intBracketsClose = 0
            For intCount = 0 To strCalculatePara.Length - 1
                If Me.objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_OPEN).Chars(0) = strCalculatePara.Chars(intCount) Then
                    intBracketsOpen = intBracketsOpen + 1
                ElseIf Me.objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.BRACKETS_CLOSE).Chars(0) = strCalculatePara.Chars(intCount) Then
                    intBracketsClose = intBracketsClose + 1
                End If
            Next
            If intBracketsOpen = intBracketsClose Then
                Return 0
            End If
            If intBracketsOpen > intBracketsClose Then
                Return 1
            End If
            If intBracketsOpen < intBracketsClose Then
                Return 2
            End If
        Catch
            Return 3
        End Try
    End Function

    ''' <summary>
    ''' Stored user settings with their defaults: 8 decimal places, both flags at 0 and empty user
    ''' constants. MyInit passes an instance to ReadUserData and WriteLineCalculatorSettings passes
    ''' it to WriteUserData, both with LineCalculator.XML.
    ''' </summary>
    Private Class LineCalculator_Settings
        Public intPostDecimalPositions As Integer = 8
        Public intOnCalculationSpeakResultOnly As Integer = 0
        Public intOutputCommaInPlaceOfPoint As Integer = 0
        ''init with default values
        Public strReplaceVar1Value As String = ""
        Public strReplaceVar2Value As String = ""
        Public strReplaceVar3Value As String = ""
    End Class


    ''' <summary>
    ''' Default tokens and messages, overwritten field by field by LocalizeStrings in MyInit. Tokens
    ''' have to be uppercase to match, because MakeCalculate uppercases the line before any search.
    ''' </summary>
    Public Class LineCalculator_Strings

        Public strIDDiv As String = "/"
        Public strIDMult As String = "*"
        Public strIDPlus As String = "+"
        Public strIDMinus As String = "-"
        ''' <summary>
        ''' POW and EXP are binary: 2POW3 gives 8 and 1.5EXP3 gives 1500; SQRT, LOG, LN and the
        ''' trigonometric tokens take only a right operand, as in SQRT9.
        ''' </summary>
        Public strIDPow As String = "POW"
        Public strIDExp As String = "EXP"
        Public strIDSqrt As String = "SQRT"
        Public strIDLog As String = "LOG"
        Public strIDLn As String = "LN"
        Public strIDSin As String = "SIN"
        Public strIDCos As String = "COS"
        Public strIDTan As String = "TAN"
        ''' <summary>
        ''' The R forms take radians; the plain and H forms take degrees, and the A forms return
        ''' degrees.
        ''' </summary>
        Public strIDSinR As String = "SINR"
        Public strIDCosR As String = "COSR"
        Public strIDTanR As String = "TANR"
        Public strIDSinH As String = "SINH"
        Public strIDCosH As String = "COSH"
        Public strIDTanH As String = "TANH"
        Public strIDASin As String = "ASIN"
        Public strIDACos As String = "ACOS"
        Public strIDATan As String = "ATAN"

        Public strIDPercent As String = "%"
        Public strIDModulo As String = "MOD"

        ''' <summary>
        ''' User-constant tokens, replaced by the matching PropReplaceVar value before evaluation.
        ''' </summary>
        Public strIDReplaceVar1 As String = "X"
        Public strIDReplaceVar2 As String = "Y"
        Public strIDReplaceVar3 As String = "Z"

        Public strIDPi As String = "PI"
        ''' <summary>
        ''' The single letter E is replaced by Euler's number wherever it is not part of a longer
        ''' token that was masked first, such as EXP.
        ''' </summary>
        Public strIDEuler As String = "E"
        Public strIDBracketOpen As String = "("
        Public strIDBracketClose As String = ")"

        ''' <summary>
        ''' Mask character: runs of it mark text that a search has already handled, and
        ''' CeckDeepNotAllowedCharsAndReplaceMathConstant removes all of it before its leftover
        ''' check.
        ''' </summary>
        Public strIDReplaceChar As String = "R"
        ''' <summary>
        ''' GetResultInStringIfExist skips one character past this token, so it is taken as a single
        ''' character there.
        ''' </summary>
        Public strIDEqual As String = "="
        Public strIDEqualSpeak As String = "="

        ''' <summary>
        ''' Spoken replacements for the separators in Make_SpeakStringCaclulationLine, applied only
        ''' when the spoken word differs from the symbol.
        ''' </summary>
        Public strIDPoint As String = "."
        Public strIDPointSpeak As String = "point"
        Public strIDComma As String = ","
        Public strIDCommaSpeak As String = "comma"

        ''' <summary>
        ''' Spoken forms placed into objclsCollectionOperandsSpeaking by
        ''' Fill_CollectionOperandsSpeaking.
        ''' </summary>
        Public strIDSpeakBracketOpen As String = "("
        Public strIDSpeakBracketClose As String = ")"
        Public strIDSpeakReplaceVar1 As String = "X"
        Public strIDSpeakReplaceVar2 As String = "Y"
        Public strIDSpeakReplaceVar3 As String = "Z"
        Public strIDSpeakPI As String = "PI"
        Public strIDSpeakEULER As String = "E"
        Public strIDSpeakDIV As String = "divided by"
        Public strIDSpeakMINUS As String = "-"
        Public strIDSpeakMULT As String = "multiplied"
        Public strIDSpeakPLUS As String = "+"
        Public strIDSpeakPERCENT As String = "PERCENT"
        Public strIDSpeakMODULO As String = "MODULO"
        Public strIDSpeakPOWER As String = "POWER"
        Public strIDSpeakEXP As String = "exponential"

        Public strIDSpeakSQRT As String = "square root of"
        Public strIDSpeakLOG As String = "logarithm"
        Public strIDSpeakLN As String = "natural logarithm"
        Public strIDSpeakSIN As String = "sine"
        Public strIDSpeakCOS As String = "cosine"
        Public strIDSpeakTAN As String = "tangent"

        Public strIDSpeakSINR As String = "sine radian"
        Public strIDSpeakCOSR As String = "cosine radian"
        Public strIDSpeakTANR As String = "tangent radian"
        Public strIDSpeakSINH As String = "hyperbolic sine"
        Public strIDSpeakCOSH As String = "hyperbolic cosine"
        Public strIDSpeakTANH As String = "hyperbolic tangent"
        Public strIDSpeakASIN As String = "arc sine"
        Public strIDSpeakACOS As String = "arc cosine"
        Public strIDSpeakATAN As String = "arc tangent"

        ''' <summary>
        ''' Message texts chosen in Calculate and MakeConversion and followed by the detail text.
        ''' </summary>
        Public strErrorGeneral As String = "error"
        Public strErrorCalculation As String = "error on calculate"
        Public strErrorCharNotAllowed As String = "error not allowed char"
        Public strErrorTooManyBracketsOpen As String = "error too many open Brackets"
        Public strErrorTooManyBracketsClose As String = "error too many close Brackets"
        Public strErrorMissingBracketOpen As String = "error missing open Bracket"
        Public strErrorMissingBracketClose As String = "error missing close Bracket"
        Public strErrorMissingOperand1 As String = "error missing operand 1"
        Public strErrorMissingOperand2 As String = "error missing operand 2"
        Public strErrorTooManyDecimalCharOperand As String = "error too many commas or points in the operand"
        Public strErrorMissingOperation As String = "error missing operation"
        Public strErrorOperationNotAllowed As String = "error operation sequence"
        Public strErrorEmptyTerm As String = "error empty term"
        Public strErrorNotANumber As String = "error result is not a number"
        Public strErrorInfinity As String = "error result is infinity"
        Public strErrorOverflow As String = "error overflow by calculation"
        Public strErrorDivByZero As String = "error division by zero"

        Public strSpeachMessageClearCalculatorLine As String = "calculator line cleared"
        Public strSpeachMessageNotAllowedChar As String = "not allowed character"
        Public strSpeachMessageClearCharacter As String = "cleared"
        Public strSpeachMessageInsertMemoryEntry As String = "caculator line inserted into memory list"
        Public strSpeachMessageMemoryPlus As String = "added to memory value"
        Public strSpeachMessageMemoryMinus As String = "subtracted from memory value"
        Public strSpeachMessageClearMemoryList As String = "memory list cleared"
        Public strSpeachMessageClearListWithCalculationAndResult As String = "calculator line list cleared"
        Public strSpeachMessageInsertReplaceVar As String = "user constant inserted"
        Public strSpeachMessageSpeakReplaceVar As String = "user constant"
        Public strSpeachMessageCopyIntoClipboard As String = "is inserted into clipboard"
        Public strSpeachMessageLastMemoryEntry As String = "last memory entry"
        Public strSpeachMessageSetAndCleared As String = "set and cleared "

        Public strApplicationLineCalculator As String = "line calculator"
    End Class

#Region "UserVariables"
    ''' <summary>
    ''' User constant for the first replace token; it reads and writes the shared settings
    ''' structure, so the value is common to all instances and is what ReplaceMathConstants inserts.
    ''' </summary>
    Public Property PropReplaceVar1() As String
        Get
            Return structLineCalculatorSettings.strReplaceVar1Value
        End Get
        Set(ByVal Value As String)
            structLineCalculatorSettings.strReplaceVar1Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Same for the second replace token.
    ''' </summary>
    Public Property PropReplaceVar2() As String
        Get
            Return structLineCalculatorSettings.strReplaceVar2Value
        End Get
        Set(ByVal Value As String)
            structLineCalculatorSettings.strReplaceVar2Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Same for the third replace token.
    ''' </summary>
    Public Property PropReplaceVar3() As String
        Get
            Return structLineCalculatorSettings.strReplaceVar3Value
        End Get
        Set(ByVal Value As String)
            structLineCalculatorSettings.strReplaceVar3Value = Value
        End Set
    End Property

#End Region

#Region "Conversions"

    ''' <summary>
    ''' Converts via the Decimal-based DegreeToRadians; 180 gives the value of Math.PI. Every helper
    ''' below converts its string with Visual Basic's implicit conversion, and a string it cannot
    ''' read throws, which the Catch reports as ERROR_UNKNOWN.
    ''' </summary>
    Private Sub MakeConversion_DegreeInRadians(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim dbTemp As Double
            Dim deTemp As Decimal
            deTemp = strConversionPara
            dbTemp = DegreeToRadians(deTemp)
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' Converts in Double; Math.PI as input gives 180.
    ''' </summary>
    Private Sub MakeConversion_RadiansInDegree(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim dbTemp As Double
            Dim dvTemp As Double
            dbTemp = strConversionPara
            dvTemp = RadiansToDegree(dbTemp)
            strResult = NumberToString(dvTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 2.54 centimetres per inch; 10 gives 25.4 after rounding.
    ''' </summary>
    Private Sub MakeConversion_InchInCentimetre(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 2.54
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 0.3937 inches per centimetre; 100 gives 39.37.
    ''' </summary>
    Private Sub MakeConversion_CentimetreInInch(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 0.3937
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 0.30479 metres per foot; 10 gives 3.0479.
    ''' </summary>
    Private Sub MakeConversion_FeetInMeter(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 0.30479
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 3.28095 feet per metre; 10 gives 32.8095.
    ''' </summary>
    Private Sub MakeConversion_MeterInFeet(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 3.28095
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 0.028349523 kilograms per ounce; 16 gives 0.453592368, or 0.45359237 with 8 places.
    ''' </summary>
    Private Sub MakeConversion_OzInKg(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 0.028349523
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 35.273962 ounces per kilogram; 2 gives 70.547924.
    ''' </summary>
    Private Sub MakeConversion_KgInOz(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 35.273962
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 3.78541 litres per gallon; 2 gives 7.57082.
    ''' </summary>
    Private Sub MakeConversion_GallonInLiter(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 3.78541
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 0.26417 gallons per litre; 10 gives 2.6417.
    ''' </summary>
    Private Sub MakeConversion_LiterInGallon(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 0.26417
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 212 gives (212 - 32) / 1.8 = 100.
    ''' </summary>
    Private Sub MakeConversion_FahrenheitInCelsius(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim dbTemp As Double
            Dim db As Double
            db = strConversionPara
            dbTemp = (db - 32) / 1.8
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' 100 gives 100 * 1.8 + 32 = 212; -40 maps to -40 in both directions.
    ''' </summary>
    Private Sub MakeConversion_CelsiusInFahrenheit(ByVal strConversionPara As String, ByRef strResult As String, ByRef enRetVal As SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL)
        Try
            Dim db As Double
            Dim dbTemp As Double
            db = strConversionPara
            dbTemp = db * 1.8 + 32
            strResult = NumberToString(dbTemp)
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.SUCESS
        Catch
            enRetVal = SolvoRix.clsLineCalculator.ENUM_CALCULATE_RETVAL.ERROR_UNKNOWN
        End Try
    End Sub

    ''' <summary>
    ''' True when, after one optional leading minus token, the string holds only digits, points and
    ''' commas; otherwise the remaining characters go to strResult, e.g. 1-2 reports -. An empty
    ''' string passes here and then fails in the conversion helper. An exception counts as passing.
    ''' </summary>
    Private Function CheckConversionString(ByVal strConversionPara As String, ByRef strResult As String) As Boolean
        Try
            Dim intCount As Integer
            If strConversionPara.StartsWith(objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS)) Then
                strConversionPara = strConversionPara.Remove(0, objclsCollectionOperands.Item(SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP.MINUS).Length)
            End If
            For intCount = 0 To SolvoRix.clsLineCalculator.C_ALLOWEDFIXCHARSIN_TERM.Length - 1
                strConversionPara = strConversionPara.Replace(SolvoRix.clsLineCalculator.C_ALLOWEDFIXCHARSIN_TERM.Substring(intCount, 1), "")
            Next
            If strConversionPara.Length > 0 Then
                strResult = strConversionPara
                Return False
            End If
            Return True
        Catch
            Return True
        End Try
    End Function

#End Region

#Region "speak String calcuation line"

    ''' <summary>
    ''' Spaces out a calculation line for reading aloud. The line, without spaces, is split into
    ''' runs of number characters and runs of other text; a space goes before each number run and
    ''' between runs, and the other text passes through
    ''' ReplaceOperationWithOperationSpeakingStrings. With boOnlyInsertSpaceChars the tokens stay as
    ''' written; otherwise they become their spoken strings. With the defaults, 12*3 reads " 12
    ''' multiplied  3". On an exception the input comes back unchanged.
    ''' </summary>
    Public Function Make_SpeakStringCaclulationLine(ByVal strCalculationLine As String, ByVal boOnlyInsertSpaceChars As Boolean) As String
        Try
            Dim strAllowedChar() As Char = SolvoRix.clsLineCalculator.C_ALLOWEDFIXCHARSIN_TERM.ToCharArray
            Dim st As Text.StringBuilder = New Text.StringBuilder
            ' True after a number character was appended and False after operator text; it decides
            ' where the separating spaces go.
            Dim boNoneNumberCharlastFound As Boolean = False
            Dim strString As String
            Dim strResult As String
            Dim strResultOperationReplace As String
            Dim strReplaceOperation As String
            Dim intPos As Integer
            Dim strCalculationLineTemp As String

            strCalculationLineTemp = strCalculationLine.Replace(" ", "")
            boNoneNumberCharlastFound = False
            st.Append("")
            Do Until strCalculationLineTemp.Length = 0
                ' Position of the next number character: 0 means the rest starts with one, above 0
                ' means operator text comes first, below 0 means no number characters remain.
                intPos = strCalculationLineTemp.IndexOfAny(strAllowedChar)
                If intPos = 0 Then
                    If Not boNoneNumberCharlastFound Then
                        st.Append(" ")
                    End If
                    st.Append(strCalculationLineTemp.Substring(0, 1))
                    strCalculationLineTemp = strCalculationLineTemp.Remove(0, 1)
                    boNoneNumberCharlastFound = True
                ElseIf intPos > 0 Then
                    If boNoneNumberCharlastFound Then
                        st.Append(" ")
                    End If
                    strString = strCalculationLineTemp.Substring(0, intPos)
                    strResultOperationReplace = ReplaceOperationWithOperationSpeakingStrings(strString, boOnlyInsertSpaceChars)
                    st.Append(strResultOperationReplace)
                    strCalculationLineTemp = strCalculationLineTemp.Remove(0, intPos)
                    boNoneNumberCharlastFound = False
                ElseIf intPos < 0 Then
                    If boNoneNumberCharlastFound Then
                        st.Append(" ")
                    End If
                    strString = strCalculationLineTemp
                    strResultOperationReplace = ReplaceOperationWithOperationSpeakingStrings(strString, boOnlyInsertSpaceChars)
                    st.Append(strResultOperationReplace)
                    strCalculationLineTemp = ""
                    boNoneNumberCharlastFound = False
                End If
            Loop

            strResult = st.ToString
            ' Spacing-only mode stops here and keeps points and commas as symbols.
            If boOnlyInsertSpaceChars = True Then
                Return strResult
            End If

            'change point and commas
            If String.Compare(str.strIDPointSpeak, str.strIDPoint) <> 0 Then
                ' The spoken word replaces the symbol without added spaces, so 1.5 becomes 1point5
                ' with the defaults.
                strReplaceOperation = " " + str.strIDPointSpeak + " "
                strResult = strResult.Replace(str.strIDPoint, str.strIDPointSpeak)
            End If
            If String.Compare(str.strIDCommaSpeak, str.strIDComma) <> 0 Then
                strReplaceOperation = " " + str.strIDCommaSpeak + " "
                strResult = strResult.Replace(str.strIDComma, str.strIDCommaSpeak)
            End If

            Return strResult
        Catch
            Return strCalculationLine
        End Try
    End Function

    ''' <summary>
    ''' Spoken string for an operation by enum value; an index the list does not hold gives an empty
    ''' string.
    ''' </summary>
    Public Function GetOperandsSpeaking(ByVal enOperation As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP) As String
        Try

            Return Me.objclsCollectionOperandsSpeaking.Item(enOperation)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Replaces every token in a stretch of non-number text, longest first, with its spoken string
    ''' or, in spacing-only mode, with itself, each surrounded by spaces. Matching runs on an
    ''' uppercased working copy in which each replaced spot is filled with mask characters as long
    ''' as the inserted text, so the output and the working copy keep equal length and a shorter
    ''' token cannot match inside text already replaced. On an exception the input comes back
    ''' unchanged.
    ''' </summary>
    Private Function ReplaceOperationWithOperationSpeakingStrings(ByVal strTermOperations As String, ByVal boOnlyInsertSpaceChars As Boolean) As String
        Try
            Dim intCount As Integer
            Dim intPos As Integer
            Dim strString As String
            Dim enOperation As SolvoRix.clsLineCalculator.ENUM_MATHOPERATION_TYP
            Dim strTermOperationsOrgChars As String
            Dim strTerm As String
            Dim strReplaceOperation As String = ""
            Dim strTermOperationReplaced As String
            Dim intCounter As Integer

            strReplaceOperation = ""

            ' Uppercasing lets tokens match whatever case the line was typed in.
            strTermOperationsOrgChars = strTermOperations.ToUpper
            strTerm = strTermOperationsOrgChars
            strTermOperationReplaced = ""

            For intCount = 0 To Me.objclsCollectionOperandsSortedByLength.Count - 1
                intPos = strTerm.IndexOf(Me.objclsCollectionOperandsSortedByLength.Item(intCount))
                If intPos >= 0 Then
                    strString = Me.objclsCollectionOperandsSortedByLength.Item(intCount)
                    If boOnlyInsertSpaceChars Then
                        strReplaceOperation = strString
                    Else
                        enOperation = GetOperation(strString)
                        strReplaceOperation = GetOperandsSpeaking(enOperation)
                    End If

                    ' A token without a spoken string is read as itself.
                    If strReplaceOperation.Length = 0 Then
                        strReplaceOperation = strString
                    End If

                    strTermOperationReplaced = ""
                    For intCounter = 1 To strReplaceOperation.Length
                        strTermOperationReplaced = strTermOperationReplaced + str.strIDReplaceChar
                    Next
                    If strReplaceOperation.Length > 0 Then
                        Do Until intPos < 0
                            strTerm = strTerm.Substring(0, intPos) + " " + strTermOperationReplaced + " " + strTerm.Substring(intPos + strString.Length)
                            strTermOperationsOrgChars = strTermOperationsOrgChars.Substring(0, intPos) + " " + strReplaceOperation + " " + strTermOperationsOrgChars.Substring(intPos + strString.Length)
                            intPos = strTerm.IndexOf(Me.objclsCollectionOperandsSortedByLength.Item(intCount))
                        Loop
                    End If
                End If
            Next
            ' The equal token is handled the same way afterwards: spoken as strIDEqualSpeak, or
            ' kept as is in spacing-only mode.
            intPos = strTerm.IndexOf(str.strIDEqual)
            If intPos >= 0 Then
                If boOnlyInsertSpaceChars Then
                    strReplaceOperation = str.strIDEqual
                Else
                    strReplaceOperation = str.strIDEqualSpeak
                End If

                If strReplaceOperation.Length = 0 Then
                    strReplaceOperation = str.strIDEqual
                End If
                strTermOperationReplaced = ""
                For intCounter = 1 To strReplaceOperation.Length
                    strTermOperationReplaced = strTermOperationReplaced + str.strIDReplaceChar
                Next
            End If
            If strReplaceOperation.Length > 0 Then
                Do Until intPos < 0
                    strTerm = strTerm.Substring(0, intPos) + " " + strTermOperationReplaced + " " + strTerm.Substring(intPos + str.strIDEqual.Length)
                    strTermOperationsOrgChars = strTermOperationsOrgChars.Substring(0, intPos) + " " + strReplaceOperation + " " + strTermOperationsOrgChars.Substring(intPos + str.strIDEqual.Length)
                    intPos = strTerm.IndexOf(str.strIDEqual)
                Loop
            End If
            Return strTermOperationsOrgChars
        Catch ex2 As Exception
            Return strTermOperations
        End Try
    End Function

#End Region

End Class
