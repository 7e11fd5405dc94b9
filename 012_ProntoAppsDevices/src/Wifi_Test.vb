Imports System.Runtime.InteropServices
Imports ProntoLib


Public Class Wifi_Test
    Public Shared boChildWindowsDone As Boolean = False

    Friend WithEvents FormReader As Pronto.FormReader
    Public Event Event_Done()

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        MyNew()
    End Sub

    Public Sub MyNew()

        ' form reader gets an instance of FormReader, which deals with reading xml files
        ' created with the Pronto Form Creator.  an xml file can contain a form
        FormReader = New Pronto.FormReader(Me, False)

        With FormReader
            ' assign the contents of Wifi.xml to this form
            .LocalizeControls("Wifi.xml", Nothing)
            .SetDefaultButton(BT_OK)
            ' OK serves as both default and cancel button.
            .SetCancelButton(BT_OK)

        End With

    End Sub

    Public Overloads Sub Show()

        MyBase.Show()

        ' this forces this form to become the active form
        Me.BringToFront()

        ' set the focus to the first textbox
        TB_NewSSCR0Value.Focus()

    End Sub

    ''' <summary>
    ''' Clears only the read-back boxes. The entry boxes keep the last input.
    ''' </summary>
    Public Sub Init()
        TB_CurrentSSCR0ValueHex.Text = ""
        TB_CurrentSSCR1Value.Text = ""
    End Sub

    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click

        ' Raised before Hide, so handlers run while the form is still shown.
        RaiseEvent Event_Done()
        Me.Hide()

    End Sub

    Private Sub BT_SETSSCR0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_SETSSCR0.Click
        Try

            ' Empty or non-hex text throws here. The Catch reports it, so nothing is written and the
            ' registry is not saved.
            Dim intNewSSCR0Value As Integer = CInt("&H" & TB_NewSSCR0Value.Text)

            Dim registryKey As Microsoft.Win32.RegistryKey

            ' Opened writable because SetValue needs it. If the key is absent this returns Nothing
            ' and SetValue throws into the Catch.
            registryKey = _
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BGW1\Parms", True)
            ' the default value has this format: FF FF FF FF
            registryKey.SetValue("SSCR0", intNewSSCR0Value, Microsoft.Win32.RegistryValueKind.DWord)
            registryKey.Close()

            Dim pronto_obj As New ProntoLib.Utilities
            ' Reached only when the write above succeeded. Any earlier exception skips the save.
            pronto_obj.SaveRegistry()

        Catch ex As Exception
            Pronto.StandardDialogs.MsgBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub BT_GetCurrentSSCR0Value_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_GetCurrentSSCR0Value.Click
        Try

            Dim objCurrentSSCR0Value As Object


            Dim registryKey As Microsoft.Win32.RegistryKey

            registryKey = _
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BGW1\Parms")

            objCurrentSSCR0Value = registryKey.GetValue("SSCR0")

            registryKey.Close()

            ' A missing value comes back as Nothing, which CInt turns into 0, so the box shows
            ' "0". A missing key leaves the box unchanged.
            TB_CurrentSSCR0ValueHex.Text = DecToHex(CInt(objCurrentSSCR0Value))

        Catch ex As Exception
        End Try

    End Sub

    Private Sub BT_SETSSCR1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_SETSSCR1.Click
        Try
            ' Set SSCR1 New Value

            Dim intNewSSCR1Value As Integer = CInt("&H" & TB_NewSSCR1Value.Text)

            Dim registryKey As Microsoft.Win32.RegistryKey

            registryKey = _
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BGW1\Parms", True)
            ' the default value has this format: FF FF FF FF
            registryKey.SetValue("SSCR1", intNewSSCR1Value, Microsoft.Win32.RegistryValueKind.DWord)
            registryKey.Close()

            Dim pronto_obj As New ProntoLib.Utilities
            pronto_obj.SaveRegistry()

        Catch ex As Exception
            Pronto.StandardDialogs.MsgBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BT_GetCurrentSSCR1Value_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_GetCurrentSSCR1Value.Click
        Try
            ' Get SSCR1 Current value from registry

            Dim objCurrentSSCR1Value As Object


            Dim registryKey As Microsoft.Win32.RegistryKey

            registryKey = _
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BGW1\Parms")

            objCurrentSSCR1Value = registryKey.GetValue("SSCR1")

            registryKey.Close()

            TB_CurrentSSCR1Value.Text = DecToHex(CInt(objCurrentSSCR1Value))

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Lowercase, no leading zeros, e.g. 255 gives "ff" and -1 gives "ffffffff".
    ''' </summary>
    Private Function DecToHex(ByVal decValue As Integer) As String
        Return String.Format("{0:x}", decValue)

    End Function

    <DllImport("CoreDLL", EntryPoint:="GetForegroundWindow", SetLastError:=True, _
      CharSet:=CharSet.Ansi, ExactSpelling:=True, _
      CallingConvention:=CallingConvention.StdCall)> _
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    Friend Shared Function CheckForegroundWindow() As String
        Dim hwnd As IntPtr
        Dim out As String = "unknown window"

        Try
            ' Get handle Foreground window
            hwnd = GetForegroundWindow()

            If hwnd = IntPtr.Zero Then
                out = "Unknown window (got no handle)"
                ' Skips only the title lookup. The thread and process lookup below still runs with
                ' a zero handle.
                Exit Try
            End If

            out = GetWindowText(hwnd)

        Catch ex As Exception
        End Try

        Dim ThreadID As Int32 = 0
        Try
            ' Writes into the shared intProcessID, which MyEnumWindowProc uses as its filter. If
            ' this throws, the previous value stays.
            ThreadID = GetWindowThreadProcessId(hwnd, intProcessID)
        Catch ex As Exception
        End Try

        ' strChildWindows holds whatever the last GetChildWindows run left. Nothing adds as an
        ' empty string.
        out = out & " HWND = " & hwnd.ToString & Wifi_Test.strChildWindows & " ProcessID= " & intProcessID.ToString & " ThreadID=" & ThreadID.ToString

        Return out
    End Function

    <DllImport("CoreDLL.DLL", _
       CharSet:=CharSet.Ansi, SetLastError:=True, _
         ExactSpelling:=True, EntryPoint:="LocalAlloc", _
         CallingConvention:=CallingConvention.StdCall)> _
