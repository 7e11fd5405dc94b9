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
            Return util.LoadXml(Of Settings)(sPath)
        End Function

        Public Sub SetXMLFile(ByVal sPath As String)
            sXMLFile = sPath
        End Sub

        Public Function Save(ByVal sPath As String) As Boolean
            If String.IsNullOrEmpty(sPath) Then sPath = sXMLFile
            Return util.SaveXml(Me, sPath)
        End Function
    End Class

End Namespace
