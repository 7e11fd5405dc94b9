Public Class clsCollectionStringList
    Inherits System.Collections.CollectionBase


	Default Public Property Item(ByVal index As Integer) As String
        Get
            Dim b As String
            b = CType(List(index), String)
            Return b
        End Get
        Set(ByVal Value As String)
            List(index) = Value
        End Set
    End Property

    Public Sub Insert(ByVal index As Integer, ByVal value As String)
        List.Insert(index, value)
    End Sub

    ''' <summary>
    ''' Returns the new entry's zero-based index; Nothing throws.
    ''' </summary>
    Public Function Add(ByVal value As String) As Integer
        Dim b As Integer
        b = List.Add(value)
        Return b
    End Function

    ''' <summary>
    ''' Case-sensitive match; returns -1 when absent.
    ''' </summary>
    Public Function IndexOf(ByVal value As String) As Integer
        Dim b As Integer
        b = List.IndexOf(value)
        Return b
    End Function

    ''' <summary>
    ''' Throws ArgumentException if the value is absent; check Contains first when unsure.
    ''' </summary>
    Public Sub Remove(ByVal value As String)
        List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As String) As Boolean
        Dim b As Boolean
        b = List.Contains(value)
        Return b
    End Function

End Class
