''' <summary>
''' A language that a translation provider offers: its code as the service sends it (e.g. "de") and its
''' name from the Strings table; a code the table lacks is shown as it is.
''' </summary>
Public Class Language

    Private Shared pNames As Dictionary(Of String, String) = New Strings().GetLangs()
    Private pCode As String
    Private pName As String

    Public Sub New(ByVal code As String)
        pCode = code
        If Not pNames.TryGetValue(code, pName) Then pName = code
    End Sub

    Public ReadOnly Property Code() As String
        Get
            Return pCode
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
