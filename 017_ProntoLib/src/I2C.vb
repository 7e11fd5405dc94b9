' Wraps the native I2C routines of the ProntoHelpers library for several devices on one bus (a
' PIC, a real-time clock, an EEPROM, a radio and a volume potentiometer) as shared methods that
' throw on failure. The native library is initialised once by a shared field initializer when the
' class is first used. Most wrappers make one native call, treat a zero return as failure and turn
' the captured last-error code into an exception message. The RTC and EEPROM wrappers first clamp
' the requested count to the device's address range, and the EEPROM wrappers move one byte per
' native call and read failures from an error-code output instead of the last error.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Public Class I2C

  ''' <summary>
  ''' Codes the native EEPROM routines return through their ErrorCode output; ReadEEP and WriteEEP
  ''' compare the shared ErrorCode field against them after each byte.
  ''' </summary>
  Private Const EEP_READ_ERROR As Integer = 101
  Private Const EEP_WRITE_ERROR As Integer = 102
  Private Const EEP_WRITE_PROTECTED As Integer = 103
  Private Const EEP_DAMAGED_ADDRESS_LOCATION As Integer = 104

  ''' <summary>
  ''' Shared by every call, so after an EEPROM operation it holds the code reported for the last
  ''' byte attempted, including the byte that caused a throw.
  ''' </summary>
  Private Shared ErrorCode As Integer

  Private Declare Ansi Function I2CHInit Lib "ProntoHelpers" () As Integer
  Private Declare Ansi Sub I2CHTerminate Lib "ProntoHelpers" ()
  ''' <summary>
  ''' Evaluated by the shared initializer the first time the class is used, so I2CHInit runs before
  ''' any wrapper below calls into the library; the stored result is only there to force that call.
  ''' </summary>
  Private Shared dummy As Integer = I2CHInit()

