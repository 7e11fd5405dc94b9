Imports System.Xml.Serialization

Namespace Email.Tools

    ''' <summary>
    ''' The accounts file (EmailAccountsDataAndSettings.xml) that the client, the agent and the UI
    ''' share: the accounts with their POP, IMAP and SMTP settings, by XmlSerializer.
    ''' </summary>
    <CLSCompliant(False)> Public Class Settings
        Public Accounts As New Accounts
        Private sXMLFile As String

        ''' <summary>Nothing when the file cannot be read; a missing file gives no accounts.</summary>
        Public Shared Function FromFile(ByVal sPath As String) As Settings
            If Not IO.File.Exists(sPath) Then Return New Settings
            Try
                Using fs As IO.Stream = IO.File.OpenRead(sPath)
                    Return TryCast(New XmlSerializer(GetType(Settings)).Deserialize(fs), Settings)
                End Using
            Catch ex As Exception
                LogEC.LogIt(ex.ToString)
                Return Nothing
            End Try
        End Function

        Public Sub SetXMLFile(ByVal sPath As String)
            sXMLFile = sPath
        End Sub

        Public Function Save(ByVal sPath As String) As Boolean
            If String.IsNullOrEmpty(sPath) Then sPath = sXMLFile
            Try
                Using fs As IO.Stream = IO.File.Create(sPath)
                    Call New XmlSerializer(GetType(Settings)).Serialize(fs, Me)
                End Using
                Return True
            Catch ex As Exception
                LogEC.LogIt(ex.ToString)
                Return False
            End Try
        End Function
    End Class

End Namespace
