''' <summary>
''' The power of the Wi-Fi adapter. The adapter is not on this machine; the state is kept.
''' </summary>
Public Class WLAN
    Private Shared iPower As Boolean = True

    Public Shared Property Power() As Boolean
        Get
            Return iPower
        End Get
        Set(ByVal value As Boolean)
            iPower = value
        End Set
    End Property
End Class
