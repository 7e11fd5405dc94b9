Option Explicit On
Option Strict On

Imports System.IO

Public Class Loader
    Public Shared TheAppPhone As AppPhone
    Public Shared Sub load()
        If File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\LineCalculator.XML") Then
            Dim frm As New frmLineCalculator
        End If
        'The Phone or Fnasty keys
        If File.Exists(Pronto.Strings.Pathes.Localize(-1) + "\Phone.XML") Then
            TheAppPhone = New AppPhone()
        Else
            ' Cleared when Phone.XML is absent, so a repeated load drops any earlier instance and
            ' callers can test for Nothing.
            TheAppPhone = Nothing
        End If
        'Menu Support for Mobile Phone keys if Fnasty is installed
        ProntoMobilePhoneMenu.Load()
    End Sub

End Class
