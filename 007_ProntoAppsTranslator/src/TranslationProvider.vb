' Wraps a service provider record, copying its name and turning each language code into a Language
' object; ToString returns the name for display.
Imports ProntoAppsTranslator.ProntoServices

Public Class TranslationProvider

    Private pName As String
    Private pLanguages As List(Of Language)
    Public Sub New(ByVal prov As provider)
        pName = prov.name
        pLanguages = New List(Of Language)
        ' If the response had no languages elements, prov.languages is Nothing and this loop
        ' throws.
        For Each l As String In prov.languages
            pLanguages.Add(New Language(l))
        Next
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    Public ReadOnly Property Languages() As List(Of Language)
        Get
            Return pLanguages
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
