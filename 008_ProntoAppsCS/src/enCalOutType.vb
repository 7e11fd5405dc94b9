''' <summary>
''' Numbers seventeen output kinds from 0 to 16; noType at -1 lies below that range, and max at 17
''' equals their count.
''' </summary>
Public Enum enCalOutType
    noType = -1
    ShownDayOfWeek = 0
    ShownDate = 1
    ShownTime = 2
    ShownWeek = 3
    Subject = 4
    StartTimeDate = 5
    EndTimeDate = 6
    Location = 7
    BusyStatus = 8
    IsRecurring = 9
    IsContinuation = 10
    IsException = 11
    AlarmSet = 12
    NumOfDay = 13
    HasNote = 14
    HasCategory = 15
    IsPrivate = 16
    max = 17
End Enum
