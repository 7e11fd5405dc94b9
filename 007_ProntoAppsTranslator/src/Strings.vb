' Holds user-facing message text and language display names as public instance fields. GetLangs
' reads every field whose name starts with lng_ through reflection. The part of the name after the
' prefix becomes the service language code, so adding a language takes only one new field, written
' with underscores where the code has hyphens.
Imports System.Reflection

Public Class Strings
    Public PLEASE_WAIT As String = "Please wait!"
    Public GET_PROVIDERS_FAIL As String = "Failed to get a list of providers. Check internet connection!"
    Public NO_PROVIDERS_FOUND As String = "No translation providers found."
    Public TRANSLATE_FAILED As String = "Failed to send text for translation. Check internet connection!"
    Public SELECT_INPUT_LANG As String = "Please select an input language."
    Public SELECT_OUTPUT_LANG As String = "Please select an output language."
    Public lng_ar As String = "Arabic"
    Public lng_bg As String = "Bulgarian"
    Public lng_ca As String = "Catalan"
    Public lng_zh_CHS As String = "Chinese (Simplified)"
    Public lng_zh_CHT As String = "Chinese (Traditional)"
    Public lng_cs As String = "Czech"
    Public lng_da As String = "Danish"
    Public lng_nl As String = "Dutch"
    Public lng_en As String = "English"
    Public lng_et As String = "Estonian"
    Public lng_fi As String = "Finnish"
    Public lng_fr As String = "French"
    Public lng_de As String = "German"
    Public lng_el As String = "Greek"
    Public lng_ht As String = "ht"
    Public lng_he As String = "Hebrew"
    Public lng_hi As String = "Hindi"
    Public lng_mww As String = "mww"
    Public lng_hu As String = "Hungarian"
    Public lng_id As String = "Indonesian"
    Public lng_it As String = "Italian"
    Public lng_ja As String = "Japanese"
    Public lng_ko As String = "Korean"
    Public lng_lv As String = "Latvian"
    Public lng_lt As String = "Lithuanian"
    Public lng_ms As String = "Malay"
    Public lng_no As String = "Norwegian"
    Public lng_fa As String = "Persian"
    Public lng_pl As String = "Polish"
    Public lng_pt As String = "Portuguese"
    Public lng_ro As String = "Romanian"
    Public lng_ru As String = "Russian"
    Public lng_sk As String = "Slovak"
    Public lng_sl As String = "Slovenian"
    Public lng_es As String = "Spanish"
    Public lng_sv As String = "Swedish"
    Public lng_th As String = "Thai"
    Public lng_tr As String = "Turkish"
    Public lng_uk As String = "Ukrainian"
    Public lng_ur As String = "Urdu"
    Public lng_vi As String = "Vietnamese"

    ''' <summary>
    ''' Builds code-to-name pairs from the lng_ fields. For example, lng_zh_CHS gives the key
    ''' "zh-CHS" (the service's code) with the value "Chinese (Simplified)".
    ''' </summary>
    Friend Function GetLangs() As Dictionary(Of String, String)
        Dim langs As Dictionary(Of String, String)
        langs = New Dictionary(Of String, String)
        ' GetFields with no binding flags sees only public fields, so a private lng_ field would
        ' be skipped. Reflection order is not guaranteed, and so neither is the dictionary's
        ' order.
        For Each info As FieldInfo In Me.GetType().GetFields()
            If info.Name.StartsWith("lng_") Then
                ' Substring(4) removes "lng_". For example, lng_zh_CHT becomes "zh_CHT" and then
                ' "zh-CHT". Add throws on a repeated key, and ToString throws if a field was set
                ' to Nothing.
                langs.Add(info.Name.Substring(4).Replace("_"c, "-"c), info.GetValue(Me).ToString)
            End If
        Next info
        Return langs
    End Function

End Class
