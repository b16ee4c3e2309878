' Holds the constants and registry helpers shared with Init. GetRegValue and SetRegValue read and
' write one string value per Config option under HKLM\Software\AppName. The String2 functions turn
' those stored strings into typed values, with a fixed fallback whenever parsing fails.
Imports Microsoft.Win32
Imports ValdeNor.Client.NOM

Module Util
    ''' <summary>
    ''' Subkey name used by both modules; changing it leaves previously stored settings unread.
    ''' </summary>
    Friend Const AppName As String = "IT Walker"
    Friend Const EventLogSourceName As String = "ValdeNorClient"
    Friend Const EventLogName As String = "Application"

    ''' <summary>
    ''' Opens the keys read-only and returns "" when the application key is missing.
    ''' </summary>
    Public Function GetRegValue(ByVal ConfigOption As Config) As String
        Dim regSoftware As RegistryKey
        Dim regAppName As RegistryKey
        Dim regLocalMachine As RegistryKey

        regLocalMachine = Registry.LocalMachine
        regSoftware = regLocalMachine.OpenSubKey("Software")
        regAppName = regSoftware.OpenSubKey(AppName)
        If regAppName Is Nothing Then
            regSoftware.Close()
            Return ""
        End If
        ' The value name is the Config option passed through CStr; a missing value also yields "".
        GetRegValue = CStr(regAppName.GetValue(CStr(ConfigOption), ""))
        regAppName.Close()
        regSoftware.Close()
        regLocalMachine.Close()
    End Function

    ''' <summary>
    ''' Opens the keys writable, creates the application key if needed and overwrites any existing
    ''' value.
    ''' </summary>
    Public Sub SetRegValue(ByVal ConfigOption As Config, ByVal Value As String)
        Dim regSoftware As RegistryKey
        Dim regAppName As RegistryKey
        Dim regLocalMachine As RegistryKey

        regLocalMachine = Registry.LocalMachine
        regSoftware = regLocalMachine.OpenSubKey("Software", True)
        regAppName = regSoftware.OpenSubKey(AppName, True)
        If regAppName Is Nothing Then
            regAppName = regSoftware.CreateSubKey(AppName)
        End If
        regAppName.SetValue(CStr(ConfigOption), Value)
        regAppName.Close()
        regSoftware.Close()
        regLocalMachine.Close()

    End Sub

    ''' <summary>
    ''' CBool accepts "True", "False" and numbers ("0" is False). Any other text, including the ""
    ''' returned for missing settings, reads as True.
    ''' </summary>
    Public Function String2Boolean(ByVal Value As String) As Boolean
        Try
            String2Boolean = CBool(Value)
        Catch exp As Exception
            String2Boolean = True
        End Try
    End Function

    ''' <summary>
    ''' Empty, non-numeric or out-of-range text gives 0.
    ''' </summary>
    Public Function String2Int(ByVal Value As String) As Integer
        Try
            String2Int = Integer.Parse(Value)
        Catch exp As Exception
            String2Int = 0
        End Try
    End Function

    Public Function String2Date(ByVal Value As String) As Date
        Try
            String2Date = Convert.ToDateTime(Value)
        Catch exp As Exception
            ' The fallback is midnight, for example when a time setting is empty or malformed.
            String2Date = Convert.ToDateTime("00:00")
        End Try
    End Function


End Module
