''' <summary>
''' Holds the user-facing text for the FM radio screens as public string fields, so callers read one
''' instance's fields instead of writing literals. Because the fields are not constants, any of them
''' can be replaced at run time, for example to show a different language.
''' </summary>
Public Class clsFMRadioMessages
    Public msg_NoFMRadioStationFound As String = "No FM radio station found"
    Public msg_NoPresetRadioAtThisPosition As String = "No preset radio station stored at this position"
    Public msg_NoPresetRadioStations As String = "There are no preset radio stations"
    Public msg_PleaseWait As String = "Please wait!"
    Public msg_ScanError As String = "Scan error."
    ''' <summary>
    ''' Ends in a colon and a space so that error detail can be appended directly after it.
    ''' </summary>
    Public msg_Error As String = "Error: "
    Public msg_Of As String = "of"
    Public msg_StationsFound As String = "stations found"
    Public msg_UnableToSaveRadioStations As String = "Unable to save preset radio station(s)."
    Public msg_Station As String = "Station"
    Public msg_Genre As String = "Genre"
    Public msg_Frequency As String = "Frequency"
    ''' <summary>
    ''' Unit label shown with frequency values; msg_SignalStrengthUM below is the unit label for
    ''' signal strength.
    ''' </summary>
    Public msg_FrequencyUM As String = "MHz"
    Public msg_Stereo As String = "Stereo"
    Public msg_SignalStrength As String = "Signal strength"
    Public msg_SignalStrengthUM As String = "dBµV"
    Public msg_ErrorPleaseEnterAValidFMFrequencyValue As String = "Error! Please enter a valid FM Frequency value"
    Public msg_FirstStartMessage As String = "FM Radio. Press Start to start the FM radio on the last tuned frequency or select a preset FM radio station."
    Public msg_Seeking As String = "Seeking..."
    Public msg_Muted As String = "Muted"
    Public msg_ThisDeviceHasNoRadioChip As String = "This device has no FM radio chip"
    Public msg_10RadioStationsAreStored As String = "10 radio stations are stored"
End Class
