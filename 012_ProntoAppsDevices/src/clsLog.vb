' Writes a timestamped diagnostic log for the wireless connection to a text file on the storage
' card, and gathers device state to put in it: memory figures, the foreground window's text,
' handle, process and thread IDs, other windows of a process, and changes in the last native error
' code. StartLog opens the file for appending and WriteLog adds one line per call; until StartLog
' has opened a writer, WriteLog writes nothing. EndLog writes a closing block and closes the
' writer. The shared fields strChildWindows and intProcessID are written by GetChildWindows and
' GetForegroundWindowAsString and read by both. Most failures are caught and either ignored or
' turned into text in the returned string.
Imports Pronto.Strings
Imports Pronto.DateTime
Imports Pronto.Filetransfer
Imports Pronto.Tools

Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms

Public Class clsLog


   ' Für Funkverbindung
   Private StreamWriterLog As System.IO.StreamWriter
   ''' <summary>
   ''' Last error codes already reported by LogGetLastError, so it reports only changes; set to 0 on
   ''' construction and by StartLog, so the first nonzero code after either is reported.
   ''' </summary>
   Private m_GetLastErrorOld As Integer = 0
   Private m_GetLastErrorDllOld As Integer = 0

   Public Sub New()
      Call MyNew()
   End Sub

   Private Sub MyNew()
      m_GetLastErrorOld = 0
      m_GetLastErrorDllOld = 0
   End Sub
   ''' <summary>
   ''' The writer is closed but the field keeps the closed object, so later WriteLog calls throw
   ''' inside their Try and write nothing.
   ''' </summary>
   Private Sub EndLog()
      Try
         If Not (StreamWriterLog Is Nothing) Then

            StreamWriterLog.WriteLine("************************** On End **************************")
            StreamWriterLog.WriteLine(LogTimeStamp() & " Foregroundwindow= " & GetForegroundWindowAsString)
            Me.StreamWriterLog.Flush()

            StreamWriterLog.WriteLine(LogTimeStamp() & LogMemory)

            StreamWriterLog.WriteLine("************************** Log END **************************")
            StreamWriterLog.WriteLine("****************************************************************")
            StreamWriterLog.WriteLine("****************************************************************")
            Me.StreamWriterLog.Flush()

            StreamWriterLog.Close()

         End If
      Catch ex As Exception

      End Try
   End Sub
   Public Sub StartLog()


      Try
         Dim strPathLog As String = Pathes.StorageCard & "\Pronto_Wifi_Log.txt"

         ' An open writer is flushed and closed first, so calling StartLog again reopens the file
         ' instead of leaving the earlier writer open.
         If Not (StreamWriterLog Is Nothing) Then
            StreamWriterLog.Flush()
            StreamWriterLog.Close()

         End If
         ' AppendText creates the file if needed and keeps earlier sessions' lines; with AutoFlush
         ' each line reaches the file as it is written, even if EndLog never runs.
         StreamWriterLog = System.IO.File.AppendText(strPathLog)
         StreamWriterLog.AutoFlush = True

         StreamWriterLog.WriteLine("************************** Log Start **************************")
         StreamWriterLog.WriteLine("****************************************************************")
         StreamWriterLog.WriteLine("****************************************************************")
      Catch ex As Exception

      End Try
      ' These resets run even when opening the file failed.
      m_GetLastErrorOld = 0
      m_GetLastErrorDllOld = 0
   End Sub
   Public Sub WriteLog(ByVal strInfo As String)
      Try
         If Not (StreamWriterLog Is Nothing) Then
            ' Each line is the time, then the text between *** and ###, so an empty message still
            ' leaves a visible marker.
            StreamWriterLog.WriteLine(LogTimeStamp() & " ***" & strInfo & "###")

            StreamWriterLog.Flush()
         End If
      Catch ex As Exception

      End Try
   End Sub


   Public Function LogTimeStamp() As String
      Try
         ' If reading the clock or formatting fails, an empty stamp is returned and the line is
         ' still written.
         Return Pronto.DateTime.Time2HMSStr(Pronto.DateTime.GetLocalTime)
      Catch ex As Exception
         Return ""
      End Try
   End Function



   ' Return a string with memory values
   Public Function LogMemory() As String

      ' The result is built in steps; if a later query throws, the values gathered so far stay and
      ' the error note is appended to them.
      LogMemory = ""
      Try
         Dim lngMemory As Long
         Dim lngObjectStoreMax As Long
         Dim lngObjectStore As Long
         Dim lngMemoryPhysical As Long
         Dim lngMemoryPhysicalMax As Long
         Dim lngMemoryVirtual As Long
         Dim lngMemoryVirtualMax As Long

         lngMemory = Memory.FreeRamInKb

         LogMemory = "Memory usable = " & lngMemory.ToString & " KB"

         Memory.PhysicalRam(lngMemoryPhysicalMax, lngMemoryPhysical)
         LogMemory &= " physical = " & lngMemoryPhysical.ToString & " from  " & lngMemoryPhysicalMax.ToString & " KB"


         Memory.VirtualRam(lngMemoryVirtualMax, lngMemoryVirtual)
         LogMemory &= " virtual = " & lngMemoryVirtual.ToString & " from  " & lngMemoryVirtualMax.ToString & " KB"

         ObjectStore.StoreInformation(lngObjectStoreMax, lngObjectStore)
         LogMemory &= " ObjectStore = " & lngObjectStore.ToString & " from " & lngObjectStoreMax.ToString & " KB"

      Catch ex As Exception
         LogMemory &= " Error on getting memory values "
      End Try

   End Function

