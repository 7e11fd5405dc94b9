Partial Public Class Utilities
    ''' <summary>
    ''' Splits "HKEY_LOCAL_MACHINE\Software\x" into the root key handle and the subkey "Software\x".
    ''' An unknown root leaves Root at zero and returns the whole key.
    ''' </summary>
    Private Shared Function ExtractRootHandle(ByVal Key As String, ByRef Root As IntPtr) As String
        Dim p As Integer = Key.IndexOf("\")
        Dim RootName As String = If(p < 0, Key, Key.Substring(0, p))
        Dim SubKey As String = If(p < 0, "", Key.Substring(p + 1))
        Root = IntPtr.Zero
        For Each r As RootKeys In [Enum].GetValues(GetType(RootKeys))
            If String.Compare(r.ToString, RootName, True) = 0 Then
                Root = New IntPtr(r)
                Return SubKey
            End If
        Next
        Return Key
    End Function
End Class
