''' <summary>
''' Helpers shared by the phone forms.
''' </summary>
Public Class clsGlobalVS

    Public Enum ENUM_CONTROL_TYP
        LABEL
        MENU
    End Enum

    ''' <summary>
    ''' The speech and braille text of a label or menu item from its caption: the access-key
    ''' ampersands are dropped ("&amp;connect" gives "connect", "&amp;&amp;" stays one "&amp;").
    ''' </summary>
    Public Shared Function ArrangeString(ByVal strText As String, ByVal enControlTyp As ENUM_CONTROL_TYP) As String
        Return strText.Replace("&&", ChrW(0)).Replace("&", "").Replace(ChrW(0), "&")
    End Function

End Class
