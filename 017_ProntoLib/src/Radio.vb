' Drives an FM radio chip only by reading and writing numbered registers over I2C, and every
' member is shared, so there is one radio per process. On writes fixed register values, calibrates
' while waiting on busy bits, then selects FM mode. SetFrequency and Seek write a channel value to
' registers 30 and 31, wait on register 17, then set bit 2 of register 13, which Off clears. The
' status properties decode bit fields of registers 2, 16 and 17.
Imports System.Threading

Public Class Radio
    ''' <summary>
    ''' Stored channel volumes, 0 to 63, both starting at 0; each setter resends both channels.
    ''' </summary>
    Private Shared voll As Integer
    Private Shared volr As Integer

    Private Shared Sub RegisterInit()
        Call I2C.WriteRadio(11, &HFF)
        Call I2C.WriteRadio(13, &HC1)
        Call I2C.WriteRadio(14, &H50)
        Call I2C.WriteRadio(25, &H80)
        Call I2C.WriteRadio(26, &H82)
        Call I2C.WriteRadio(27, 0)
        Call I2C.WriteRadio(29, 18)
        Call I2C.WriteRadio(15, 19)
        Thread.Sleep(250)
    End Sub

    ''' <summary>
    ''' Polls register 17 with no delay and returns once its bits 5 to 7 are not all set; a reading
    ''' of 7 in that field keeps it looping.
    ''' </summary>
    Private Shared Sub WaitUntilNotBusy()
        Dim z As Byte

        Do
            z = ((I2C.ReadRadio(17) >> 5) And 7)
        Loop While z = 7
    End Sub

    Private Shared Sub CalibrateIFSD()
        Call I2C.WriteRadio(18, 128)
        Call I2C.WriteRadio(25, 128)
        Call I2C.WriteRadio(26, 130)
        Call I2C.WriteRadio(15, 19)
        Call I2C.WriteRadio(30, 6)
        Call I2C.WriteRadio(31, 19)

        Call WaitUntilNotBusy()

        Call I2C.WriteRadio(15, 11)
        Thread.Sleep(250)
    End Sub

    Private Shared Sub SetFMMode()
        Call I2C.WriteRadio(25, &H43)
        Call I2C.WriteRadio(26, &H14)
        Call I2C.WriteRadio(27, &HC0)
        Call I2C.WriteRadio(29, 88)
    End Sub

    Private Shared Sub RadioInit()
        Call RegisterInit()
        Call CalibrateIFSD()
        Call SetFMMode()
        Call I2C.WriteRadio(13, &HC1)
    End Sub

    Public Shared Sub [On]()
        Call RadioInit()
    End Sub

    Public Shared Sub Off()
        Call I2C.WriteRadio(13, I2C.ReadRadio(13) And &HFB)
        Call I2C.WriteRadio(15, I2C.ReadRadio(15) And &HFE)
    End Sub

    Public Shared ReadOnly Property FirmwareVersion() As Integer
        Get
            Return I2C.ReadRadio(0)
        End Get
    End Property

    Public Shared ReadOnly Property TunePosition() As Double
        Get
            Dim l1 As Integer
            Dim l2 As Integer

            l1 = I2C.ReadRadio(16)
            l2 = (I2C.ReadRadio(17) And 3)

            ' Raw 10-bit position times 5 plus 6400, over 100: raw 480 gives (2400 + 6400) / 100 =
            ' 88.0, and raw 0 gives 64.0.
            Return (((l1 + (l2 * 256)) * 5) + 6400) / 100
        End Get
    End Property

    Public Shared ReadOnly Property FieldStrength() As Integer
        Get
            Return ((I2C.ReadRadio(2) >> 1) And 7) * 10
        End Get
    End Property

    Public Shared ReadOnly Property Tuned() As Boolean
        Get
            Return ((I2C.ReadRadio(17) And 8) = 8)
        End Get
    End Property

    Public Shared ReadOnly Property Stereo() As Boolean
        Get
            If ((I2C.ReadRadio(2) And &H10) = &H10) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Shared Sub SetFrequency(ByVal Frequency As Double)
        Dim l As Integer

        ' Inverse of TunePosition: 88.0 gives (8800 - 6400) / 5 = 480, written as low byte 224 to
        ' register 30 and high bits 1 to register 31.
        l = CInt(((Frequency * 100) - 6400) / 5)
        Call I2C.WriteRadio(30, CType((l And 255), Byte))
        Call I2C.WriteRadio(31, CType(((l >> 8) And 63), Byte))
        Call WaitUntilNotBusy()
        Call I2C.WriteRadio(13, &HC5)
    End Sub

    ''' <summary>
    ''' Clears bit 2 of register 13 (&amp;HC1) before writing and sets it (&amp;HC5) after the wait;
    ''' on TunePosition's scale 880 is 108.0 and 470 is 87.5, and the direction alters only bit 6 of
    ''' register 31.
    ''' </summary>
    Public Shared Sub Seek(ByVal Direction As Boolean)
        Dim t As Integer

        Call I2C.WriteRadio(13, &HC1)
        If Direction Then
            t = 880
            Call I2C.WriteRadio(30, CType((t And 255), Byte))
            Call I2C.WriteRadio(31, CType((((t >> 8) And 63) Or &HC0), Byte))
        Else
            t = 470
            Call I2C.WriteRadio(30, CType((t And 255), Byte))
            Call I2C.WriteRadio(31, CType((((t >> 8) And 63) Or &H80), Byte))
        End If
        Call WaitUntilNotBusy()
        Call I2C.WriteRadio(13, &HC5)
    End Sub

    Public Shared Property VolumeLeft() As Integer
        Get
            Return voll
        End Get
        Set(ByVal Value As Integer)
            voll = Value And 63
            ' Sends attenuation, not volume: 63 minus left goes in the high byte and 63 minus
            ' right in the low byte, so left 63 and right 0 give 63, and the largest word, 16191,
            ' fits Int16; an input of 70 is masked to 6.
            I2C.RadioVolume = CType(((63 - voll) << 8) Or (63 - volr), Int16)
        End Set
    End Property

    Public Shared Property VolumeRight() As Integer
        Get
            Return volr
        End Get
        Set(ByVal Value As Integer)
            volr = Value And 63
            I2C.RadioVolume = CType(((63 - voll) << 8) Or (63 - volr), Int16)
        End Set
    End Property
End Class
