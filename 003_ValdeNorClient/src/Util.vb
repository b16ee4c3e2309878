' Reads schedule values from the registry and turns stored text into Boolean, Integer and DateTime
' values. Each helper returns a fixed fallback instead of throwing, and Service1 depends on these
' fallbacks.
Imports Microsoft.Win32

Module Util
    ''' <summary>
    ''' Name of the subkey under HKLM\Software that both reading here and writing in Service1 use.
    ''' </summary>
    Friend Const AppName As String = "IT Walker"
    Friend Const EventLogSourceName As String = "ValdeNorClient"
    Friend Const EventLogName As String = "Application"

    ''' <summary>
    ''' The key is opened read-only, so a user without administrator rights can read it. A missing
    ''' key or any failure returns "", which callers treat as not set.
    ''' </summary>
    Public Function GetRegValue(ByVal ConfigOption As Config) As String
        Try
            Dim ikey As RegistryKey
            Dim skey As RegistryKey
            Dim ckey As RegistryKey
            ikey = Registry.LocalMachine
            skey = ikey.OpenSubKey("Software")
            ckey = skey.OpenSubKey(AppName)
            If ckey Is Nothing Then
                skey.Close()
                Return ""
            End If
            ' The value name is the Config number as text, for example "16" for Frequency. A
            ' missing value gives "".
            Dim strServer As String = CStr(ckey.GetValue(CStr(ConfigOption), ""))
            ckey.Close()
            skey.Close()
            ikey.Close()
            Return strServer
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' CBool reads "True", "False" and numeric text ("0" is False, any other number is True).
    ''' Anything else, including "", falls back to True.
    ''' </summary>
    Public Function String2Boolean(ByVal Value As String) As Boolean
        Try
            Return CBool(Value)
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' "-1" gives -1, which equals Config.Daily. Unreadable text gives 0.
    ''' </summary>
    Public Function String2Int(ByVal Value As String) As Integer
        Try
            Return Integer.Parse(Value)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Time-only text such as "13:15" becomes today at 13:15, parsed with the current culture.
    ''' </summary>
    Public Function String2Date(ByVal Value As String) As DateTime
        Try
            Return Convert.ToDateTime(Value)
        Catch ex As Exception
            Return Convert.ToDateTime("00:00")
        End Try
    End Function
End Module