#Region " PIC Declarations "

  ''' <summary>
  ''' SetLastError makes the marshaller capture the native error right after the call, which is what
  ''' Marshal.GetLastWin32Error reads below; without it the code read could belong to some other
  ''' call.
  ''' </summary>
  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHReadPIC", SetLastError:=True)> Private Shared Function I2CHReadPIC(ByVal PICRegister As Byte, ByRef Data As Byte) As Integer
  End Function
  ''' <summary>
  ''' A nonzero native return means success and the byte filled through the ByRef argument is
  ''' returned. On zero, the last error &amp;H20000001, &amp;H20000002 or &amp;H20000003 selects a
  ''' not-initialised, timeout or bus-error message, and any other code gets a generic one.
  ''' </summary>
  Public Shared Function ReadPIC(ByVal Register As Byte) As Byte
    Dim Rtn As Integer
    Dim DataByte As Byte
    Rtn = I2CHReadPIC(Register, DataByte)
    If Rtn = 0 Then
      Select Case Marshal.GetLastWin32Error()
        Case &H20000001
          Throw New Exception("PIC, native code I2C lib not initialised")
        Case &H20000002
          Throw New Exception("PIC, I2C Bus Timeout")
        Case &H20000003
          Throw New Exception("PIC, I2C Bus Error")
        Case Else
          Throw New Exception("Cannot read PIC")
      End Select
    Else
      Return DataByte
    End If
  End Function

  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHWritePIC", SetLastError:=True)> Private Shared Function I2CHWritePIC(ByVal PICRegister As Byte, ByVal Data As Byte) As Integer
  End Function
  ''' <summary>
  ''' Same success and error mapping as ReadPIC, but nothing is returned on success.
  ''' </summary>
  Public Shared Sub WritePIC(ByVal Register As Byte, ByVal Data As Byte)
    Dim Rtn As Integer
    Rtn = I2CHWritePIC(Register, Data)
    If Rtn = 0 Then
      Select Case Marshal.GetLastWin32Error()
        Case &H20000001
          Throw New Exception("PIC, native code I2C lib not initialised")
        Case &H20000002
          Throw New Exception("PIC, I2C Bus Timeout")
        Case &H20000003
          Throw New Exception("PIC, I2C Bus Error")
        Case Else
          Throw New Exception("Cannot write PIC")
      End Select
    End If
  End Sub


  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHReadPICBuffer", SetLastError:=True)> Private Shared Function I2CHReadPICBuffer(ByVal Address As Short, ByVal Count As Short, ByVal Data As Byte()) As Integer
  End Function
  ''' <summary>
  ''' Allocates Count bytes and lets the native routine fill them in place. A Count of zero gives
  ''' ReDim an upper bound of -1, so an empty array is passed and returned if the call succeeds.
  ''' </summary>
  Public Shared Function ReadPICBuffer(ByVal StartAddress As Short, ByVal Count As Short) As Byte()
    Dim Rtn As Integer
    Dim DataArray As Byte()
    ReDim DataArray(Count - 1)
    Rtn = I2CHReadPICBuffer(StartAddress, Count, DataArray)
    If Rtn = 0 Then
      Select Case Marshal.GetLastWin32Error()
        Case &H20000001
          Throw New Exception("PIC, native code I2C lib not initialised")
        Case &H20000002
          Throw New Exception("PIC, I2C Bus Timeout")
        Case &H20000003
          Throw New Exception("PIC, I2C Bus Error")
        Case Else
          Throw New Exception("Cannot read PIC")
      End Select
    Else
      Return DataArray
    End If
  End Function

  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHWritePICBuffer", SetLastError:=True)> Private Shared Function I2CHWritePICBuffer(ByVal PICRegister As Short, ByVal Count As Short, ByVal Data As Byte()) As Integer
  End Function
  ''' <summary>
  ''' Count is passed to the native routine separately from Data, so the caller must keep Count
  ''' within Data's length.
  ''' </summary>
  Public Shared Sub WritePICBuffer(ByVal StartAddress As Short, ByVal Count As Short, ByVal Data As Byte())
    Dim Rtn As Integer
    Rtn = I2CHWritePICBuffer(StartAddress, Count, Data)
    If Rtn = 0 Then
      Select Case Marshal.GetLastWin32Error()
        Case &H20000001
          Throw New Exception("PIC, native code I2C lib not initialised")
        Case &H20000002
          Throw New Exception("PIC, I2C Bus Timeout")
        Case &H20000003
          Throw New Exception("PIC, I2C Bus Error")
        Case Else
          Throw New Exception("Cannot write PIC")
      End Select
    End If
  End Sub

#End Region

#Region " RTC Declarations "

  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHReadRTC", SetLastError:=True)> Private Shared Function I2CHReadRTC(ByVal StartRegister As Byte, ByVal Data As Byte(), ByVal Count As Byte) As Integer
  End Function
  ''' <summary>
  ''' The RTC exposes registers 0 to &amp;HF. A read running past the last register is shortened:
  ''' StartRegister &amp;HC with Count 8 gives &amp;HC + 8 = &amp;H14 &gt; &amp;H10, so Count
  ''' becomes 4 and four bytes come back.
  ''' </summary>
  Public Shared Function ReadRTC(ByVal StartRegister As Byte, ByVal Count As Byte) As Byte()
    If 0 <= StartRegister And StartRegister <= &HF Then
      If StartRegister + Count > &H10 Then Count = CByte(&H10 - StartRegister)
      ' A start register in range always leaves a clamped count of at least one, so this only
      ' fails when the caller passed Count 0.
      If Count > 0 Then
        Dim Rtn As Integer
        Dim DataArray As Byte()
        ReDim DataArray(Count - 1)
        Rtn = I2CHReadRTC(StartRegister, DataArray, Count)
        If Rtn = 0 Then
          Select Case Marshal.GetLastWin32Error()
            Case &H20000001
              Throw New Exception("RTC, native code I2C lib not initialised")
            Case &H20000002
              Throw New Exception("RTC - I2C Bus Timeout")
            Case &H20000003
              Throw New Exception("RTC - I2C Bus Error")
            Case Else
              Throw New Exception("Cannot read RTC")
          End Select
        Else
          Return DataArray
        End If
      End If
    End If
    ' Reached only when the start register is above &HF or Count is zero, because every successful
    ' read has already returned.
    Throw New Exception("Invalid parameters")
  End Function

  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHWriteRTC", SetLastError:=True)> Private Shared Function I2CHWriteRTC(ByVal StartRegister As Byte, ByVal Data As Byte(), ByVal Count As Byte) As Integer
  End Function
  ''' <summary>
  ''' Uses the same register range and clamping as ReadRTC and writes the first Count bytes of Data.
  ''' </summary>
  Public Shared Sub WriteRTC(ByVal StartRegister As Byte, ByVal Data As Byte(), ByVal Count As Byte)
    If 0 <= StartRegister And StartRegister <= &HF Then
      If StartRegister + Count > &H10 Then Count = CByte(&H10 - StartRegister)
      If Count > 0 Then
        Dim Rtn As Integer
        Rtn = I2CHWriteRTC(StartRegister, Data, Count)
        If Rtn = 0 Then
          Select Case Marshal.GetLastWin32Error()
            Case &H20000001
              Throw New Exception("RTC, native code I2C lib not initialised")
            Case &H20000002
              Throw New Exception("RTC - I2C Bus Timeout")
            Case &H20000003
              Throw New Exception("RTC - I2C Bus Error")
            Case Else
              Throw New Exception("Cannot write RTC")
          End Select
        Else
          ' Needed because falling out of the If blocks would reach the Invalid parameters throw.
          Exit Sub
        End If
      End If
    End If
    Throw New Exception("Invalid parameters")
  End Sub

#End Region

#Region " EEPROM Declarations "

  ''' <summary>
  ''' These imports do not capture the last error; failures come back only through the ByRef
  ''' ErrorCode, and the integer return is ignored by the callers.
  ''' </summary>
  Private Declare Ansi Function I2CHReadEEP Lib "ProntoHelpers" (ByVal Address As Short, ByRef Data As Byte, ByRef ErrorCode As Integer) As Integer
  Private Declare Ansi Function I2CHWriteEEP Lib "ProntoHelpers" (ByVal Address As Short, ByVal Data As Byte, ByRef ErrorCode As Integer) As Integer

  ''' <summary>
  ''' The EEPROM spans addresses 0 to &amp;H1FFF. Address &amp;H1FF0 with Count &amp;H20 overruns
  ''' &amp;H2000 by &amp;H10, so Count becomes &amp;H10. Each byte is fetched by its own native call
  ''' directly into its slot in the array.
  ''' </summary>
  Public Shared Function ReadEEP(ByVal Address As Short, ByVal Count As Short) As Byte()
    ' Cleared only once, before the loop, so a code a native call leaves unchanged carries over
    ' from the previous byte.
    ErrorCode = 0
    If 0 <= Address And Address <= &H1FFF Then
      If Address + Count > &H2000 Then Count = CShort(&H2000 - Address)
      If Count > 0 Then
        Dim DataArray As Byte()
        Dim i As Short
        Dim a1 As Short
        ReDim DataArray(Count - 1)
        For i = 0 To CShort(Count - 1)
          a1 = CShort(Address + i)
          I2CHReadEEP(a1, DataArray(i), ErrorCode)
          ' Only EEP_READ_ERROR stops the read; any other code left in ErrorCode is ignored.
          If ErrorCode = EEP_READ_ERROR Then Throw New Exception("Cannot read EEPROM")
        Next
        Return DataArray
      End If
    Else
      ' Any address outside 0 to &H1FFF, negative ones included, lands here; the throw after the
      ' If is reached only when Count is zero or negative.
      Throw New Exception("Address Range Exceeded")
    End If
    Throw New Exception("Invalid parameters")
  End Function

  ''' <summary>
  ''' Uses the same range and clamping as ReadEEP. Data must hold at least Count bytes, otherwise
  ''' indexing fails partway through the loop.
  ''' </summary>
  Public Shared Sub WriteEEP(ByVal Address As Short, ByVal Data As Byte(), ByVal Count As Short)
    If 0 <= Address And Address <= &H1FFF Then
      If Address + Count > &H2000 Then Count = CShort(&H2000 - Address)
      If Count > 0 Then
        Dim i As Short
        Dim a1 As Short
        For i = 0 To CShort(Count - 1)
          a1 = CShort(Address + i)
          ' Bytes are written one at a time in ascending order, so a throw leaves the earlier
          ' bytes already written. A code left by an earlier byte or call is cleared first.
          ErrorCode = 0
          I2CHWriteEEP(a1, Data(i), ErrorCode)
          If ErrorCode = EEP_READ_ERROR Then Throw New Exception("Cannot read EEPROM")
          ' Write failures and damaged-location codes stop the loop only above address &HFF; at
          ' &HFF or below they are ignored and the next byte is written. A read error stops it at
          ' any address.
          If ErrorCode = EEP_WRITE_ERROR And a1 > &HFF Then
            Throw New Exception("Cannot write EEPROM")
          End If
          If ErrorCode = EEP_DAMAGED_ADDRESS_LOCATION And a1 > &HFF Then
            Throw New Exception("Possible damged location:" & a1.ToString)
          End If
        Next
        ' Needed so that a completed write does not fall through to the Invalid parameters throw.
        Exit Sub
      End If
    Else
      Throw New Exception("Address Range Exceeded")
    End If
    Throw New Exception("Invalid parameters")
  End Sub

