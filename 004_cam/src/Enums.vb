Namespace Logs
    ''' <summary>
    ''' SysLog categories; the numbers are the CatID rows the database wizard seeds in SysLogCats.
    ''' </summary>
    Public Enum SysLogCategory
        Security = 1
        [Error] = 2
        Scan = 3
        Modification = 4
    End Enum
End Namespace

''' <summary>
''' Settings kept in the Defaults table; each number is the ID of the row the database wizard seeds.
''' </summary>
Public Enum Config
    SMTPServer = 1
    Sender = 2
    Recipients = 3
    SendEmailAlert = 11
    SendEmailAlertAfterComputerScan = 12
    SendEmailAlertIfNonAuthorizedSoftwareDetected = 13
    SendEmailAlertIfComputerConfigurationChanged = 14
    SendEmailAlertIfDriveVolumePropertyChanged = 15
    SendEmailAlertIfCpuChanged = 16
    SendEmailAlertIfCalChanged = 17
    SendEmailAlertIfSoftwareAuthorizationChanged = 18
    SendEmailAlertIfIpFilterChanged = 19
    SendEmailAlertIfRoleMemberChanged = 20
    SendEmailAlertIfPermissionChanged = 21
    SendEmailAlertIfComputerLogCleared = 22
    SendEmailAlertIfSystemLogCleared = 23
    SendEmailAlertIfNewComputerFound = 24
    SendEmailAlertIfSerialNumberConflict = 25
    SendEmailAlertIfDiskChanged = 26
    SendEmailAlertIfPartitionChanged = 27
    FindComputerNameBySerialNo = 61
    DefaultView4ComputerList = 62
    ShowComputerFootNote = 63
    ComputerFootNote = 64
    ComputerShowOwnerName = 65
    IncludeOS2Software = 66
    OverwriteSerialNo = 67
    HideWindowsUpdateAndSecurityPatch = 68
    ' No Defaults row holds a licence key; the number is one the wizard leaves unused.
    LicenseKey = 69
End Enum
