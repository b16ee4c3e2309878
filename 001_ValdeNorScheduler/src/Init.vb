' Seeds the application's registry key under HKLM\Software from an init.config file next to the
' executable, but only when that key does not exist yet. GetReader opens the file if it is there.
' InitReg reads the file line by line, skips blank lines and comment lines, and maps each
' recognised name to a Config option. It writes each value through SetRegValue from Util. Once the
' key exists, later runs leave the key alone and never read the file.
Imports Microsoft.Win32
Imports System.IO
Imports ValdeNor.Client.NOM

Module Init
    ''' <summary>
    ''' Returns Nothing when the file is absent or opening it throws; the function has no other
    ''' return path, so callers must test for Nothing.
    ''' </summary>
    Private Function GetReader() As StreamReader
        Try
            Dim appPath As String = Application.StartupPath
            Dim iniFile As String = appPath & "\init.config"
            If File.Exists(iniFile) Then
                Return New StreamReader(iniFile)
            End If
        Catch exp As Exception
        End Try
    End Function

    Public Sub InitReg()
        Dim reader As StreamReader
        Try
            Dim regLocalMachine As RegistryKey
            Dim regSoftware As RegistryKey
            Dim regAppName As RegistryKey
            Dim line As String, parseString() As String
            Dim option1 As String

            regLocalMachine = Registry.LocalMachine
            regSoftware = regLocalMachine.OpenSubKey("Software", True)
            regAppName = regSoftware.OpenSubKey(AppName, True)
            ' Seeding happens only on the first run; an existing key, even one with missing
            ' values, is never refreshed from the file.
            If regAppName Is Nothing Then
                reader = GetReader()
                ' Without a config file no key is created, so the next start tries seeding again.
                If reader Is Nothing Then
                    regSoftware.Close()
                    Return
                End If
                line = reader.ReadLine()

                ' The key is created before any line is matched, so even a file with no recognised
                ' entries marks seeding as done for later runs.
                regAppName = regSoftware.CreateSubKey(AppName)
                While Not line Is Nothing
                    If line.Trim().Length > 0 Then
                        ' Only a '#' in the very first column marks a comment, so "  #x" is parsed
                        ' as a setting. Substring cannot fail here because the trimmed-length test
                        ' guarantees at least one character.
                        If line.Substring(0, 1) <> "#" Then
                            ' Only the text between the first and second '=' is stored, so
                            ' "SERVER=a=b" stores "a". A line with no '=' matches no key
                            ' and is skipped.
                            parseString = line.Split("="c)
                            ' Names are upper-cased but not trimmed, so "port=8080" stores "8080"
                            ' under Config.ServerPort, while "PORT = 80" yields "PORT ", which
                            ' matches no Case.
                            If parseString.Length > 1 Then option1 = parseString(0).ToUpper() Else option1 = ""

                            Select Case option1
                                Case "SERVER"
                                    SetRegValue(Config.Server, parseString(1))
                                Case "PORT"
                                    SetRegValue(Config.ServerPort, parseString(1))
                                Case "APPNAME"
                                    SetRegValue(Config.AppName, parseString(1))
                                Case "SERVERTYPE"
                                    SetRegValue(Config.ServerType, parseString(1))


                                Case "FREQUENCY"
                                    SetRegValue(Config.Frequency, parseString(1))
                                Case "MONDAY"
                                    SetRegValue(Config.Monday, parseString(1))
                                Case "TUESDAY"
                                    SetRegValue(Config.Tuesday, parseString(1))
                                Case "WEDNESDAY"
                                    SetRegValue(Config.Wednesday, parseString(1))
                                Case "THURSDAY"
                                    SetRegValue(Config.Thursday, parseString(1))
                                Case "FRIDAY"
                                    SetRegValue(Config.Friday, parseString(1))
                                Case "SATURDAY"
                                    SetRegValue(Config.Saturday, parseString(1))
                                Case "SUNDAY"
                                    SetRegValue(Config.Sunday, parseString(1))
                                Case "TIME1"
                                    SetRegValue(Config.Time1, parseString(1))
                                Case "TIME1ENABLED"
                                    SetRegValue(Config.Time1Enabled, parseString(1))
                                Case "TIME2"
                                    SetRegValue(Config.Time2, parseString(1))
                                Case "TIME2ENABLED"
                                    SetRegValue(Config.Time2Enabled, parseString(1))
                            End Select
                        End If
                    End If
                    line = reader.ReadLine()
                End While
                reader.Close()
                regAppName.Close()
            Else
                regAppName.Close()
            End If

            regSoftware.Close()
            regLocalMachine.Close()
        Catch exp As Exception
            ' Any failure, such as lacking write access to HKLM, is shown to the user and
            ' swallowed, so callers continue with whatever was written.
            MsgBox(exp.Message)
        Finally
            ' This closes the file when an exception interrupts reading part way.
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Sub
End Module
