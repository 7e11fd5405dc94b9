Imports System.Xml

''' <summary>
''' Knows the storage card that holds the e-mail data by the identity written to its description
''' data (util.EMAILCLIENT_DESCRIPTION_DATA_PATH), and reports the card being inserted or removed.
''' </summary>
Public Class clsStorageMediaHandling

    Public Enum StorageMediaState
        IS_NEW
        AVAILABLE
        HAS_CHANGED
        IS_READONLY
    End Enum

    Public Event StorageMediaNotify(ByVal path As String, ByVal inserted As Boolean)

    ''' <summary>The identity of the card the client works with, once one was checked.</summary>
    Private sCardID As String = ""
    Private bCardPresent As Boolean
    Private WithEvents tCardWatch As New Timer

    Public Sub New()
        bCardPresent = IO.Directory.Exists(Pronto.Strings.Pathes.StorageCard)
        tCardWatch.Interval = 1000
        tCardWatch.Enabled = True
    End Sub

    ''' <summary>
    ''' IS_NEW when the card has no description data, HAS_CHANGED when it holds another card's
    ''' identity than the one checked before, else AVAILABLE.
    ''' </summary>
    Public Function CheckCard() As StorageMediaState
        Dim sID As String = ReadCardID()
        If sID = "" Then Return StorageMediaState.IS_NEW
        If sCardID <> "" AndAlso sCardID <> sID Then
            sCardID = sID
            Return StorageMediaState.HAS_CHANGED
        End If
        sCardID = sID
        Return StorageMediaState.AVAILABLE
    End Function

    ''' <summary>Gives the card a new identity in its description data.</summary>
    Public Function CreateDescriptionData() As Boolean
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(util.EMAILCLIENT_DESCRIPTION_DATA_PATH))
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateElement("EmailClientMailFoldersDescriptionData")).InnerText = Guid.NewGuid.ToString("N")
            doc.Save(util.EMAILCLIENT_DESCRIPTION_DATA_PATH)
            sCardID = doc.DocumentElement.InnerText
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function ReadCardID() As String
        Try
            Dim doc As New XmlDocument
            doc.Load(util.EMAILCLIENT_DESCRIPTION_DATA_PATH)
            Return doc.DocumentElement.InnerText
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub tCardWatch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tCardWatch.Tick
        Dim bPresent As Boolean = IO.Directory.Exists(Pronto.Strings.Pathes.StorageCard)
        If bPresent = bCardPresent Then Return
        bCardPresent = bPresent
        RaiseEvent StorageMediaNotify(Pronto.Strings.Pathes.StorageCard, bPresent)
    End Sub

End Class
