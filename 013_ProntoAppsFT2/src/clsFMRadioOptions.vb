' Loads and saves the radio's user preferences, which here hold only the current frequency as a
' string, through FormReader under the "RadioOptions" section of the given file. The constructor
' reads the file at once, and Save writes the same preferences object back to the same file and
' section.
Imports Pronto
Public Class clsFMRadioOptions
    Private Const C_RADIOOPTIONS As String = "RadioOptions"
    Private sPreferencesFile As String
    Public oRadioPreferences As clsRadioPreferences
    
    Public Sub New(ByVal sPreferencesFile As String)
        Me.sPreferencesFile = sPreferencesFile
        
        Me.oRadioPreferences = New clsRadioPreferences()

        FormReader.ReadUserData(Me.oRadioPreferences, sPreferencesFile, C_RADIOOPTIONS)

    End Sub
    Public Sub Save()
        FormReader.WriteUserData(Me.oRadioPreferences, sPreferencesFile, C_RADIOOPTIONS)
    End Sub
    
End Class

Public Class clsRadioPreferences
    Public CurrentFrequency As String = ""
End Class
