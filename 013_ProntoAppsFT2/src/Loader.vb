''' <summary>
''' Creates the FM radio form and the direct email client form, each only when its localization XML
''' file exists in the folder given by Pathes.Localize(-1).
''' </summary>
Public Class Loader
    Public Shared Sub load()
        If IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & modUtilStuff.FMRADIO_LOC_XML_FILE_NAME) = True Then
            Dim oApps1 As New ProntoAppsFT2.frmFMRadio
        End If
        If IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & "EmailClientLoc.xml") = True Then
            Dim oApps1 As New ProntoAppsFT2.frmDirectEmailClient
        End If
    End Sub
End Class
