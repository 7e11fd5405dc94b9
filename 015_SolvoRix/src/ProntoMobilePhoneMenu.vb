''' <summary>
''' Builds the shared phone-menu forms when Load runs, depending on which XML files exist in the
''' folder from Pronto.Strings.Pathes.Localize(-1); a field stays Nothing when its condition fails.
''' </summary>
Friend Class ProntoMobilePhoneMenu

#Region " Variables "

    Friend Shared TheConnectionConfig As frmConnectionConfig
    Friend Shared TheGPRS As frmGPRS

#End Region

#Region " Methods "

    Friend Shared Sub Load()
        If System.IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & "GPRS_LANG.XML") Then
            TheGPRS = New frmGPRS
        Else
            TheGPRS = Nothing
        End If

        If System.IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & "Phone.XML") Then
            TheConnectionConfig = New frmConnectionConfig
        ElseIf Not TheGPRS Is Nothing Then
            TheConnectionConfig = New frmConnectionConfig
        Else
            TheConnectionConfig = Nothing
        End If
    End Sub

#End Region

End Class
