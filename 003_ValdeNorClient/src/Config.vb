''' <summary>
''' Numbers used as registry value names; Sunday to Saturday match DayOfWeek 0 to 6, and the
''' negative members are stored values.
''' </summary>
Friend Enum Config
    Daily = -1
    Weekly = -2
    Frequency = 16
    Sunday = 0
    Monday
    Tuesday
    Wednesday
    Thursday
    Friday
    Saturday
    Time1 = 11
    Time1Enabled
    Time2
    Time2Enabled
    URL
    Server = 101
    AppName
    ServerType
    ServerPort
    JavaWeb = -3
    IISWeb = -4
End Enum
