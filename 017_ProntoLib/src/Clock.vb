''' <summary>
''' The device clock.
''' </summary>
Public Class Clock
    Public Shared ReadOnly Property LocalTime() As DateTime
        Get
            Return DateTime.Now
        End Get
    End Property
End Class