Private Shared Function LocalAlloc(ByVal uFlags As Integer, _
         ByVal uBytes As Integer) As IntPtr
    End Function

    <DllImport("CoreDLL.DLL", _
         CharSet:=CharSet.Ansi, SetLastError:=True, _
         ExactSpelling:=True, EntryPoint:="LocalFree", _
         CallingConvention:=CallingConvention.StdCall)> _
    Private Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
    End Function

    Private Shared Function GetWindowText(ByVal hwnd As IntPtr) As String
        Const size As Integer = 100
        ' &H40 is LMEM_ZEROINIT. The zeroed buffer still ends in a terminator for PtrToStringUni
        ' when SendMessage copies no text.
        Dim sb As IntPtr = LocalAlloc(&H40, size)
        If sb = IntPtr.Zero Then
            Return "allocation problem in GetWindowText"
        End If

        Dim out As String = ""
        Dim msg As New Microsoft.WindowsCE.Forms.Message
        msg.HWnd = hwnd
        msg.Msg = &HD     ' WM_GETTEXT
        ' The buffer is 100 bytes and WM_GETTEXT counts UTF-16 characters, so 100 \ 2 = 50
        ' characters, terminator included, at most 49 characters of title.
        msg.WParam = New IntPtr(size \ 2)
        msg.LParam = sb
        Try
            Microsoft.WindowsCE.Forms.MessageWindow.SendMessage(msg)
            out = Marshal.PtrToStringUni(sb)
        Catch ex As Exception
            out = "error in GetWindowText"
        End Try
        ' Runs after the Try, so the buffer is freed even when SendMessage or the string
        ' conversion throws.
        LocalFree(sb)
        Return out
    End Function

    <DllImport("coredll.dll", EntryPoint:="GetWindowThreadProcessId")> Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef processId As Int32) As Int32
    End Function

    Delegate Function EnumWindowProcess(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Int32

    ' Help getting here:
    '                        http://www.pinvoke.net/default.aspx/coredll.enumwindows

    <DllImport("CoreDLL.dll", EntryPoint:="EnumWindows")> Private Shared Function EnumWindows(ByVal Callback As IntPtr, ByVal lParam As UInt32) As Boolean
    End Function

    Public Shared strChildWindows As String
    Public Shared intProcessID As Int32

    ''' <summary>
    ''' EnumWindows visits top-level windows and keeps those of ParentHandle's process. Results are
    ''' collected in strChildWindows, which each call clears first.
    ''' </summary>
    Public Shared Sub GetChildWindows(ByVal ParentHandle As IntPtr)
        '   Make it happen

        Try
            strChildWindows = ""
            Dim ep As New EnumWindowProcess(AddressOf MyEnumWindowProc)
            Dim WindowPtr As IntPtr = Marshal.GetFunctionPointerForDelegate(ep)
            Try
                Dim ThreadID As Int32 = GetWindowThreadProcessId(ParentHandle, intProcessID)
            Catch ex As Exception
                strChildWindows = "Error ProcessID"
            End Try
            ' Synchronous: MyEnumWindowProc runs once per top-level window before this returns.
            EnumWindows(WindowPtr, 0)
            ' Only the pointer goes to EnumWindows, so the delegate is kept alive until it returns.
            GC.KeepAlive(ep)
        Catch ex As Exception
            strChildWindows = "Error"
        End Try

    End Sub

    Private Shared Function MyEnumWindowProc(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Int32
        ' If you only want the window handles, you don't need this.
        ' To actually get the text, you'll need a little deeper
        '   walk (FindWindow), or directly m/w with specific hWnd

        Dim intChildProcessID As Int32
        Dim ThreadID As Int32 = GetWindowThreadProcessId(Handle, intChildProcessID)

        ' Keeps only windows owned by the process recorded in intProcessID.
        If intProcessID = intChildProcessID Then
            strChildWindows = strChildWindows & " Child-ProcessID = " & intChildProcessID.ToString & " " & Wifi_Test.GetWindowText(Handle) & vbCrLf
        End If

        Return 1 ' Returns: 0 stop enum, 1 continue
    End Function

End Class
