' Gives an account a read-only description, its name followed by its email address in angle
' brackets, which XmlIgnore keeps out of the serialized accounts file.
Namespace Email.Tools

    Partial Public Class Account
        ''' <summary>What the UI's log says of the account.</summary>
        <Xml.Serialization.XmlIgnore()> Public ReadOnly Property account_data() As AccountData
            Get
                Return New AccountData(sAccountName & " <" & sEmailAddress & ">")
            End Get
        End Property
    End Class

    Public Class AccountData
        Public description As String
        Public Sub New(ByVal sDescription As String)
            description = sDescription
        End Sub
    End Class

End Namespace
