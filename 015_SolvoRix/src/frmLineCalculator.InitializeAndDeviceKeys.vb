' Builds the calculator form's controls and nested menu tree, then starts the form and routes
' device keys. MyNew registers the form with the app manager, creates the form reader and
' localizes from an XML file. It then creates the settings form and the calculator object and
' passes the form reader to the calculator's MyInit. PreLoad and the Load handler share
' boPreLoadForm, so MyPostInit runs after MyInit and normally once. boLoadForm ensures the label
' is spoken only on the first Load. Device keys reported by the form reader page through the
' calculation history and the memory list, either silently or with speech.
#Region "Imports"

Imports Pronto

#End Region


Partial Public Class frmLineCalculator
    Inherits System.Windows.Forms.Form


#Region "Methods: Initialize"

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LineCalculatorLabel = New System.Windows.Forms.Label
        Me.LineCalculatorTextBox = New Pronto.Controls.TextBox
        Me.LineCalculatorMainMenu = New System.Windows.Forms.MainMenu
        Me.MI_MAIN = New System.Windows.Forms.MenuItem
        Me.MI_math_functions = New System.Windows.Forms.MenuItem
        Me.MI_fundamental_operations = New System.Windows.Forms.MenuItem
        Me.MI_plus = New System.Windows.Forms.MenuItem
        Me.MI_minus = New System.Windows.Forms.MenuItem
        Me.MI_multiplication = New System.Windows.Forms.MenuItem
        Me.MI_division = New System.Windows.Forms.MenuItem
        Me.MI_extended = New System.Windows.Forms.MenuItem
        Me.MI_percent = New System.Windows.Forms.MenuItem
        Me.MI_square_root = New System.Windows.Forms.MenuItem
        Me.MI_power = New System.Windows.Forms.MenuItem
        Me.MI_exp = New System.Windows.Forms.MenuItem
        Me.MI_logarithm = New System.Windows.Forms.MenuItem
        Me.MI_Base10_logarithm = New System.Windows.Forms.MenuItem
        Me.MI_modulo = New System.Windows.Forms.MenuItem
        Me.MI_main_sine = New System.Windows.Forms.MenuItem
        Me.MI_sine_degree = New System.Windows.Forms.MenuItem
        Me.MI_sine_radians = New System.Windows.Forms.MenuItem
        Me.MI_sine_hyperbolic_degree = New System.Windows.Forms.MenuItem
        Me.MI_sine_arcus_degree = New System.Windows.Forms.MenuItem
        Me.MI_main_cosine = New System.Windows.Forms.MenuItem
        Me.MI_cosine_degree = New System.Windows.Forms.MenuItem
        Me.MI_cosine_radians = New System.Windows.Forms.MenuItem
        Me.MI_cosine_hyperbolic_degree = New System.Windows.Forms.MenuItem
        Me.MI_cosine_arcus_degree = New System.Windows.Forms.MenuItem
        Me.MI_main_tangent = New System.Windows.Forms.MenuItem
        Me.MI_tangent_degree = New System.Windows.Forms.MenuItem
        Me.MI_tangent_radians = New System.Windows.Forms.MenuItem
        Me.MI_tangent_hyperbolic_degree = New System.Windows.Forms.MenuItem
        Me.MI_tangent_arcus_degree = New System.Windows.Forms.MenuItem
        Me.MI_expressions = New System.Windows.Forms.MenuItem
        Me.MI_pi = New System.Windows.Forms.MenuItem
        Me.MI_Euler = New System.Windows.Forms.MenuItem
        Me.MI_bracket_open = New System.Windows.Forms.MenuItem
        Me.MI_bracket_close = New System.Windows.Forms.MenuItem
        Me.MI_execute_calculation = New System.Windows.Forms.MenuItem
        Me.MI_UserConstant = New System.Windows.Forms.MenuItem
        Me.MI_UserConstantX = New System.Windows.Forms.MenuItem
        Me.MI_InsertX = New System.Windows.Forms.MenuItem
        Me.MI_InsertXEntry = New System.Windows.Forms.MenuItem
        Me.MI_InsertInX = New System.Windows.Forms.MenuItem
        Me.MI_SpeakX = New System.Windows.Forms.MenuItem
        Me.MI_UserConstantY = New System.Windows.Forms.MenuItem
        Me.MI_InsertY = New System.Windows.Forms.MenuItem
        Me.MI_InsertYEntry = New System.Windows.Forms.MenuItem
        Me.MI_InsertInY = New System.Windows.Forms.MenuItem
        Me.MI_SpeakY = New System.Windows.Forms.MenuItem
        Me.MI_UserConstantZ = New System.Windows.Forms.MenuItem
        Me.MI_InsertZ = New System.Windows.Forms.MenuItem
        Me.MI_InsertZEntry = New System.Windows.Forms.MenuItem
        Me.MI_InsertInZ = New System.Windows.Forms.MenuItem
        Me.MI_SpeakZ = New System.Windows.Forms.MenuItem
        Me.MI_conversion = New System.Windows.Forms.MenuItem
        Me.MI_FahrenheitInCelsius = New System.Windows.Forms.MenuItem
        Me.MI_CelsiusInFahrenheit = New System.Windows.Forms.MenuItem
        Me.MI_InchInCentimetre = New System.Windows.Forms.MenuItem
        Me.MI_CentimetreInInch = New System.Windows.Forms.MenuItem
        Me.MI_FeetInMeter = New System.Windows.Forms.MenuItem
        Me.MI_MeterInFeet = New System.Windows.Forms.MenuItem
        Me.MI_OzInKg = New System.Windows.Forms.MenuItem
        Me.MI_KgInOz = New System.Windows.Forms.MenuItem
        Me.MI_GallonInLiter = New System.Windows.Forms.MenuItem
        Me.MI_LiterInGallon = New System.Windows.Forms.MenuItem
        Me.MI_RadiansInDegree = New System.Windows.Forms.MenuItem
        Me.MI_DegreeInRadians = New System.Windows.Forms.MenuItem
        Me.MI_edit = New System.Windows.Forms.MenuItem
        Me.MI_clear_calculation_line = New System.Windows.Forms.MenuItem
        Me.MI_clear_character_backward = New System.Windows.Forms.MenuItem
        Me.MI_memory_last_and_clear = New System.Windows.Forms.MenuItem
        Me.MI_memory_list_clear = New System.Windows.Forms.MenuItem
        Me.MI_calculator_line_list_clear = New System.Windows.Forms.MenuItem
        Me.MI_CopyResultIntoClipboard = New System.Windows.Forms.MenuItem
        Me.MI_view = New System.Windows.Forms.MenuItem
        Me.MI_calculator_line_list = New System.Windows.Forms.MenuItem
        Me.MI_calculator_line_list_next = New System.Windows.Forms.MenuItem
        Me.MI_calculator_line_list_previous = New System.Windows.Forms.MenuItem
        Me.MI_calculator_line_list_last = New System.Windows.Forms.MenuItem
        Me.MI_memory_list = New System.Windows.Forms.MenuItem
        Me.MI_memory_list_next = New System.Windows.Forms.MenuItem
        Me.MI_memory_list_previous = New System.Windows.Forms.MenuItem
        Me.MI_memory_list_last = New System.Windows.Forms.MenuItem
        Me.MI_extra = New System.Windows.Forms.MenuItem
        Me.MI_memory_functions = New System.Windows.Forms.MenuItem
        Me.MI_memory_last_insert = New System.Windows.Forms.MenuItem
        Me.MI_memory_add = New System.Windows.Forms.MenuItem
        Me.MI_memory_plus = New System.Windows.Forms.MenuItem
        Me.MI_memory_minus = New System.Windows.Forms.MenuItem
        Me.MI_speak_memory_list_last = New System.Windows.Forms.MenuItem
        Me.MI_speakcalculationlineverbalized = New System.Windows.Forms.MenuItem
        Me.MI_settings = New System.Windows.Forms.MenuItem
        Me.InfoLabel = New System.Windows.Forms.Label
        Me.InfoTextBox = New Pronto.Controls.TextBox
        Me.LineCalculatorTimer = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'LineCalculatorLabel
        '
        Me.LineCalculatorLabel.Location = New System.Drawing.Point(0, 32)
        Me.LineCalculatorLabel.Name = "LineCalculatorLabel"
        Me.LineCalculatorLabel.Size = New System.Drawing.Size(110, 24)
        Me.LineCalculatorLabel.Text = "Calculation"
        '
        'LineCalculatorTextBox
        '
        Me.LineCalculatorTextBox.Location = New System.Drawing.Point(110, 32)
        Me.LineCalculatorTextBox.Name = "LineCalculatorTextBox"
        Me.LineCalculatorTextBox.Size = New System.Drawing.Size(200, 23)
        Me.LineCalculatorTextBox.TabIndex = 2
        '
        'LineCalculatorMainMenu
        '
        Me.LineCalculatorMainMenu.MenuItems.Add(Me.MI_MAIN)
        '
        'MI_MAIN
        '
        Me.MI_MAIN.MenuItems.Add(Me.MI_math_functions)
        Me.MI_MAIN.MenuItems.Add(Me.MI_UserConstant)
        Me.MI_MAIN.MenuItems.Add(Me.MI_conversion)
        Me.MI_MAIN.MenuItems.Add(Me.MI_edit)
        Me.MI_MAIN.MenuItems.Add(Me.MI_view)
        Me.MI_MAIN.MenuItems.Add(Me.MI_extra)
        Me.MI_MAIN.Text = "&menu"
        '
        'MI_math_functions
        '
        Me.MI_math_functions.MenuItems.Add(Me.MI_fundamental_operations)
        Me.MI_math_functions.MenuItems.Add(Me.MI_extended)
        Me.MI_math_functions.MenuItems.Add(Me.MI_expressions)
        Me.MI_math_functions.MenuItems.Add(Me.MI_execute_calculation)
        Me.MI_math_functions.Text = "math &functions   f+B9B8"
        '
        'MI_fundamental_operations
        '
        Me.MI_fundamental_operations.MenuItems.Add(Me.MI_plus)
        Me.MI_fundamental_operations.MenuItems.Add(Me.MI_minus)
        Me.MI_fundamental_operations.MenuItems.Add(Me.MI_multiplication)
        Me.MI_fundamental_operations.MenuItems.Add(Me.MI_division)
        Me.MI_fundamental_operations.Text = "&basic functions"
        '
        'MI_plus
        '
        Me.MI_plus.Text = "&addition   +"
        '
        'MI_minus
        '
        Me.MI_minus.Text = " &subtraction   -"
        '
        'MI_multiplication
        '
        Me.MI_multiplication.Text = " &multiplication   *"
        '
        'MI_division
        '
        Me.MI_division.Text = " &division   /"
        '
        'MI_extended
        '
        Me.MI_extended.MenuItems.Add(Me.MI_percent)
        Me.MI_extended.MenuItems.Add(Me.MI_square_root)
        Me.MI_extended.MenuItems.Add(Me.MI_power)
        Me.MI_extended.MenuItems.Add(Me.MI_exp)
        Me.MI_extended.MenuItems.Add(Me.MI_logarithm)
        Me.MI_extended.MenuItems.Add(Me.MI_Base10_logarithm)
        Me.MI_extended.MenuItems.Add(Me.MI_modulo)
        Me.MI_extended.MenuItems.Add(Me.MI_main_sine)
        Me.MI_extended.MenuItems.Add(Me.MI_main_cosine)
        Me.MI_extended.MenuItems.Add(Me.MI_main_tangent)
        Me.MI_extended.Text = "ad&vanced"
        '
        'MI_percent
        '
        Me.MI_percent.Text = "&percent   %"
        '
        'MI_square_root
        '
        Me.MI_square_root.Text = "square &root   sqrt"
        '
        'MI_power
        '
        Me.MI_power.Text = "po&wer   pow "
        '
        'MI_exp
        '
        Me.MI_exp.Text = "&exponential   exp"
        '
        'MI_logarithm
        '
        Me.MI_logarithm.Text = "&natural logarithm   ln"
        '
        'MI_Base10_logarithm
        '
        Me.MI_Base10_logarithm.Text = "logarithm to &base 10   log"
        '
        'MI_modulo
        '
        Me.MI_modulo.Text = "&modulo   mod"
        '
        'MI_main_sine
        '
        Me.MI_main_sine.MenuItems.Add(Me.MI_sine_degree)
        Me.MI_main_sine.MenuItems.Add(Me.MI_sine_radians)
        Me.MI_main_sine.MenuItems.Add(Me.MI_sine_hyperbolic_degree)
        Me.MI_main_sine.MenuItems.Add(Me.MI_sine_arcus_degree)
        Me.MI_main_sine.Text = "&sine"
        '
        'MI_sine_degree
        '
        Me.MI_sine_degree.Text = "sine &degree   sin"
        '
        'MI_sine_radians
        '
        Me.MI_sine_radians.Text = "sine &radians   sinr"
        '
        'MI_sine_hyperbolic_degree
        '
        Me.MI_sine_hyperbolic_degree.Text = "&hyperbolic sine degree sinh"
        '
        'MI_sine_arcus_degree
        '
        Me.MI_sine_arcus_degree.Text = "&arcus sine degree   asin"
        '
        'MI_main_cosine
        '
        Me.MI_main_cosine.MenuItems.Add(Me.MI_cosine_degree)
        Me.MI_main_cosine.MenuItems.Add(Me.MI_cosine_radians)
        Me.MI_main_cosine.MenuItems.Add(Me.MI_cosine_hyperbolic_degree)
        Me.MI_main_cosine.MenuItems.Add(Me.MI_cosine_arcus_degree)
        Me.MI_main_cosine.Text = "&cosine"
        '
        'MI_cosine_degree
        '
        Me.MI_cosine_degree.Text = "cosine &degree   cos"
        '
        'MI_cosine_radians
        '
        Me.MI_cosine_radians.Text = "cosine &radians   cosr"
        '
        'MI_cosine_hyperbolic_degree
        '
        Me.MI_cosine_hyperbolic_degree.Text = "&hyperbolic cosine degree cosh "
        '
        'MI_cosine_arcus_degree
        '
        Me.MI_cosine_arcus_degree.Text = "&arcus cosine degree    acos"
        '
        'MI_main_tangent
        '
        Me.MI_main_tangent.MenuItems.Add(Me.MI_tangent_degree)
        Me.MI_main_tangent.MenuItems.Add(Me.MI_tangent_radians)
        Me.MI_main_tangent.MenuItems.Add(Me.MI_tangent_hyperbolic_degree)
        Me.MI_main_tangent.MenuItems.Add(Me.MI_tangent_arcus_degree)
        Me.MI_main_tangent.Text = "&tangent"
        '
        'MI_tangent_degree
        '
        Me.MI_tangent_degree.Text = "tangent &degree   tan"
        '
        'MI_tangent_radians
        '
        Me.MI_tangent_radians.Text = "tangent &radians tanr"
        '
        'MI_tangent_hyperbolic_degree
        '
        Me.MI_tangent_hyperbolic_degree.Text = "&hyperbolic tangent degree tanh"
        '
        'MI_tangent_arcus_degree
        '
        Me.MI_tangent_arcus_degree.Text = "&arcus tangent degree   atan"
        '
        'MI_expressions
        '
        Me.MI_expressions.MenuItems.Add(Me.MI_pi)
        Me.MI_expressions.MenuItems.Add(Me.MI_Euler)
        Me.MI_expressions.MenuItems.Add(Me.MI_bracket_open)
        Me.MI_expressions.MenuItems.Add(Me.MI_bracket_close)
        Me.MI_expressions.Text = "ex&pressions"
        '
        'MI_pi
        '
        Me.MI_pi.Text = "&pi"
        '
        'MI_Euler
        '
        Me.MI_Euler.Text = "eul&er   e"
        '
        'MI_bracket_open
        '
        Me.MI_bracket_open.Text = "bracket &open   ("
        '
        'MI_bracket_close
        '
        Me.MI_bracket_close.Text = "bracket &close   )"
        '
        'MI_execute_calculation
        '
        Me.MI_execute_calculation.Text = "e&xecute calculation   =  or B8{sc}B'=',B8,Q'return'"
        '
        'MI_UserConstant
        '
        Me.MI_UserConstant.MenuItems.Add(Me.MI_UserConstantX)
        Me.MI_UserConstant.MenuItems.Add(Me.MI_UserConstantY)
        Me.MI_UserConstant.MenuItems.Add(Me.MI_UserConstantZ)
        Me.MI_UserConstant.Text = "user co&nstant   n+B9B8"
        '
        'MI_UserConstantX
        '
        Me.MI_UserConstantX.MenuItems.Add(Me.MI_InsertX)
        Me.MI_UserConstantX.MenuItems.Add(Me.MI_InsertXEntry)
        Me.MI_UserConstantX.MenuItems.Add(Me.MI_InsertInX)
        Me.MI_UserConstantX.MenuItems.Add(Me.MI_SpeakX)
        Me.MI_UserConstantX.Text = "&x"
        '
        'MI_InsertX
        '
        Me.MI_InsertX.Text = "insert x into ca&lculation"
        '
        'MI_InsertXEntry
        '
        Me.MI_InsertXEntry.Text = "insert &value of x into claculator line"
        '
        'MI_InsertInX
        '
        Me.MI_InsertInX.Text = "insert value of &calculator line in x"
        '
        'MI_SpeakX
        '
        Me.MI_SpeakX.Text = "&speak x entry"
        '
        'MI_UserConstantY
        '
        Me.MI_UserConstantY.MenuItems.Add(Me.MI_InsertY)
        Me.MI_UserConstantY.MenuItems.Add(Me.MI_InsertYEntry)
        Me.MI_UserConstantY.MenuItems.Add(Me.MI_InsertInY)
        Me.MI_UserConstantY.MenuItems.Add(Me.MI_SpeakY)
        Me.MI_UserConstantY.Text = "&y"
        '
        'MI_InsertY
        '
        Me.MI_InsertY.Text = "insert y into ca&lculation"
        '
        'MI_InsertYEntry
        '
        Me.MI_InsertYEntry.Text = "insert &value of y into claculator line"
        '
        'MI_InsertInY
        '
        Me.MI_InsertInY.Text = "insert value of &calculator line in y"
        '
        'MI_SpeakY
        '
        Me.MI_SpeakY.Text = "&speak y entry"
        '
        'MI_UserConstantZ
        '
        Me.MI_UserConstantZ.MenuItems.Add(Me.MI_InsertZ)
        Me.MI_UserConstantZ.MenuItems.Add(Me.MI_InsertZEntry)
        Me.MI_UserConstantZ.MenuItems.Add(Me.MI_InsertInZ)
        Me.MI_UserConstantZ.MenuItems.Add(Me.MI_SpeakZ)
        Me.MI_UserConstantZ.Text = "&z"
        '
        'MI_InsertZ
        '
        Me.MI_InsertZ.Text = "insert z into ca&lculation"
        '
        'MI_InsertZEntry
        '
        Me.MI_InsertZEntry.Text = "insert &value of z into claculator line"
        '
        'MI_InsertInZ
        '
        Me.MI_InsertInZ.Text = "insert value of &calculator line in z"
        '
        'MI_SpeakZ
        '
        Me.MI_SpeakZ.Text = "&speak z entry"
        '
        'MI_conversion
        '
        Me.MI_conversion.MenuItems.Add(Me.MI_FahrenheitInCelsius)
        Me.MI_conversion.MenuItems.Add(Me.MI_CelsiusInFahrenheit)
        Me.MI_conversion.MenuItems.Add(Me.MI_InchInCentimetre)
        Me.MI_conversion.MenuItems.Add(Me.MI_CentimetreInInch)
        Me.MI_conversion.MenuItems.Add(Me.MI_FeetInMeter)
        Me.MI_conversion.MenuItems.Add(Me.MI_MeterInFeet)
        Me.MI_conversion.MenuItems.Add(Me.MI_OzInKg)
        Me.MI_conversion.MenuItems.Add(Me.MI_KgInOz)
        Me.MI_conversion.MenuItems.Add(Me.MI_GallonInLiter)
        Me.MI_conversion.MenuItems.Add(Me.MI_LiterInGallon)
        Me.MI_conversion.MenuItems.Add(Me.MI_RadiansInDegree)
        Me.MI_conversion.MenuItems.Add(Me.MI_DegreeInRadians)
        Me.MI_conversion.Text = "conver&sion   s+B9B8"
        '
        'MI_FahrenheitInCelsius
        '
        Me.MI_FahrenheitInCelsius.Text = "&fahrenheit to celsius centigrate"
        '
        'MI_CelsiusInFahrenheit
        '
        Me.MI_CelsiusInFahrenheit.Text = "celsius centigrate to fahrenheit"
        '
        'MI_InchInCentimetre
        '
        Me.MI_InchInCentimetre.Text = "&inches to centimetres"
        '
        'MI_CentimetreInInch
        '
        Me.MI_CentimetreInInch.Text = "centimetres to inches"
        '
        'MI_FeetInMeter
        '
        Me.MI_FeetInMeter.Text = "feet to meter"
        '
        'MI_MeterInFeet
        '
        Me.MI_MeterInFeet.Text = "meter to feet"
        '
        'MI_OzInKg
        '
        Me.MI_OzInKg.Text = "Avoirdupois oz to kg"
        '
        'MI_KgInOz
        '
        Me.MI_KgInOz.Text = "kg to avoirdupois oz"
        '
        'MI_GallonInLiter
        '
        Me.MI_GallonInLiter.Text = "liquid gallon to liter"
        '
        'MI_LiterInGallon
        '
        Me.MI_LiterInGallon.Text = "liter to liquid gallon"
        '
        'MI_RadiansInDegree
        '
        Me.MI_RadiansInDegree.Text = "&radians to degree"
        '
        'MI_DegreeInRadians
        '
        Me.MI_DegreeInRadians.Text = "&degree to radians"
        '
        'MI_edit
        '
        Me.MI_edit.MenuItems.Add(Me.MI_clear_calculation_line)
        Me.MI_edit.MenuItems.Add(Me.MI_clear_character_backward)
        Me.MI_edit.MenuItems.Add(Me.MI_memory_last_and_clear)
        Me.MI_edit.MenuItems.Add(Me.MI_memory_list_clear)
        Me.MI_edit.MenuItems.Add(Me.MI_calculator_line_list_clear)
        Me.MI_edit.MenuItems.Add(Me.MI_CopyResultIntoClipboard)
        Me.MI_edit.Text = "&edit   e+B9B8"
        '
        'MI_clear_calculation_line
        '
        Me.MI_clear_calculation_line.Text = "&clear calculator line   e+B9{sc}B915,Q'delete'c"
        '
        'MI_clear_character_backward
        '
        Me.MI_clear_character_backward.Text = "delete character &backward   B7{sc}B7"
        '
        'MI_memory_last_and_clear
        '
        Me.MI_memory_last_and_clear.Text = "insert and clear last memo&ry entry   r+B9"
        '
        'MI_memory_list_clear
        '
        Me.MI_memory_list_clear.Text = "clear &memory list   r+B9B8"
        '
        'MI_calculator_line_list_clear
        '
        Me.MI_calculator_line_list_clear.Text = "clear calc&ulations list   u+B9"
        '
        'MI_CopyResultIntoClipboard
        '
        Me.MI_CopyResultIntoClipboard.Text = "co&py result into cilpboard  z+B9B8"
        '
        'MI_view
        '
        Me.MI_view.MenuItems.Add(Me.MI_calculator_line_list)
        Me.MI_view.MenuItems.Add(Me.MI_calculator_line_list_last)
        Me.MI_view.MenuItems.Add(Me.MI_memory_list)
        Me.MI_view.MenuItems.Add(Me.MI_memory_list_last)
        Me.MI_view.Text = "vie&w   w+B9B8"
        '
        'MI_calculator_line_list
        '
        Me.MI_calculator_line_list.MenuItems.Add(Me.MI_calculator_line_list_next)
        Me.MI_calculator_line_list.MenuItems.Add(Me.MI_calculator_line_list_previous)
        Me.MI_calculator_line_list.Text = "claculations &list"
        '
        'MI_calculator_line_list_next
        '
        Me.MI_calculator_line_list_next.Text = "&next entry   l+B9"
        '
        'MI_calculator_line_list_previous
        '
        Me.MI_calculator_line_list_previous.Text = "&previous entry   l+B9B8"
        '
        'MI_calculator_line_list_last
        '
        Me.MI_calculator_line_list_last.Text = "last e&ntry of calculations   n+B9"
        '
        'MI_memory_list
        '
        Me.MI_memory_list.MenuItems.Add(Me.MI_memory_list_next)
        Me.MI_memory_list.MenuItems.Add(Me.MI_memory_list_previous)
        Me.MI_memory_list.Text = "memor&y list"
        '
        'MI_memory_list_next
        '
        Me.MI_memory_list_next.Text = "&next entry  y+B9"
        '
        'MI_memory_list_previous
        '
        Me.MI_memory_list_previous.Text = "&previous entry   y+B9B8"
        '
        'MI_memory_list_last
        '
        Me.MI_memory_list_last.Text = "last &memory value   m+B9"
        '
        'MI_extra
        '
        Me.MI_extra.MenuItems.Add(Me.MI_memory_functions)
        Me.MI_extra.MenuItems.Add(Me.MI_speakcalculationlineverbalized)
        Me.MI_extra.MenuItems.Add(Me.MI_settings)
        Me.MI_extra.Text = "&tools t+B9B8"
        '
        'MI_memory_functions
        '
        Me.MI_memory_functions.MenuItems.Add(Me.MI_memory_last_insert)
        Me.MI_memory_functions.MenuItems.Add(Me.MI_memory_add)
        Me.MI_memory_functions.MenuItems.Add(Me.MI_memory_plus)
        Me.MI_memory_functions.MenuItems.Add(Me.MI_memory_minus)
        Me.MI_memory_functions.MenuItems.Add(Me.MI_speak_memory_list_last)
        Me.MI_memory_functions.Text = "&memory functions"
        '
        'MI_memory_last_insert
        '
        Me.MI_memory_last_insert.Text = "insert last memor&y entry  i+B9B8"
        '
        'MI_memory_add
        '
        Me.MI_memory_add.Text = "add in &memory list i+B9"
        '
        'MI_memory_plus
        '
        Me.MI_memory_plus.Text = "M+ &add to last memory value   ++B9B8"
        '
        'MI_memory_minus
        '
        Me.MI_memory_minus.Text = "M- &subtract from last memory value   -+B9B8"
        '
        'MI_speak_memory_list_last
        '
        Me.MI_speak_memory_list_last.Text = "speak last memo&ry value   s+B9 "
        '
        'MI_speakcalculationlineverbalized
        '
        Me.MI_speakcalculationlineverbalized.Text = "read calculator line verb&alized   a+B9 "
        '
        'MI_settings
        '
        Me.MI_settings.Text = "&options ...   o+B9"
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(0, 64)
        Me.InfoLabel.Name = "InfoLabel"
        Me.InfoLabel.Size = New System.Drawing.Size(90, 24)
        Me.InfoLabel.Text = "&Info"
        '
        'InfoTextBox
        '
        Me.InfoTextBox.Location = New System.Drawing.Point(110, 64)
        Me.InfoTextBox.Name = "InfoTextBox"
        Me.InfoTextBox.ReadOnly = True
        Me.InfoTextBox.Size = New System.Drawing.Size(200, 23)
        Me.InfoTextBox.TabIndex = 0
        '
        'frmLineCalculator
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.InfoTextBox)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.LineCalculatorTextBox)
        Me.Controls.Add(Me.LineCalculatorLabel)
        Me.Menu = Me.LineCalculatorMainMenu
        Me.Name = "frmLineCalculator"
        Me.Text = "frmLineCalculator"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

    Private Sub MyNew()
        Dim x As Exception

        ' AddHandler attaches the handler again on every call, so MyNew must run only once per
        ' form or OnMyDeactivate fires repeatedly.
        AddHandler Deactivate, AddressOf OnMyDeactivate

        m_AppManager = New Pronto.AppManager(Me)

        m_AppManager.AddMenuItem("calculator c+B9B7B8", AppManager.MenuSection.Main, 1000)

        ' The form reader has to exist before localization and before
        ' clsLineCalculator.MyInit, which both use it.
        m_FormReader = New FormReader(Me, False)

        Try
            ' A missing or failing localization file is ignored, and the form keeps its
            ' designer texts.
            With m_FormReader
                .LocalizeControls("LineCalculator.XML", Nothing)

            End With

        Catch x

        End Try

        LineCalculatorTextBox.NonLiteraryContext = True

        objfrmLineCalculatorSettings = New frmLineCalculatorSettings

        objfrmLineCalculatorSettings.Hide()

        objclsLineCalculator = New clsLineCalculator

        objclsLineCalculator.MyInit(m_FormReader)

        ' PreLoad calls MyPostInit on the calculator object, so it has to come after the MyInit
        ' call above.
        PreLoad()

        ManageInfoBoxVisible(False)

        ' The info label and box start hidden and disabled, so focus stays on the calculator
        ' line.
        InfoLabel.Visible = False
        InfoLabel.Enabled = False
        InfoTextBox.Visible = False
        InfoTextBox.Enabled = False

        SetCalculationLineToStatusInit()
        LineCalculatorTextBox.Focus()

    End Sub

    Private Sub PreLoad()
        Dim x As Exception

        Try

            ' PreLoad runs MyPostInit once. Later calls only set boPreLoadForm again.
            If Not boPreLoadForm Then

                ' boInitForm is set before the post-init, so it stays True even when MyPostInit
                ' throws.
                boInitForm = True

                objclsLineCalculator.MyPostInit()

            End If

            ' Reached only if MyPostInit returns normally; when it throws, the catch skips this
            ' line, boPreLoadForm stays False and the Load handler runs the post-init again.
            boPreLoadForm = True

        Catch x

        End Try


    End Sub

    Private Sub frmLineCalculator_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LabelText As String
        Dim x As Exception

        Try

            ' The post-init runs here only when PreLoad has not run it; the spoken label runs
            ' only on the first Load, because boLoadForm is set after it.
            If Not boPreLoadForm Then

                objclsLineCalculator.MyPostInit()

            End If

            LineCalculatorTextBox.Focus()

            If Not boLoadForm Then

                LabelText = LineCalculatorLabel.Text.ToString

                m_strSpeakString = LabelText

                LineCalculatorSpeechOut(LabelText)

            End If

            ' If speaking the label throws, the catch skips this line, so the next Load speaks the
            ' label again.
            boLoadForm = True

        Catch x

        End Try

    End Sub


    ''' <summary>
    ''' Exceptions from the write are swallowed, so a caller cannot tell a failed save from a
    ''' successful one.
    ''' </summary>
    Private Sub WriteLineCalculatorSettings(ByVal structLineCalculatorSettingsPara As clsLineCalculator.SETTING_LINECALCULATOR_STRUCT)
        Dim x As Exception

        Try

            objclsLineCalculator.WriteLineCalculatorSettings(structLineCalculatorSettingsPara)

        Catch x

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Key combinations are matched as whole strings, so "D3B9" and "B9W3" must each appear in the
    ''' exact order that DeviceKeyString produces.
    ''' </summary>
    Private Sub FormReader_ON_DeviceKey(ByVal c As FormReader.clsControl, ByVal KeyPara As Keyboard.clsDeviceKeys, ByRef Consumed As Boolean) Handles m_FormReader.ON_DeviceKey

        Dim DeviceKeyString As String
        Dim LabelText As String
        Dim LabelText2 As String
        Dim x As Exception

        ' This read is outside the Try, so an exception here leaves Consumed as the form reader
        ' passed it in.
        DeviceKeyString = KeyPara.DeviceKeyString()

        Try

            ' Start as consumed. Case Else and the W1/W3 branches with the info box focused
            ' clear the flag again.
            Consumed = True

            Select Case DeviceKeyString

                ' D keys step through the lists silently. The W keys below do the same with
                ' speech.
                Case "D1" '   previous

                    OnGetListWithCalculationAndResultPreviousSpeakNot()

                Case "D3" '   next

                    OnGetListWithCalculationAndResultNextSpeakNot()

                Case "D3B9"

                    OnGetMemoryListNextSpeakNot()

                Case "D1B9"

                    OnGetMemoryListPreviousSpeakNot()

                Case "W1"

                    If InfoTextBox.Focused Then

                        LabelText = LineCalculatorLabel.Text.ToString

                        m_strSpeakString = LabelText

                        LineCalculatorSpeechOut(LabelText)

                        ' The label is spoken, but the key is left unconsumed so the default
                        ' handling still moves or reads within the info box.
                        Consumed = False

                        Exit Sub

                    Else

                        OnGetListWithCalculationAndResultPreviousSpeak()

                    End If

                Case "W3"

                    If InfoTextBox.Focused Then

                        LabelText2 = LineCalculatorLabel.Text.ToString

                        m_strSpeakString = LabelText2

                        LineCalculatorSpeechOut(LabelText2)

                        Consumed = False

                        Exit Sub

                    Else

                        OnGetListWithCalculationAndResultNextSpeak()

                    End If

                ' Unlike D3B9 and D1B9, the B9W3 and B9W1 keys page the memory list with speech.
                Case "B9W3"

                    OnGetMemoryListNext(True)

                Case "B9W1"

                    OnGetMemoryListPrevious(True)

                Case Else

                    Consumed = False

            End Select

            If Consumed Then

                Exit Sub

            End If

        Catch x

            ' If any handler throws, the key is handed back as unconsumed so the default
            ' device-key handling still runs.
            Consumed = False

        End Try


    End Sub

End Class
