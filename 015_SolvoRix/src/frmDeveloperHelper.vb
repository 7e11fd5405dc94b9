' Shows the AT command traffic sent to and received from a phone, can append each line to a text
' log on the storage card, and sends single commands or a macro of commands read from an XML user
' file. Commands leave the form only through the OnSendATCommand event, with a carriage return
' added, and callers pass traffic back in through Input_OutgoingList and Input_IncomingList. The
' Start and LogFile checkboxes share one StreamWriter, which either checkbox handler opens or
' closes. ATMacro_Start sends the first macro command and arms the timer, and each tick runs
' ATMacro_Next until a numbered key is missing, which restores the checkbox states saved at start.
Imports System.IO

Public Class frmDeveloperHelper

	''' <summary>
	''' Holds the Start, LogFile and StopConnectionPolling checkbox states saved by ATMacro_Start,
	''' which ATMacro_Next (at macro end) and ATMacro_Cancel write back.
	''' </summary>
	Public Class clsDeveloperHelperSettings

		Public boStart As Boolean = False
		Public boLogFile As Boolean = False
		Public boStopConnectionPolling As Boolean = False

	End Class

	Public Event OnSendATCommand(ByVal strATCommand As String)
	Public Event Event_Done()

	''' <summary>
	''' Created in MyNew with this form; the macro reads go through the shared ReadUserData member
	''' of the type, not through this instance.
	''' </summary>
	Private WithEvents FormReader As Pronto.FormReader

	''' <summary>
	''' Opened by either checkbox handler only when both Start and LogFile are checked, and set to
	''' Nothing when one of them is unchecked.
	''' </summary>
	Private StreamWriterATDump As StreamWriter
	Private m_FilePath_Macro_Pronto_Phone_ATCommandsXML As String = ""
	''' <summary>
	''' Index appended to the macro key names; it starts at 0, or at 1 when no key 0 exists.
	''' </summary>
	Private m_intMacro_ATCommand_Counter As Integer = 0
	''' <summary>
	''' Blocks a second ATMacro_Start. Once ATMacro_Cancel clears it, a late timer tick makes
	''' ATMacro_Next exit without sending.
	''' </summary>
	Private m_boMacro_ATCommand_IsRunning As Boolean = False
	''' <summary>
	''' Kept current by the Activated and Deactivate handlers; the end-of-macro message is shown
	''' only while this is True.
	''' </summary>
	Private m_boIsActivated As Boolean = False

	Private m_objclsDeveloperSettings As clsDeveloperHelperSettings

	Private Const C_XML_MACROATCOMMAND_SECTION_SETTINGS As String = "setting"
	Private Const C_XML_MACROATCOMMAND As String = "PHONE_ATCOMMAND_MACRO.XML"
	Private Const C_XML_MACROATCOMMAND_SECTION_ATCOMMANDS As String = "ATCommands_Macro"
	Private Const C_XML_MACROATCOMMAND_KEY_ATCOMMAND_TEXT As String = "Text_ATCommand_"
	Private Const C_XML_MACROATCOMMAND_KEY_ATCOMMAND_WAITTIME_RESPONSE As String = "WaitTime_Response_ATCommand_"
	''' <summary>
	''' Milliseconds. Used when a wait time is missing, not numeric, negative or above 120000.
	''' </summary>
	Private Const C_WAITTIME_RESPONSE_DEFAULT As Integer = 2000

	Private Sub MyNew()

		Me.FormReader = New Pronto.FormReader(Me, False)

		m_objclsDeveloperSettings = New clsDeveloperHelperSettings

		TB_IncomingLine.NonLiteraryContext = True
		TB_ATCommand.NonLiteraryContext = True

	End Sub

	Public Sub New()
		MyBase.New()

		InitializeComponent()

		MyNew()

	End Sub

	''' <summary>
	''' Any exception from setting focus is ignored.
	''' </summary>
	Public Sub Start_Dialog()

		Try
			CB_Start.Focus()
		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Callers can read this to see whether traffic is being recorded; it follows the Start
	''' checkbox directly.
	''' </summary>
	Public ReadOnly Property Running() As Boolean
		Get
			Return CB_Start.Checked
		End Get
	End Property

	Public ReadOnly Property Dump() As Boolean
		Get
			Return CB_LogFile.Checked
		End Get
	End Property

	Private Sub BT_Line_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Line.Click
		Me.TB_IncomingLine.Text = Me.LB_Incoming.SelectedItem
	End Sub

	Private Sub BT_SendATCommand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_SendATCommand.Click
		' Chr(13), a carriage return, ends the command line. Macro commands get the same
		' terminator.
		RaiseEvent OnSendATCommand(Me.TB_ATCommand.Text & Chr(13))
	End Sub

	''' <summary>
	''' Ignored unless Start is checked. Otherwise the line is logged if LogFile is checked and is
	''' then added to the outgoing list.
	''' </summary>
	Public Sub Input_OutgoingList(ByVal strInfo As String)

		Try

			If Not Me.CB_Start.Checked = True Then
				Exit Sub
			End If

			' If the write throws, for example because no writer is open, a single marker line is
			' tried and its own failure ignored, so the list update below still runs.
			Try

				If Me.CB_LogFile.Checked = True Then
					StreamWriterATDump.WriteLine("Out_Start " & strInfo & " Out_End")
				End If

			Catch ex As Exception

				Try
					StreamWriterATDump.WriteLine("Out_Error")
				Catch ex2 As Exception

				End Try

			End Try

			' Trims before adding, so the list never holds more than 31 entries.
			While LB_Outgoing.Items.Count > 30
				LB_Outgoing.Items.RemoveAt(0)
			End While

			LB_Outgoing.Items.Add(strInfo)

			' Selecting the newest entry keeps it in view.
			LB_Outgoing.SelectedIndex = LB_Outgoing.Items.Count - 1

		Catch ex As Exception

		End Try

	End Sub

	Public Sub Input_IncomingList(ByVal strInfo As String)

		Try

			If Not Me.CB_Start.Checked = True Then
				Exit Sub
			End If

			Try
				If Me.CB_LogFile.Checked = True Then
					StreamWriterATDump.WriteLine("In_Start " & strInfo & " In_End")
				End If
			Catch ex As Exception
				Try
					StreamWriterATDump.WriteLine("In_ERROR")
				Catch ex2 As Exception

				End Try
			End Try

			' Trims in blocks: on arrival with 101 items the 30 oldest go, leaving 71, and the new
			' line makes 72.
			If Me.LB_Incoming.Items.Count > 100 Then

				For i As Integer = 1 To 30
					Me.LB_Incoming.Items.RemoveAt(0)
				Next

			End If

			LB_Incoming.Items.Add(strInfo)

			LB_Incoming.SelectedIndex = LB_Incoming.Items.Count - 1

		Catch ex As Exception

		End Try

	End Sub

	Private Sub MI_CLose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_CLose.Click
		' Hides rather than closes, so the lists, the open log and a running macro stay as they
		' are.
		RaiseEvent Event_Done()
		Me.Hide()
	End Sub

	Private Sub MI_StartATMacro_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_StartATMacro.Click
		Me.ATMacro_Start()
	End Sub

	Private Sub MI_CancelATCommandMacro_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MI_CancelATCommandMacro.Click
		Me.ATMacro_Cancel()
	End Sub

	''' <summary>
	''' The log opens only when Start and LogFile are both checked. Unchecking Start closes the log
	''' even if LogFile stays checked.
	''' </summary>
	Private Sub CB_Start_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CB_Start.CheckedChanged

		Try

			If CB_Start.Checked = True Then

				If Me.CB_LogFile.Checked = True Then

					Dim strpath As String = Pronto.Strings.Pathes.StorageCard & "\Pronto_Phone_Log_ATCommands.txt"

					' Any existing writer is closed first, so only one handle to the log file is
					' ever held.
					If Not StreamWriterATDump Is Nothing Then
						StreamWriterATDump.Flush()
						StreamWriterATDump.Close()
					End If

					' AppendText keeps earlier sessions in the file. AutoFlush writes each line at
					' once, so the log holds everything written before a crash.
					StreamWriterATDump = File.AppendText(strpath)
					StreamWriterATDump.AutoFlush = True
					StreamWriterATDump.WriteLine("************************** Log Start **************************")
					StreamWriterATDump.WriteLine("****************************************************************")
					StreamWriterATDump.WriteLine("****************************************************************")

				End If

			Else

				Try

					If Not StreamWriterATDump Is Nothing Then
						StreamWriterATDump.WriteLine("****************************************************************")
						StreamWriterATDump.WriteLine("************************** Log End **************************")
						StreamWriterATDump.WriteLine("****************************************************************")
						StreamWriterATDump.Flush()
						StreamWriterATDump.Close()
						StreamWriterATDump = Nothing
					End If

				Catch ex As Exception

				End Try

			End If

		Catch ex As Exception

		End Try


	End Sub

	''' <summary>
	''' Mirrors the Start handler, with the two checkboxes swapped, so the order in which they are
	''' ticked makes no difference.
	''' </summary>
	Private Sub CB_Dump_AT_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CB_LogFile.CheckedChanged

		Try

			If CB_LogFile.Checked = True Then

				If CB_Start.Checked = True Then

					Dim strpath As String = Pronto.Strings.Pathes.StorageCard & "\Pronto_Phone_Log_ATCommands.txt"

					If Not StreamWriterATDump Is Nothing Then
						StreamWriterATDump.Flush()
						StreamWriterATDump.Close()
					End If

					StreamWriterATDump = File.AppendText(strpath)
					StreamWriterATDump.AutoFlush = True
					StreamWriterATDump.WriteLine("************************** Log Start **************************")
					StreamWriterATDump.WriteLine("****************************************************************")
					StreamWriterATDump.WriteLine("****************************************************************")

				End If


			Else

				Try

					If Not StreamWriterATDump Is Nothing Then
						StreamWriterATDump.WriteLine("****************************************************************")
						StreamWriterATDump.WriteLine("************************** Log End **************************")
						StreamWriterATDump.WriteLine("****************************************************************")
						StreamWriterATDump.Flush()
						StreamWriterATDump.Close()
						StreamWriterATDump = Nothing
					End If

				Catch ex As Exception

				End Try

			End If

		Catch ex As Exception

		End Try


	End Sub

	Private Sub ATMacro_Start()

		Try


			Me.m_FilePath_Macro_Pronto_Phone_ATCommandsXML = Pronto.Strings.Pathes.User() & "\" & C_XML_MACROATCOMMAND

			' Existence is checked on the full path under the user folder, while ReadUserData
			' below is given only the file name.
			If File.Exists(Me.m_FilePath_Macro_Pronto_Phone_ATCommandsXML) = False Then
				Pronto.StandardDialogs.MsgBox.Show("Error macro file not found : " & Me.m_FilePath_Macro_Pronto_Phone_ATCommandsXML, Pronto.StandardDialogs.MsgBox.enButtons.OK, Pronto.StandardDialogs.MsgBox.enDefaultBt.Second, AddressOf MB_MacroFileNotFound)
				Exit Sub
			End If

			If Me.m_boMacro_ATCommand_IsRunning = True Then
				Pronto.StandardDialogs.MsgBox.Show("Error previous macro is still running", Pronto.StandardDialogs.MsgBox.enButtons.OK, Pronto.StandardDialogs.MsgBox.enDefaultBt.Second, AddressOf MB_PreviousMacroIsStillRunning)
				Exit Sub
			End If

			Timer_MacroAtCommands.Enabled = False

			Dim intWaitTime_Response As Integer = 0

			Me.m_intMacro_ATCommand_Counter = 0

			Dim strATcommand As String
			strATcommand = Pronto.FormReader.ReadUserData(C_XML_MACROATCOMMAND, C_XML_MACROATCOMMAND_SECTION_ATCOMMANDS, C_XML_MACROATCOMMAND_KEY_ATCOMMAND_TEXT & Me.m_intMacro_ATCommand_Counter.ToString, "")

			' Numbering may start at 0 or 1. If neither key exists, nothing is sent and the
			' checkboxes are left untouched.
			If strATcommand.Length = 0 Then

				' try at command on line 1 (instead 0)
				Me.m_intMacro_ATCommand_Counter = 1
				strATcommand = Pronto.FormReader.ReadUserData(C_XML_MACROATCOMMAND, C_XML_MACROATCOMMAND_SECTION_ATCOMMANDS, C_XML_MACROATCOMMAND_KEY_ATCOMMAND_TEXT & Me.m_intMacro_ATCommand_Counter.ToString, "")

				If strATcommand.Length = 0 Then

					Pronto.StandardDialogs.MsgBox.Show("Error missing at command text in macro file : " & Me.m_FilePath_Macro_Pronto_Phone_ATCommandsXML, Pronto.StandardDialogs.MsgBox.enButtons.OK, Pronto.StandardDialogs.MsgBox.enDefaultBt.Second, AddressOf MB_MissingATCommandTextInMacroFile)
					Exit Sub

				End If

			End If

			Dim strWaitTime_Response As String
			' Wait time for the same index. For example, "500" gives 500 ms, while "-5", "150000",
			' a missing key, or "abc" (where CInt throws) gives 2000.
			strWaitTime_Response = Pronto.FormReader.ReadUserData(C_XML_MACROATCOMMAND, C_XML_MACROATCOMMAND_SECTION_ATCOMMANDS, C_XML_MACROATCOMMAND_KEY_ATCOMMAND_WAITTIME_RESPONSE & Me.m_intMacro_ATCommand_Counter.ToString, "")

			If strWaitTime_Response.Length = 0 Then
				intWaitTime_Response = C_WAITTIME_RESPONSE_DEFAULT
			Else
				Try
					intWaitTime_Response = CInt(strWaitTime_Response)
					If intWaitTime_Response < 0 Then
						intWaitTime_Response = C_WAITTIME_RESPONSE_DEFAULT
					End If
					If intWaitTime_Response > 120000 Then
						intWaitTime_Response = C_WAITTIME_RESPONSE_DEFAULT
					End If

				Catch ex As Exception
					intWaitTime_Response = C_WAITTIME_RESPONSE_DEFAULT
				End Try
			End If

			' save current setting
			Me.m_objclsDeveloperSettings.boStart = CB_Start.Checked
			' Snapshot taken before the macro settings below overwrite the checkboxes.
			Me.m_objclsDeveloperSettings.boLogFile = CB_LogFile.Checked
			Me.m_objclsDeveloperSettings.boStopConnectionPolling = CB_StopConnectionPolling.Checked

			' set debug settings from macro

			Dim strMacroSetting As String

			' A missing key reads as "1" and a non-numeric value also checks the box, so only a
			' number other than 1 unchecks it.
			strMacroSetting = Pronto.FormReader.ReadUserData(C_XML_MACROATCOMMAND, C_XML_MACROATCOMMAND_SECTION_SETTINGS, "stop_connection_polling", "1")
			Try
				If CInt(strMacroSetting) = 1 Then
					CB_StopConnectionPolling.Checked = True
				Else
					CB_StopConnectionPolling.Checked = False
				End If
			Catch ex As Exception
				CB_StopConnectionPolling.Checked = True
			End Try

			' LogFile is set before Start, so when Start turns on, its handler finds LogFile
			' already decided and opens the log if needed.
			strMacroSetting = Pronto.FormReader.ReadUserData(C_XML_MACROATCOMMAND, C_XML_MACROATCOMMAND_SECTION_SETTINGS, "log_file", "1")
			Try
				If CInt(strMacroSetting) = 1 Then
					CB_LogFile.Checked = True
				Else
					CB_LogFile.Checked = False
				End If
			Catch ex As Exception
				CB_LogFile.Checked = True
			End Try

			strMacroSetting = Pronto.FormReader.ReadUserData(C_XML_MACROATCOMMAND, C_XML_MACROATCOMMAND_SECTION_SETTINGS, "start", "1")
			Try
				If CInt(strMacroSetting) = 1 Then
					CB_Start.Checked = True
				Else
					CB_Start.Checked = False
				End If
			Catch ex As Exception
				CB_Start.Checked = True
			End Try

			' Set before sending so that a timer tick always finds the macro marked as running.
			Me.m_boMacro_ATCommand_IsRunning = True

			RaiseEvent OnSendATCommand(strATcommand & Chr(13))

			' The interval is a fixed pause after sending. The next command follows when it
			' expires, whatever the phone has answered.
			Timer_MacroAtCommands.Interval = intWaitTime_Response
			Timer_MacroAtCommands.Enabled = True

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Each message box callback only brings the form back to the front; the button result is not
	''' used.
	''' </summary>
	Private Sub MB_MissingATCommandTextInMacroFile(ByVal result As DialogResult)
		Me.BringToFront()
	End Sub

	Private Sub MB_MacroFileNotFound(ByVal result As DialogResult)
		Me.BringToFront()
	End Sub

	Private Sub MB_PreviousMacroIsStillRunning(ByVal result As DialogResult)
		Me.BringToFront()
	End Sub

	Private Sub MB_EndOfATCommandMacro(ByVal result As DialogResult)
		Me.BringToFront()
	End Sub

	Private Sub MB_ActivateDebugModus(ByVal result As DialogResult)
		Me.BringToFront()
	End Sub

	''' <summary>
	''' Runs on each timer tick and sends the command at the next index, or ends the macro at the
	''' first missing index.
	''' </summary>
	Private Sub ATMacro_Next()

		Try

			' Stopped first so that no further tick fires while this command is handled. It is
			' re-armed below with the new wait time.
			Timer_MacroAtCommands.Enabled = False

			If Me.m_boMacro_ATCommand_IsRunning = False Then
				Exit Sub
			End If

			Dim intWaitTime_Response As Integer = 0

			Me.m_intMacro_ATCommand_Counter += 1

			Dim strATcommand As String
			strATcommand = Pronto.FormReader.ReadUserData(C_XML_MACROATCOMMAND, C_XML_MACROATCOMMAND_SECTION_ATCOMMANDS, C_XML_MACROATCOMMAND_KEY_ATCOMMAND_TEXT & Me.m_intMacro_ATCommand_Counter.ToString, "")

			' A gap ends the macro: with keys 0, 1 and 3, key 3 is never sent.
			If strATcommand.Length = 0 Then

				' restore saved setting
				CB_Start.Checked = Me.m_objclsDeveloperSettings.boStart
				CB_LogFile.Checked = Me.m_objclsDeveloperSettings.boLogFile
				CB_StopConnectionPolling.Checked = Me.m_objclsDeveloperSettings.boStopConnectionPolling

				Me.m_boMacro_ATCommand_IsRunning = False

				' When the form is not active, the macro ends without a message.
				If Me.m_boIsActivated = True Then
					Pronto.StandardDialogs.MsgBox.Show("End of AT command macro", Pronto.StandardDialogs.MsgBox.enButtons.OK, Pronto.StandardDialogs.MsgBox.enDefaultBt.Second, AddressOf MB_EndOfATCommandMacro)
				End If

				Exit Sub

			End If

			Dim strWaitTime_Response As String
			strWaitTime_Response = Pronto.FormReader.ReadUserData(C_XML_MACROATCOMMAND, C_XML_MACROATCOMMAND_SECTION_ATCOMMANDS, C_XML_MACROATCOMMAND_KEY_ATCOMMAND_WAITTIME_RESPONSE & Me.m_intMacro_ATCommand_Counter.ToString, "")

			If strWaitTime_Response.Length = 0 Then
				intWaitTime_Response = C_WAITTIME_RESPONSE_DEFAULT
			Else
				Try
					intWaitTime_Response = CInt(strWaitTime_Response)
					If intWaitTime_Response < 0 Then
						intWaitTime_Response = C_WAITTIME_RESPONSE_DEFAULT
					End If
					If intWaitTime_Response > 120000 Then
						intWaitTime_Response = C_WAITTIME_RESPONSE_DEFAULT
					End If

				Catch ex As Exception
					intWaitTime_Response = C_WAITTIME_RESPONSE_DEFAULT
				End Try
			End If

			RaiseEvent OnSendATCommand(strATcommand & Chr(13))

			Timer_MacroAtCommands.Interval = intWaitTime_Response
			Timer_MacroAtCommands.Enabled = True

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Restores the saved checkboxes and stops the timer. If no macro was ever started, the
	''' defaults in the settings object (all False) are applied.
	''' </summary>
	Private Sub ATMacro_Cancel()

		Try

			' restore saved setting
			CB_Start.Checked = Me.m_objclsDeveloperSettings.boStart
			CB_LogFile.Checked = Me.m_objclsDeveloperSettings.boLogFile
			CB_StopConnectionPolling.Checked = Me.m_objclsDeveloperSettings.boStopConnectionPolling

			Timer_MacroAtCommands.Enabled = False

			Me.m_boMacro_ATCommand_IsRunning = False

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Each tick advances the macro by one command.
	''' </summary>
	Private Sub Timer_MacroAtCommands_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer_MacroAtCommands.Tick
		Me.ATMacro_Next()
	End Sub

	''' <summary>
	''' Activated and Deactivate keep m_boIsActivated in step with focus, which ATMacro_Next uses to
	''' decide whether to show its message.
	''' </summary>
	Private Sub frmDeveloperHelper_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
		Me.m_boIsActivated = True
	End Sub

	Private Sub frmDeveloperHelper_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
		Me.m_boIsActivated = False
	End Sub

End Class
