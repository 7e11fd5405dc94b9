''' <summary>
''' Keeps a zero-based list of strings by forwarding every member to CollectionBase's inner List,
''' which stores Object, so reads cast back to String; the base validation rejects adding or setting
''' Nothing.
''' </summary>
Public Class clsCollectionStringList
    Inherits System.Collections.CollectionBase


	Default Public Property Item(ByVal index As Integer) As String
        Get
            Return CType(List(index), String)
        End Get
        Set(ByVal Value As String)
            List(index) = Value
        End Set
    End Property

    Public Sub Insert(ByVal index As Integer, ByVal value As String)
        List.Insert(index, value)
    End Sub

    Public Function Add(ByVal value As String) As Integer
        Return List.Add(value)
    End Function

    Public Function IndexOf(ByVal value As String) As Integer
        Return List.IndexOf(value)
    End Function

    ''' <summary>
    ''' A string that is not in the list raises ArgumentException here, unlike IndexOf, which
    ''' returns -1.
    ''' </summary>
    Public Sub Remove(ByVal value As String)
        List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As String) As Boolean
        Return List.Contains(value)
    End Function

End Class
