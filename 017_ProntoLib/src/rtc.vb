Imports Microsoft.WindowsCE.Forms
Public Class RTC
    Inherits MessageWindow

    Private i2 As I2C
    Private disposed As Boolean = False

    Private Declare Function RegisterWindowMessage Lib "coredll" Alias "RegisterWindowMessage" (ByVal MessageName As String) As Integer
    Private wm_pronto_rtc_alarm As Integer
    Public Event OnAlarm(ByVal AlarmDate As DateTime)

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case wm_pronto_rtc_alarm
                ' The alarm is cancelled before the event is raised, so a handler may call
                ' SetAlarm for the next alarm without having it cleared.
                CancelAlarm()
                RaiseEvent OnAlarm(RTCTime)
        End Select
    End Sub

    Private Function Bcd2Bin(ByVal bcd As Byte) As Byte
        ' Reads the BCD digits as decimal text: &H59 becomes "59", giving 59.
        Return CByte(Hex$(bcd))
    End Function

    Private Function Bin2Bcd(ByVal bin As Byte) As Byte
        ' Inverse of Bcd2Bin: 59 becomes "&H59", giving &H59. Values above 99 overflow the Byte
        ' and throw.
        Return CByte("&H" & bin.ToString)
    End Function

    Public Sub SetAlarm(ByVal AlarmDate As DateTime)
        CancelAlarm()

        Dim buf(7) As Byte
        buf(0) = &HB0
        buf(1) = &H0
        buf(2) = Bin2Bcd(AlarmDate.Second)
        buf(3) = Bin2Bcd(AlarmDate.Minute)
        buf(4) = Bin2Bcd(AlarmDate.Hour)
        buf(5) = Bin2Bcd(AlarmDate.Day)
        buf(6) = Bin2Bcd(AlarmDate.Month)

        I2C.WriteRTC(8, buf, 7)

        'Enable PIC IRQ #4 (RTC alarm)
        Dim tb As Byte = I2C.ReadPIC(&H6E)
        ' Read-modify-write: only bit 7 is set, and the other bits keep their values.
        I2C.WritePIC(&H6F, tb Or &H80)
    End Sub

    Public Sub CancelAlarm()
        Dim tb As Byte = I2C.ReadPIC(&H6E)
        ' Only bit 7 is cleared, and the other bits keep their values.
        I2C.WritePIC(&H6F, tb And &H7F)

        Dim rb(8) As Byte
        rb(0) = &HC
        I2C.WriteRTC(0, rb, 1)

        Array.Clear(rb, 0, rb.Length)
        I2C.WriteRTC(8, rb, 8)
    End Sub

    Public Property RTCTime() As DateTime
        Get
            Dim tb() As Byte = I2C.ReadRTC(2, 5) 'Seconds, Minutes, Hours, Day, Date, Month, Year
            ''Bits 6+7 = Year(tens), Bits 0-5 = year (Units)
            ''Bits 5+6 = Month(tens), Bits 0-4 = month(Units)
            ''Bits 6+7 = Date(tens), Bits 0-5 = Date (Units)
            ''Bits 6 = Hours format (1 = 12 hour, 0 = 24 hour)
            ''Bit 5 = For 12 hour format: PM = 1, AM = 0
            ''Bit 5+6 = For 24 hour format: Tens Hr digit (0-2)
            ''Bits 0-4 = For 12 hour format: Ten Hr digit (0-1)
            ''Bits 0-3 = Hour (Units)
            ''Bits 5-6 = Minutes (tens)
            ''Bits 0-3 = Minutes (units)
            ''Bit 5-6 = Seconds (tens)
            ''Bits 0-3 = Seconds (units)
            Dim td As DateTime = Now()
            ' The clock year is not read, so the current system year is used. The constructor
            ' throws ArgumentOutOfRangeException if the values form no valid date in that year.
            ' The masks drop the weekday, year and hour format bits before the BCD conversion.
            Dim tt As New DateTime(td.Year, _
                Bcd2Bin(tb(4) And &H1F), _
                Bcd2Bin(tb(3) And &H3F), _
                Bcd2Bin(tb(2) And &H3F), _
                CInt(Bcd2Bin(tb(1))), _
                CInt(Bcd2Bin(tb(0))))
            Return tt
        End Get
        Set(ByVal Value As DateTime)
            Dim buf(5) As Byte
            buf(0) = 0
            buf(1) = Bin2Bcd(Value.Second)
            buf(2) = Bin2Bcd(Value.Minute)
            buf(3) = Bin2Bcd(Value.Hour)
            buf(4) = Bin2Bcd(Value.Day)
            buf(5) = Bin2Bcd(Value.Month)
            I2C.WriteRTC(1, buf, 6)
        End Set
    End Property

    Public Sub New()
        i2 = New I2C()
        CancelAlarm()
        ' Every caller passing this name gets the same message id, which is what WndProc matches.
        wm_pronto_rtc_alarm = RegisterWindowMessage("WM_PRONTO_RTC_ALARM")
    End Sub

    Public Sub Dispose()
        ' The flag stops Finalize from repeating the cleanup after an explicit Dispose.
        If disposed = False Then
            CancelAlarm()
            i2.Dispose()
            disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        Dispose()
        MyBase.Finalize()
    End Sub

End Class