#Region "GetForegroundWindow"

   Public Shared strChildWindows As String
   Public Shared intProcessID As Integer

   <DllImport("CoreDLL", EntryPoint:="GetForegroundWindow", SetLastError:=True, _
   CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
   Private Shared Function GetForegroundWindow() As IntPtr
   End Function

   ''' <summary>
   ''' If GetForegroundWindow throws, the default text stays; a zero handle gives its own message
   ''' and skips the text query.
   ''' </summary>
   Friend Shared Function GetForegroundWindowAsString() As String
      Dim hWnd As IntPtr
      Dim strRet As String = "unknown window"
      Try
         hWnd = GetForegroundWindow()
         If hWnd = IntPtr.Zero Then
            strRet = "Unknown window (got no handle)"
         Else
            strRet = GetWindowText(hWnd)
         End If
      Catch ex As Exception
      End Try


      ' ProcessID
      ' need the ProcessID for EnumWindow
      Dim dwThreadID As Integer = 0
      Try
         ' Writes the foreground window's process ID into the shared intProcessID, which
         ' GetChildWindows and its callback also use; the return value is the thread ID.
         dwThreadID = GetWindowThreadProcessId(hWnd, intProcessID)
      Catch ex As Exception
      End Try

      ' strChildWindows holds whatever the last GetChildWindows call left, which may be empty or
      ' belong to another window.
      Return strRet & " HWND = " + hWnd.ToString & _
                      strChildWindows & _
                      " ProcessID= " & intProcessID.ToString & _
                      " ThreadID=" & dwThreadID.ToString
   End Function


#End Region

#Region "GetWindowText"

   <DllImport("coredll.dll")> _
   Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef processId As Int32) As Int32
   End Function

   <DllImport("CoreDLL.DLL", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
   End Function
   <DllImport("CoreDLL.DLL", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
   End Function

   ' German: Die Windowfunktion GetWindowText liefert immer einen leeren String ????
   ' English: windowfunction GetWindowText always returns an empty string????
   ' probably because the string was allocated by .net instad using native allocation. 
   ' (see the page 4 www.msdn.microsoft.com/msdnmag/issues/04/06/CE20/)
   Private Shared Function GetWindowText(ByVal hwnd As IntPtr) As String

      ' the maximum string length allowed by windows CE (at least before .net compact framework 2.0 sp1)is 
      ' 100 chars, 'Direktly an objecthandling kann man meistnes aus .e.0 nur Text mit 100 Zeichen lesen' da
      ' .ne liegen dann fertige Strings vor...
      ' (see page 3 www.msdn.microsoft.com/msdnmag/issues/04/06/CE20/)
      ' LMEM_ZEROINIT & LMEM_FIXED 
      Dim hptr As IntPtr = LocalAlloc(&H40, 100)
      ' The zero-initialised buffer means a window that writes no text gives back an empty string.
      If hptr = IntPtr.Zero Then Return "allocation problem in GetWindowText"

      Dim msg As Message = New Message()
      Dim strReturnText As String = ""
      msg.HWnd = hwnd ' Wer 
      msg.Msg = &HD   'WM_GETTEXT 
      ' WParam is a count of characters: 50 Unicode characters × 2 bytes = 100 bytes, matching the
      ' LocalAlloc size, so the window cannot write past the buffer.
      msg.WParam = CType(50, IntPtr)
      msg.LParam = hptr

      Try
         MessageWindow.SendMessage(msg)
         ' Reads UTF-16 text up to the first null character in the buffer.
         strReturnText = Marshal.PtrToStringUni(hptr)
      Catch ex As Exception
         strReturnText = "error in GetWindowText"
      End Try
      ' Reached on both the success and the error path, since the Catch does not return, so the
      ' buffer is always freed.
      LocalFree(hptr)
      Return strReturnText
   End Function


#End Region


#Region "Child Windows of Foregroundwindow"


   <DllImport("CoreDLL.dll")> _
   Private Shared Function EnumWindows(ByVal Callback As IntPtr, _
       ByVal lParam As UInt32) As Boolean
   End Function

   Public Delegate Function EnumWindowProcess(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Integer
   Public Shared boChildWindowsDone As Boolean = False
   ''' <summary>
   ''' Enumerates all top-level windows through EnumWindows and keeps those whose process ID equals
   ''' that of ParentHandle, collecting their text in strChildWindows.
   ''' </summary>
   Public Shared Sub GetChildWindows(ByVal ParentHandle As IntPtr)
      Try
         strChildWindows = ""
         Dim Callback As clsLog.EnumWindowProcess = New EnumWindowProcess(AddressOf MyEnumWindowProc)
         Dim CallbackPtr As IntPtr = Marshal.GetFunctionPointerForDelegate(Callback)
         Dim dwThreadID As Integer
         Try
            ' Stores the parent's process ID in the shared intProcessID that MyEnumWindowProc
            ' compares against; if this throws, the error text is kept and enumeration still runs
            ' with the previous ID.
            dwThreadID = GetWindowThreadProcessId(ParentHandle, intProcessID)
         Catch ex As Exception
            strChildWindows = "Error ProcessID"
         End Try

         ' EnumWindows calls MyEnumWindowProc once per window before it returns.
         EnumWindows(CallbackPtr, 0)
         ' Only the pointer goes to EnumWindows, so the delegate is kept alive until it returns.
         GC.KeepAlive(Callback)

      Catch ex As Exception
         strChildWindows = "Error"
      End Try

   End Sub

   ''' <summary>
   ''' Returning 1 tells EnumWindows to go on; e.g. with parent process ID 42 and two of three
   ''' windows in process 42, two lines are appended.
   ''' </summary>
   Private Shared Function MyEnumWindowProc(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Integer
      Dim intProcessIDnew As Integer

      ' need the ProcessID for EnumWindow
      Dim dwThreadID As Integer = GetWindowThreadProcessId(Handle, intProcessIDnew)
      If intProcessID = intProcessIDnew Then
         strChildWindows &= " Child-ProcessID = " & intProcessIDnew.ToString & " " & GetWindowText(Handle) & ControlChars.NewLine
      End If

      Return 1

   End Function

#End Region


   '##############
   ' LOG LastError
   '##############
#Region "LogLastError"
   <DllImport("kernel32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
   Private Shared Sub SetLastError(ByVal dwErrCode As Long)
   End Sub

   <DllImport("kernel32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
   Private Shared Function GetLastError() As Long
   End Function

   ''' <summary>
   ''' Returns an empty string when neither error code changed since the last report; e.g. from 0
   ''' and 0, codes 87 and 87 give "LogGetLastError ErrorCode = 87 ErrorCodeDll = 87", and an
   ''' identical next call gives "".
   ''' </summary>
   Public Function LogGetLastError() As String
      Dim boGetLastErrorStandardAPI As Boolean
      Dim intGetLastErrorStandardAPI As Integer = 0
      Dim intGetLastErrorDll As Integer = 0

      LogGetLastError = ""


      boGetLastErrorStandardAPI = False

      Try
         intGetLastErrorStandardAPI = Marshal.GetLastWin32Error
         If Not m_GetLastErrorOld = intGetLastErrorStandardAPI Then
            boGetLastErrorStandardAPI = True
            m_GetLastErrorOld = intGetLastErrorStandardAPI
            LogGetLastError = "LogGetLastError ErrorCode = " & intGetLastErrorStandardAPI.ToString
         End If

         ' Err.LastDllError is checked on its own, so a change in only this code is still
         ' reported.
         intGetLastErrorDll = Err.LastDllError
         If Not m_GetLastErrorDllOld = intGetLastErrorDll Then
            m_GetLastErrorDllOld = intGetLastErrorDll

            If boGetLastErrorStandardAPI Then
               LogGetLastError &= " ErrorCodeDll = " & intGetLastErrorDll.ToString
            Else
               ' When only the DLL code changed, it starts the string instead of being appended.
               LogGetLastError = "LogGetLastError ErrorCodeDll = " & intGetLastErrorDll.ToString
            End If

         End If
      Catch ex As Exception
         ' Any exception replaces the result with its full text plus the standard code read so
         ' far.
         LogGetLastError = "Error in LogGetLastError " & ex.ToString & " ErrorCode = " & intGetLastErrorStandardAPI.ToString
      End Try

   End Function


#End Region

End Class
