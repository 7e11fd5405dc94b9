' Application-wide settings held as a lazily loaded shared instance: Instance reads the XML file
' on first access and returns the same object afterwards. FromFile writes a defaults file when
' none exists, and it returns defaults when the file cannot be opened or parsed. Save serializes
' the public fields back to that same fixed path.
Imports System.Xml.Serialization

Public Class EmailClientAppSettings
    ''' <summary>
    ''' Set only by Instance. Changes made through Instance reach disk only when Save is called on
    ''' it.
    ''' </summary>
    Private Shared inst As EmailClientAppSettings = Nothing
    Public Shared ReadOnly Property Instance() As EmailClientAppSettings
        Get
            If inst Is Nothing Then
                inst = EmailClientAppSettings.FromFile()
            End If
            Return inst
        End Get
    End Property

    Public RootDirectoryPath As String
    Public SendEmailsInRTFFormat As Boolean
    ''' <summary>
    ''' The constructor also sets 10; after a load, a value present in the XML replaces it.
    ''' </summary>
    Public IMAPDataLifeInMinutes As Integer = 10
    Public logErrors As Boolean
    Public logFileWithPath As String
    Public iRetrieveAtOnceAproximatelyThisNumberOfMessages As Integer = 20

    Public Function Save() As Boolean
        Dim fs As IO.Stream = Nothing
        Try
            ' The path is fixed and FileMode.Create overwrites the file. False comes back only
            ' for an error while opening.
            fs = IO.File.Open("\Flashdisk\User\EmailClientAppSettings.xml", IO.FileMode.Create, IO.FileAccess.ReadWrite)
        Catch ex As Exception
            Return False
        End Try

        Call New System.Xml.Serialization.XmlSerializer(GetType(EmailClientAppSettings)).Serialize(fs, Me)

        fs.Close()
        Return True
    End Function

    Public Shared Function FromFile() As EmailClientAppSettings
        Dim Settings As New EmailClientAppSettings
        Dim fs As IO.Stream = Nothing
        If IO.File.Exists("\Flashdisk\User\EmailClientAppSettings.xml") Then
            Try
                fs = IO.File.Open("\Flashdisk\User\EmailClientAppSettings.xml", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Catch ex As IO.IOException
                Return Settings
            End Try
        Else
            ' A missing file is replaced with defaults so the next start can read them. Save's
            ' result is ignored, so a failed write still returns defaults.
            Settings.Save()
            Return Settings
        End If

        Try
            ' XmlSerializer runs New first, so any element absent from the file keeps its
            ' constructor or initializer default.
            Settings = TryCast(New System.Xml.Serialization.XmlSerializer(GetType(EmailClientAppSettings)).Deserialize(fs), EmailClientAppSettings)
        Catch ex As Exception
            fs.Close()
            Return Settings ' Bad file format
        End Try

        fs.Close()
        Return Settings
    End Function

    ''' <summary>
    ''' iRetrieveAtOnceAproximatelyThisNumberOfMessages is not set here and keeps 20 from its
    ''' initializer.
    ''' </summary>
    Public Sub New()
        'set defaults here
        RootDirectoryPath = "\Storage Card\Mail\"
        IMAPDataLifeInMinutes = 10
        SendEmailsInRTFFormat = False
        logFileWithPath = "\Storage Card\log_email_client.txt"
        logErrors = False
    End Sub
End Class