#End Region

#Region " Radio Declarations "

  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHReadRadio", SetLastError:=True)> Private Shared Function I2CHReadRadio(ByVal Register As Byte, ByRef Data As Byte) As Integer
  End Function
  ''' <summary>
  ''' Mirrors ReadPIC for the radio, with radio-specific messages.
  ''' </summary>
  Public Shared Function ReadRadio(ByVal Register As Byte) As Byte
    Dim Rtn As Integer
    Dim DataByte As Byte
    Rtn = I2CHReadRadio(Register, DataByte)
    If Rtn = 0 Then
      Select Case Marshal.GetLastWin32Error()
        Case &H20000001
          Throw New Exception("Radio, native code I2C lib not initialised")
        Case &H20000002
          Throw New Exception("Radio, I2C Bus Timeout")
        Case &H20000003
          Throw New Exception("Radio, I2C Bus Error")
        Case Else
          Throw New Exception("Cannot read Radio")
      End Select
    Else
      Return DataByte
    End If
  End Function

  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHWriteRadio", SetLastError:=True)> Private Shared Function I2CHWriteRadio(ByVal Register As Byte, ByVal Data As Byte) As Integer
  End Function
  ''' <summary>
  ''' Mirrors WritePIC for the radio.
  ''' </summary>
  Public Shared Sub WriteRadio(ByVal Register As Byte, ByVal Data As Byte)
    Dim Rtn As Integer
    Rtn = I2CHWriteRadio(Register, Data)
    If Rtn = 0 Then
      Select Case Marshal.GetLastWin32Error()
        Case &H20000001
          Throw New Exception("Radio, native code I2C lib not initialised")
        Case &H20000002
          Throw New Exception("Radio, I2C Bus Timeout")
        Case &H20000003
          Throw New Exception("Radio, I2C Bus Error")
        Case Else
          Throw New Exception("Cannot write Radio")
      End Select
    End If
  End Sub

