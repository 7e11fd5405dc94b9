' Builds the line calculator form by resetting its state and speech fields, running designer setup
' and then MyNew, and passes disposal straight to the base form.
Option Strict Off
Option Explicit On 

Partial Public Class frmLineCalculator
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
		' These fields are set before InitializeComponent, so they already hold these values while
		' designer setup runs.
		boInitForm = False
		boLoadForm = False
		boPreLoadForm = False
		intCursorPositionLineCalculatorTextBox = 0
		m_boLineCalculatorSpeak = True
		m_boLineCalculatorSpeakNextString = True
		m_strSpeakString = ""
		m_intSpeakCalulatorLineVerbalizedFlag = 0
		m_intSpeakInsertReplaceVarInCalculatorLineFlag = 0
		boMakeLineCalculatorTextBoxSelection = True
		intStartPositionLineCalculatorTextBoxSelection = -1
		boChangeCalculatorLineByProgramm = False
		m_strResultLast = ""
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		' MyNew runs only after InitializeComponent, so the designer-created controls exist when
		' it is called.
		MyNew()
	End Sub
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub
#End Region 
End Class
