' Declares the controls, menu items, helper objects, state fields and string constants of the line
' calculator form. None of it runs any logic: the declarations set what the rest of the class can
' reach and how their events can be wired. Every control, menu item, the timer and the three
' helper objects are declared WithEvents, so methods with matching Handles clauses receive their
' events. Pointing such a field at a new object moves those handlers to it, and setting it to
' Nothing disconnects them.
Imports Pronto
Imports Pronto.Menu
Imports Pronto.Speech
Imports Pronto.Braille
Imports Pronto.ExtendedControls
Imports System.Runtime.InteropServices
Imports ProntoLib.International
Imports ProntoLib.ProntoTools
Imports ProntoLib.StringTools
Imports ProntoLib.DateTimeTools
Imports ProntoLib.FileTools

Partial Public Class frmLineCalculator
    Inherits System.Windows.Forms.Form

    #Region "  Variables and controls "

    ' #####################################################################################################################################
    ' ##
    ' ## Controls of form
    ' ##
    ' #####################################################################################################################################

    Friend WithEvents LineCalculatorLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' The input box uses the Pronto TextBox type rather than the Windows Forms one, so its members
    ''' and events are whatever that library exposes. It is Friend, so other types in the same
    ''' assembly can reach it directly.
    ''' </summary>
    Friend WithEvents LineCalculatorTextBox As Pronto.Controls.TextBox
    ''' <summary>
    ''' A Windows Forms MainMenu. The MenuItem fields declared below can be arranged into it, which
    ''' is how those items become reachable on the form.
    ''' </summary>
    Friend WithEvents LineCalculatorMainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' A second Pronto TextBox beside its own label, paired the same way as the input box and its
    ''' label.
    ''' </summary>
    Friend WithEvents InfoTextBox As Pronto.Controls.TextBox

    ' #####################################################################################################################################
    ' ##
    ' ## FormReader und AppManager
    ' ##
    ' #####################################################################################################################################

    Private WithEvents m_FormReader As FormReader
    ''' <summary>
    ''' Held WithEvents like the FormReader above, so events raised by this object can be handled on
    ''' the form. Replacing the reference rebinds those handlers to the new instance.
    ''' </summary>
    Private WithEvents m_AppManager As AppManager
    ''' <summary>
    ''' This settings form reference is also WithEvents, so the form can react to events it raises.
    ''' Assigning Nothing detaches those handlers.
    ''' </summary>
    Private WithEvents objfrmLineCalculatorSettings As frmLineCalculatorSettings

    ' #####################################################################################################################################
    ' ##
    ' ## Variables of form
    ' ##
    ' #####################################################################################################################################

    ' ## Variables for form
    Private boInitForm As Boolean
    ''' <summary>
    ''' Like every Boolean field here, these start as False until code assigns them.
    ''' </summary>
    Private boLoadForm As Boolean
    Private boPreLoadForm As Boolean

    ' ## Variables for class
    Private objclsLineCalculator As clsLineCalculator

    ' ## Variables for CursorPosition in LineCalculatorTextBox
    Private intCursorPositionLineCalculatorTextBox As Integer

    ' ## Variable as Flag for Speaking of Actual LineCalculatorTextBox
    Private m_boLineCalculatorSpeak As Boolean
    ''' <summary>
    ''' Both speak flags default to False.
    ''' </summary>
    Private m_boLineCalculatorSpeakNextString As Boolean
    ''' <summary>
    ''' A String field starts as Nothing, not as a zero-length string. Code that reads it before any
    ''' assignment must allow for Nothing.
    ''' </summary>
    Private m_strSpeakString As String

    ' ## Variable as Flag for Speaking setting
    Private m_intSpeakCalulatorLineVerbalizedFlag As Integer

    ' ## Variable as Flag for Speaking setting insert_replace_variable_in_calculator_line
    Private m_intSpeakInsertReplaceVarInCalculatorLineFlag As Integer

    ' ## Variable as Flag for marking text in LineCalculatorTextBox
    Private boMakeLineCalculatorTextBoxSelection As Boolean
    ''' <summary>
    ''' The start position defaults to 0 until assigned. It stands next to the selection flag above
    ''' it and has the same Integer default as the cursor position field.
    ''' </summary>
    Private intStartPositionLineCalculatorTextBoxSelection As Integer

    ' ## Variable as Flag for replacing text in CalculatorLine by pressing inside/outside LineCalculatorTextBox
    Private boChangeCalculatorLineByProgramm As Boolean

    ' ## Variable for Status of CalculationLine
    Private m_enStatusCalculationLine As ENUM_STATUS_CALCULATIONLINE_TYP

    ' ## Variable for Last result of CalculationLine
    Private m_strResultLast As String

    ' #####################################################################################################################################
    ' ##
    ' ## Constants of form
    ' ##
    ' #####################################################################################################################################

    ' ## Constants for setting file (LineCalculator)
    Private Const C_SETTINGFILE_LINECALCULATOR As String = "APPLINECALCULATOR_SETTING.XML"

    ' ## Constants for setting sections (LineCalculator)
    Private Const C_SECTION_APP_LINECALCULATOR As String = "APP_LINECALCULATOR"
    ''' <summary>
    ''' The section names are plain string constants. Because they are Private, only this class can
    ''' refer to them.
    ''' </summary>
    Private Const C_SECTION_FORM_LINECALCULATOR_COMPONENT As String = "FORM_LINECALCULATOR_COMPONENT"
    Private Const C_SECTION_FORM_LINECALCULATOR_MENU As String = "FORM_LINECALCULATOR_MENU"
    Private Const C_SECTION_FORM_LINECALCULATOR_SHORTCUT As String = "FORM_LINECALCULATOR_SHORTCUT"
    Private Const C_SECTION_LINECALCULATOR_ERROR_MESSAGES As String = "LINECALCULATOR_ERROR_MESSAGES"
    Private Const C_SECTION_LINECALCULATOR_SPEECHMESSAGES As String = "LINECALCULATOR_SPEECH_MESSAGES"
    Private Const C_SECTION_LINECALCULATOR_OPERATIONS As String = "LINECALCULATOR_OPERATIONS"
    ''' <summary>
    ''' This value differs from the one above it only by its trailing part. Mixing the two up
    ''' selects a different section.
    ''' </summary>
    Private Const C_SECTION_LINECALCULATOR_OPERATION_SPEAKING As String = "LINECALCULATOR_OPERATIONS_SPEAKING"

    ''' <summary>
    ''' Unlike the other section constants, this one is Friend, so any type in the same assembly can
    ''' read it. Changing its text affects every such reader, not just this form.
    ''' </summary>
    Friend Const C_SECTION_FORM_LINECALCULATORSETTINGS_COMPONENT As String = "FORM_LINECALCULATORSETTINGS_COMPONENT"
    ''' <summary>
    ''' Back to Private, like the other section names.
    ''' </summary>
    Private Const C_SECTION_FORM_LINECALCULATORSETTINGS_MENU As String = "FORM_LINECALCULATORSETTINGS_MENU"

    ' #####################################################################################################################################
    ' ##
    ' ## Menu
    ' ##
    ' #####################################################################################################################################

    Friend WithEvents MI_CelsiusInFahrenheit As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Like the menu items further down, the conversion items are Friend and WithEvents. Click
    ''' handlers can bind to them through Handles clauses.
    ''' </summary>
    Friend WithEvents MI_CentimetreInInch As System.Windows.Forms.MenuItem
    Friend WithEvents MI_FeetInMeter As System.Windows.Forms.MenuItem
    Friend WithEvents MI_MeterInFeet As System.Windows.Forms.MenuItem
    Friend WithEvents MI_OzInKg As System.Windows.Forms.MenuItem
    Friend WithEvents MI_KgInOz As System.Windows.Forms.MenuItem
    Friend WithEvents MI_GallonInLiter As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The conversion items come in pairs that run in opposite directions. Examples are centimetre
    ''' to inch here and inch to centimetre later, and litre to gallon against gallon to litre.
    ''' </summary>
    Friend WithEvents MI_LiterInGallon As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' A Private string constant that sits among the menu fields but is not itself a menu item.
    ''' </summary>
    Private Const C_SECTION_LINECALCULATORSETTINGS_SETTINGS As String = "SETTINGS"

    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so a Tick handler can touch the controls
    ''' without marshalling.
    ''' </summary>
    Friend WithEvents LineCalculatorTimer As System.Windows.Forms.Timer
    Friend WithEvents MI_math_functions As System.Windows.Forms.MenuItem
    Friend WithEvents MI_fundamental_operations As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The four basic operation items each get a field of their own, so each can carry a separate
    ''' Click handler.
    ''' </summary>
    Friend WithEvents MI_plus As System.Windows.Forms.MenuItem
    Friend WithEvents MI_minus As System.Windows.Forms.MenuItem
    Friend WithEvents MI_multiplication As System.Windows.Forms.MenuItem
    Friend WithEvents MI_division As System.Windows.Forms.MenuItem
    Friend WithEvents MI_extended As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The extended operation items follow the same one-field-per-item layout as the basic ones.
    ''' </summary>
    Friend WithEvents MI_percent As System.Windows.Forms.MenuItem
    Friend WithEvents MI_square_root As System.Windows.Forms.MenuItem
    Friend WithEvents MI_power As System.Windows.Forms.MenuItem
    Friend WithEvents MI_exp As System.Windows.Forms.MenuItem
    Friend WithEvents MI_logarithm As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Base10_logarithm As System.Windows.Forms.MenuItem
    Friend WithEvents MI_modulo As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Sine, cosine and tangent each have a parent item followed by four variant items in the same
    ''' order: degree, radians, hyperbolic and arcus.
    ''' </summary>
    Friend WithEvents MI_main_sine As System.Windows.Forms.MenuItem
    Friend WithEvents MI_sine_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_sine_radians As System.Windows.Forms.MenuItem
    Friend WithEvents MI_sine_hyperbolic_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_sine_arcus_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_main_cosine As System.Windows.Forms.MenuItem
    Friend WithEvents MI_cosine_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_cosine_radians As System.Windows.Forms.MenuItem
    Friend WithEvents MI_cosine_hyperbolic_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_cosine_arcus_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_main_tangent As System.Windows.Forms.MenuItem
    Friend WithEvents MI_tangent_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_tangent_radians As System.Windows.Forms.MenuItem
    Friend WithEvents MI_tangent_hyperbolic_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_tangent_arcus_degree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_expressions As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Constant and bracket items each have their own field, so inserting each symbol can be
    ''' handled separately.
    ''' </summary>
    Friend WithEvents MI_pi As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Euler As System.Windows.Forms.MenuItem
    Friend WithEvents MI_bracket_open As System.Windows.Forms.MenuItem
    Friend WithEvents MI_bracket_close As System.Windows.Forms.MenuItem
    Friend WithEvents MI_execute_calculation As System.Windows.Forms.MenuItem
    Friend WithEvents MI_UserConstant As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' X, Y and Z each have a parent item and the same four entries in the same order: Insert,
    ''' InsertEntry, InsertIn and Speak. Keep that order when adding or editing one group.
    ''' </summary>
    Friend WithEvents MI_UserConstantX As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertX As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertXEntry As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertInX As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SpeakX As System.Windows.Forms.MenuItem
    Friend WithEvents MI_UserConstantY As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertY As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertYEntry As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertInY As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SpeakY As System.Windows.Forms.MenuItem
    Friend WithEvents MI_UserConstantZ As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertZ As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertZEntry As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InsertInZ As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SpeakZ As System.Windows.Forms.MenuItem
    Friend WithEvents MI_conversion As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' These items complete the conversion pairs declared near the top of the menu fields. The
    ''' radians/degree pair is declared only here.
    ''' </summary>
    Friend WithEvents MI_FahrenheitInCelsius As System.Windows.Forms.MenuItem
    Friend WithEvents MI_InchInCentimetre As System.Windows.Forms.MenuItem
    Friend WithEvents MI_RadiansInDegree As System.Windows.Forms.MenuItem
    Friend WithEvents MI_DegreeInRadians As System.Windows.Forms.MenuItem
    Friend WithEvents MI_edit As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Each edit item has its own field, so each edit action can have its own handler.
    ''' </summary>
    Friend WithEvents MI_clear_calculation_line As System.Windows.Forms.MenuItem
    Friend WithEvents MI_clear_character_backward As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_last_and_clear As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_list_clear As System.Windows.Forms.MenuItem
    Friend WithEvents MI_calculator_line_list_clear As System.Windows.Forms.MenuItem
    Friend WithEvents MI_CopyResultIntoClipboard As System.Windows.Forms.MenuItem
    Friend WithEvents MI_view As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The calculator line list and the memory list each get next, previous and last items in the
    ''' same order.
    ''' </summary>
    Friend WithEvents MI_calculator_line_list As System.Windows.Forms.MenuItem
    Friend WithEvents MI_calculator_line_list_next As System.Windows.Forms.MenuItem
    Friend WithEvents MI_calculator_line_list_previous As System.Windows.Forms.MenuItem
    Friend WithEvents MI_calculator_line_list_last As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_list As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_list_next As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_list_previous As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_list_last As System.Windows.Forms.MenuItem
    Friend WithEvents MI_extra As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_functions As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Memory insert, add, plus and minus each have a separate field, next to the item for speaking
    ''' the last memory entry.
    ''' </summary>
    Friend WithEvents MI_memory_last_insert As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_add As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_plus As System.Windows.Forms.MenuItem
    Friend WithEvents MI_memory_minus As System.Windows.Forms.MenuItem
    Friend WithEvents MI_speak_memory_list_last As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Separate from the speak flag fields above. Whatever this item toggles has to be linked to
    ''' those fields by handler code.
    ''' </summary>
    Friend WithEvents MI_speakcalculationlineverbalized As System.Windows.Forms.MenuItem
    Friend WithEvents MI_settings As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The last menu field. It sits beside the other top-level items such as settings.
    ''' </summary>
    Friend WithEvents MI_MAIN As System.Windows.Forms.MenuItem

    #End Region

End Class