#End Region

#Region " EEPOT Declarations "

  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHReadRadioVolume", SetLastError:=True)> Private Shared Function I2CHReadRadioVolume(ByRef Data As Integer) As Integer
  End Function
  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHWriteRadioVolume", SetLastError:=True)> Private Shared Function I2CHWriteRadioVolume(ByVal Data As Integer) As Integer
  End Function
  ''' <summary>
  ''' The getter and setter each make one native call and use the same error mapping as the other
  ''' wrappers, labelled EEPOT. The value is passed through without any range check here.
  ''' </summary>
  Public Shared Property RadioVolume() As Integer
    Get
      Dim Rtn As Integer
      Dim DataNum As Integer
      Rtn = I2CHReadRadioVolume(DataNum)
      If Rtn = 0 Then
        Select Case Marshal.GetLastWin32Error()
          Case &H20000001
            Throw New Exception("EEPOT, native code I2C lib not initialised")
          Case &H20000002
            Throw New Exception("EEPOT, I2C Bus Timeout")
          Case &H20000003
            Throw New Exception("EEPOT, I2C Bus Error")
          Case Else
            Throw New Exception("Cannot read EEPOT")
        End Select
      Else
        Return DataNum
      End If
    End Get
    Set(ByVal Value As Integer)
      Dim Rtn As Integer
      Rtn = I2CHWriteRadioVolume(Value)
      If Rtn = 0 Then
        Select Case Marshal.GetLastWin32Error()
          Case &H20000001
            Throw New Exception("EEPOT, native code I2C lib not initialised")
          Case &H20000002
            Throw New Exception("EEPOT, I2C Bus Timeout")
          Case &H20000003
            Throw New Exception("EEPOT, I2C Bus Error")
          Case Else
            Throw New Exception("Cannot write EEPOT")
        End Select
      End If
    End Set
  End Property

  <DllImport("ProntoHelpers.dll", EntryPoint:="I2CHSetRadioVolumeZCD", SetLastError:=True)> Private Shared Function I2CHSetRadioVolumeZCD(ByVal ZCDMode As Integer) As Integer
  End Function
  Public Shared WriteOnly Property RadioVolumeZeroCrossingDetection() As Boolean
    Set(ByVal Value As Boolean)
      Dim Rtn As Integer
      Dim ZCDState As Integer
      ' CInt of a Boolean in Visual Basic yields -1 for True and 0 for False, so enabling sends -1
      ' to the native routine.
      ZCDState = CInt(Value)
      Rtn = I2CHSetRadioVolumeZCD(ZCDState)
      If Rtn = 0 Then
        Select Case Marshal.GetLastWin32Error()
          Case &H20000001
            Throw New Exception("EEPOT, native code I2C lib not initialised")
          Case &H20000002
            Throw New Exception("EEPOT, I2C Bus Timeout")
          Case &H20000003
            Throw New Exception("EEPOT, I2C Bus Error")
          Case Else
            Throw New Exception("Cannot write EEPOT")
        End Select
      End If
    End Set
  End Property

#End Region

#Region " I2C class "

  ''' <summary>
  ''' Every member that does I2C work is shared, so constructing an instance touches no device
  ''' state.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Has no body, so disposing an instance releases nothing and leaves the shared native state as
  ''' it was.
  ''' </summary>
  Public Sub Dispose()
  End Sub

#End Region

End Class
