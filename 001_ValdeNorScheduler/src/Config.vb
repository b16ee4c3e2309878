#Region "Configurations"
''' <Summary>
'''     Configuration Constant
''' </Summary>
Friend Enum Config
    'Day of the week
    Daily = -1
    Weekly = -2
    ''' <summary>
    ''' Sunday to Saturday use 0 to 6, like DayOfWeek, so they never clash with negative Daily and
    ''' Weekly.
    ''' </summary>
    Sunday = 0
    Monday = 1
    Tuesday = 2
    Wednesday = 3
    Thursday = 4
    Friday = 5
    Saturday = 6

    'Time of Execution
    Time1 = 11
    Time1Enabled = 12
    Time2 = 13
    Time2Enabled = 14
    Frequency = 16


    ''' <summary>
    ''' URL takes 15, between Time2Enabled and Frequency; a new key needs an unused number.
    ''' </summary>
    URL = 15

    'Server Configuration
    Server = 101
    AppName = 102
    ServerType = 103
    ServerPort = 104

    'Web Server
    JavaWeb = -3
    IISWeb = -4
End Enum
#End Region
