' Drives the line calculator as a user would, through its menu items and its line text box on the
' UI thread, and checks the text it shows and speaks; the second class calls the engine's
' Calculate directly for each rule and error. xUnit makes a fresh instance per test. Its
' constructor opens the form, forces 8 decimals, point output and no result-only speech in the
' shared settings, and clears the line, so every test starts alike. Menu items, the engine field
' and some handlers are reached by reflection because they are not public.
Imports System.Reflection
Imports SolvoRix

''' <summary>The line calculator through the shell's item "calculator", on the form the Loader built.</summary>
Public Class LineCalculatorTests

    Private ReadOnly Calc As Form

    Public Sub New()
        Ui.Open("calculator")
        Calc = Ui.Run(Function() Application.OpenForms.Cast(Of Form).First(Function(f) f.Name = "frmLineCalculator"))
        Ui.Run(Sub()
                   clsLineCalculator.structLineCalculatorSettings.intPostDecimalPositions = 8
                   clsLineCalculator.structLineCalculatorSettings.intOnCalculationSpeakResultOnly = 0
                   clsLineCalculator.structLineCalculatorSettings.intOutputCommaInPlaceOfPoint = 0
               End Sub)
        Click("MI_clear_calculation_line")
    End Sub

    ''' <summary>
    ''' Finds only a non-public instance property of the owner's own type, unlike PhoneModem.Part,
    ''' which also tries fields and base types; a missing name makes GetProperty return Nothing and
    ''' the call fail.
    ''' </summary>
    Private Shared Function Member(Of T)(ByVal owner As Object, ByVal name As String) As T
        Return DirectCast(owner.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner, Nothing), T)
    End Function

    Private Sub Click(ByVal item As String)
        Ui.Run(Sub() Member(Of MenuItem)(Calc, item).PerformClick())
    End Sub

    Private Function Box(ByVal name As String) As TextBox
        Return Ui.Run(Function() DirectCast(Calc.Controls(name), TextBox))
    End Function

    Private Function Line() As String
        Return Ui.Run(Function() Box("LineCalculatorTextBox").Text)
    End Function

    ''' <summary>Types the text key by key at the end of the line.</summary>
    Private Sub Type(ByVal text As String)
        ' Each character goes in at the end through SelectedText, as a key press would, so the
        ' form reacts character by character, which the "2b" test relies on.
        Ui.Run(Sub()
                   Dim tb As TextBox = Box("LineCalculatorTextBox")
                   For Each c As Char In text
                       tb.SelectionStart = tb.TextLength
                       tb.SelectedText = c
                   Next
               End Sub)
    End Sub

    ''' <summary>
    ''' Returns the whole line after executing, which reads "expression=result", e.g. "2-7=-5".
    ''' </summary>
    Private Function Calculate(ByVal expression As String) As String
        Click("MI_clear_calculation_line")
        Type(expression)
        Click("MI_execute_calculation")
        Return Line()
    End Function

    <Fact>
    Public Sub ExecuteShowsAndSpeaksTheResult()
        Click("MI_clear_calculation_line")
        Type("2+3*4")
        ' Output from before the execute is drained, so only its speech is searched; the last
        ' "speech:" line must end with 14.
        Ui.TakeOutput()
        Click("MI_execute_calculation")
        Assert.Equal("2+3*4=14", Line())
        Dim spoken As String = Ui.TakeOutput().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Last(Function(l) l.StartsWith("speech:"))
        Assert.EndsWith("14", spoken.TrimEnd())
    End Sub

    ''' <summary>Opening the calculator prepares its engine once: each token is in its table once.</summary>
    <Fact>
    Public Sub OpeningPreparesTheEngineOnce()
        Dim engine As clsLineCalculator = Ui.Run(Function() DirectCast(Calc.GetType().GetField("objclsLineCalculator", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Calc), clsLineCalculator))
        ' The operand table must hold exactly one entry per enum value up to LAST, that is LAST +
        ' 1 entries in all.
        Assert.Equal(clsLineCalculator.ENUM_MATHOPERATION_TYP.LAST + 1, Ui.Run(Function() engine.objclsCollectionOperands.Count))
    End Sub

    ''' <summary>After the message on a character not allowed, the shell's next reading of the line (the line
    ''' without that character) is silenced, so the message is heard.</summary>
    <Fact>
    Public Sub LineReadAfterTheNotAllowedMessageIsSilenced()
        Click("MI_clear_calculation_line")
        Type("2b")
        ' The b is not allowed and is dropped, leaving "2".
        Assert.Equal("2", Line())
        Dim content As String = Ui.Run(Function()
                                           ' The content is passed ByRef; reflection writes the
                                           ' changed value back into args(1), which is read after
                                           ' Invoke, and an empty value means the shell's reading
                                           ' is silenced.
                                           Dim args() As Object = {New Pronto.FormReader.clsControl(Box("LineCalculatorTextBox")), "2", "", New Pronto.ParserControl}
                                           Calc.GetType().GetMethod("FormReader_ON_SpeechOut", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Calc, args)
                                           Return CStr(args(1))
                                       End Function)
        Assert.Equal("", content)
    End Sub

    ''' <summary>An operator typed after a negative result continues from the result; the caret stays after the
    ''' operator, so the next key goes behind it.</summary>
    <Fact>
    Public Sub OperatorAfterANegativeResultKeepsTheCaretBehindIt()
        Assert.Equal("2-7=-5", Calculate("2-7"))
        Type("-")
        ' The minus continues from the result -5 instead of starting a new line.
        Assert.Equal("-5-", Line())
        ' the form's timer places the caret on its next tick
        Ui.Run(Sub() Calc.GetType().GetMethod("LineCalculatorTimer_Tick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Calc, {Nothing, EventArgs.Empty}))
        ' Inserted at the caret that the tick placed, so it lands after the operator: -5-2 gives
        ' -7.
        Ui.Run(Sub() Box("LineCalculatorTextBox").SelectedText = "2")
        Click("MI_execute_calculation")
        Assert.Equal("-5-2=-7", Line())
    End Sub

    <Fact>
    Public Sub UserConstantsXYZ()
        ' X takes 5 (from 2+3), Y takes 4 and Z takes 10, so X+1 gives 6 and X*Y-Z gives 5*4-10 =
        ' 10; inserting X's entry later brings back the line it came from.
        Calculate("2+3")
        Click("MI_InsertInX")
        Calculate("4")
        Click("MI_InsertInY")
        Calculate("10")
        Click("MI_InsertInZ")
        Assert.Equal("X+1=6", Calculate("X+1"))
        Assert.Equal("X*Y-Z=10", Calculate("X*Y-Z"))
        Click("MI_InsertXEntry")
        Assert.Equal("2+3=5", Line())
    End Sub

    <Theory>
    <InlineData("7/0", "error division by zero 7/ 0")>
    Public Sub ErrorsShowInTheInfoBox(ByVal expression As String, ByVal message As String)
        Calculate(expression)
        Assert.True(Ui.Run(Function() Box("InfoTextBox").Visible))
        Assert.StartsWith(message, Box("InfoTextBox").Text)
        ' On an error the line keeps the bare expression, with no "=result" appended.
        Assert.Equal(expression, Line())
    End Sub

    <Fact>
    Public Sub HistoryBackAndForward()
        Calculate("1+1")
        Calculate("2+2")
        Calculate("3+3")
        ' From the newest line, previous steps back to 2+2 and then 1+1; next moves forward again.
        Click("MI_calculator_line_list_previous")
        Assert.Equal("2+2=4", Line())
        Click("MI_calculator_line_list_previous")
        Assert.Equal("1+1=2", Line())
        Click("MI_calculator_line_list_next")
        Assert.Equal("2+2=4", Line())
    End Sub

    <Fact>
    Public Sub MemoryStoreAndRecall()
        Click("MI_memory_list_clear")
        Type("10")
        Click("MI_memory_plus")
        ' The recalled 7 is 10 - 3, so plus took the 10 and minus took the 3.
        Type("3")
        Click("MI_memory_minus")
        Click("MI_memory_list_last")
        Assert.Equal("7", Line())
        Calculate("6*7")
        ' Adds the calculated line as a new memory entry after the 7; previous and next then move
        ' between the two.
        Click("MI_memory_add")
        Click("MI_memory_list_previous")
        Assert.Equal("7", Line())
        Click("MI_memory_list_next")
        Assert.Equal("6*7=42", Line())
    End Sub

    <Theory>
    <InlineData("MI_FahrenheitInCelsius", "212", "100")>
    <InlineData("MI_InchInCentimetre", "10", "25.4")>
    Public Sub Conversions(ByVal item As String, ByVal value As String, ByVal result As String)
        Click("MI_clear_calculation_line")
        Type(value)
        Click(item)
        Assert.Equal(result, Line())
    End Sub

    <Fact>
    Public Sub ConversionOfNoNumberShowsAnError()
        Click("MI_clear_calculation_line")
        Type("1.2.3")
        Click("MI_FahrenheitInCelsius")
        ' 1.2.3 is no number, so the line stays as typed and the info box shows the error.
        Assert.Equal("1.2.3", Line())
        Assert.True(Ui.Run(Function() Box("InfoTextBox").Visible))
    End Sub

    <Fact>
    Public Sub SettingsChangeResultsAndAreKept()
        Try
            SetOptions(2, True)
            ' With 2 decimals and comma output, 1/3 shows as 0,33.
            Assert.Equal("1/3=0,33", Calculate("1/3"))
            ' a restart reads them back from the user data
            Ui.Run(Sub()
                       ' The shared settings are reset first, so only MyInit reading the stored
                       ' user data can bring 2 and 1 back.
                       clsLineCalculator.structLineCalculatorSettings.intPostDecimalPositions = 8
                       clsLineCalculator.structLineCalculatorSettings.intOutputCommaInPlaceOfPoint = 0
                       Call New clsLineCalculator().MyInit(New Pronto.FormReader(New Form, False))
                   End Sub)
            Assert.Equal(2, Ui.Run(Function() clsLineCalculator.structLineCalculatorSettings.intPostDecimalPositions))
            Assert.Equal(1, Ui.Run(Function() clsLineCalculator.structLineCalculatorSettings.intOutputCommaInPlaceOfPoint))
        Finally
            ' Restores the stored options through the dialog, so other tests read 8 decimals and
            ' points again.
            SetOptions(8, False)
        End Try
    End Sub

    ''' <summary>Sets decimals and comma output in the options dialog and confirms it; the dialog reads its
    ''' first field with its label (without the label's mnemonic).</summary>
    Private Sub SetOptions(ByVal decimals As Integer, ByVal comma As Boolean)
        Ui.TakeOutput()
        Click("MI_settings")
        ' Opening the dialog speaks its first field with its label, which begins with "decimal
        ' places ".
        Assert.Contains("speech: decimal places ", Ui.TakeOutput())
        Ui.Run(Sub()
                   Dim dlg As Form = Application.OpenForms.Cast(Of Form).First(Function(f) f.Name = "frmLineCalculatorSettings")
                   DirectCast(dlg.Controls("PostDecimalPositionsNumericUpDown"), NumericUpDown).Value = decimals
                   DirectCast(dlg.Controls("CommaInPlaceOfPointCheckBox"), CheckBox).Checked = comma
                   DirectCast(dlg.Controls("OKButton"), Button).PerformClick()
               End Sub)
    End Sub

End Class

''' <summary>The rules of the calculator's engine (clsLineCalculator.Calculate): results and each error message.</summary>
Public Class LineCalculatorEngineTests

    ''' <summary>
    ''' Shows precedence and associativity: 10-2-3 is 5 and 8/2*2 is 8 (left to right), 2*3POW2 is
    ''' 18 (POW first), and 2POW3POW2 is 512, i.e. 2^(3^2) rather than 64. SIN-30 is -0.5, so angles
    ''' are in degrees, and -7MOD3 is 2 rather than -1. 200%15 is 15 % of 200.
    ''' </summary>
    <Theory>
    <InlineData("2+3*4", "14")>
    <InlineData("10-2-3", "5")>
    <InlineData("8/2*2", "8")>
    <InlineData("((1+2)*(3+4))", "21")>
    <InlineData("2*3POW2", "18")>
    <InlineData("2POW3POW2", "512")>
    <InlineData("SQRTSQRT16", "2")>
    <InlineData("2-SQRT9", "-1")>
    <InlineData("-5+3", "-2")>
    <InlineData("3*-2", "-6")>
    <InlineData("2--3", "5")>
    <InlineData("-(2+3)", "-5")>
    <InlineData("SIN-30", "-0.5")>
    <InlineData("-7MOD3", "2")>
    <InlineData("7mod3", "1")>
    <InlineData("1/3", "0.33333333")>
    <InlineData("200%15", "30")>
    <InlineData("7/0", "error division by zero 7/ 0")>
    <InlineData("(1+2", "error too many open Brackets")>
    <InlineData("1+2)", "error too many close Brackets")>
    <InlineData(")1+2(", "error missing open Bracket )")>
    <InlineData("1+", "error missing operand 2 1+")>
    <InlineData("*2", "error missing operand 1 * 2")>
    <InlineData("2+*3", "error operation sequence +*")>
    <InlineData("2SQRT9", "error missing operation SQRT")>
    <InlineData("LOG0", "error result is infinity LOG 0")>
    <InlineData("SQRT-4", "error result is not a number SQRT -4")>
    <InlineData("1.2.3+1", "error too many commas or points in the operand 1.2.3")>
    <InlineData("abc", "error not allowed char ABC")>
    <InlineData("10POW30", "error overflow by calculation 10POW 30")>
    Public Sub Calculate(ByVal expression As String, ByVal expected As String)
        Dim result As String = ""
        Dim code As Integer = Ui.Run(Function()
                                         ' A new engine per case, initialised and post-initialised
                                         ' before the 8-decimal setting is forced, so 1/3 gives
                                         ' 0.33333333.
                                         Dim engine As New clsLineCalculator
                                         engine.MyInit(New Pronto.FormReader(New Form, False))
                                         engine.MyPostInit()
                                         clsLineCalculator.structLineCalculatorSettings.intPostDecimalPositions = 8
                                         Return engine.Calculate(expression, result)
                                     End Function)
        Assert.Equal(expected, result.Trim())
        ' Calculate returns 1 for every error message and 0 for a result; the text itself comes
        ' back through the ByRef argument.
        Assert.Equal(If(expected.StartsWith("error"), 1, 0), code)
    End Sub

End Class
