Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The client service started as the README starts it, under mono-service, with an event log of
''' its own.
''' </summary>
<TestFixture()> _
Public Class ServiceTests
    ''' <summary>
    ''' Starts ValdeNorClient.exe under mono-service with its own registry and event log folders,
    ''' waits until the event log holds an entry with Expected (or the time is up), then stops it.
    ''' Returns every entry's text.
    ''' </summary>
    Public Shared Function RunService(ByVal Folder As String, ByVal Expected As String, ByVal Seconds As Integer) As String
        Dim exe As String = Path.Combine(TestContext.CurrentContext.TestDirectory, "ValdeNorClient.exe")
        Directory.CreateDirectory(Folder & "/eventlog")
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Folder & "/lock -d:" & TestContext.CurrentContext.TestDirectory & " " & exe)
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Folder & "/eventlog"
        Dim svc As Process = Process.Start(info)
        Dim entries As String = ""
        Dim until As Date = Date.Now.AddSeconds(Seconds)
        Do
            Threading.Thread.Sleep(500)
            entries = ""
            For Each f As String In Directory.GetFiles(Folder & "/eventlog", "*.log", SearchOption.AllDirectories)
                entries &= File.ReadAllText(f) & vbLf
            Next
        Loop Until entries.Contains(Expected) OrElse Date.Now > until
        svc.Kill()
        svc.WaitForExit()
        Return entries
    End Function

    <Test()> Public Sub StartsUnderMonoServiceAndLogsItsStart()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "valdenor-service-start")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Dim entries As String = RunService(folder, "started successfully", 20)
        StringAssert.Contains("ValdeNor client started successfully and is in running state.", entries)
        StringAssert.Contains("Source: ValdeNorClient", entries)
    End Sub

    <Test()> Public Sub ASlotGivenTheLaterTimeKeepsItsOwnSwitchWhenTheServiceOrdersTheTimes()
        ' The enabled first slot is this minute and the disabled second one is midnight, so the
        ' service swaps the two times before it compares them.
        Do While Date.Now.Second > 40 OrElse Date.Now.ToString("HH:mm") = "00:00"
            Threading.Thread.Sleep(1000)
        Loop
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\IT Walker")
        key.SetValue("16", "-1")
        key.SetValue("11", Date.Now.ToString("HH:mm"))
        key.SetValue("12", "True")
        key.SetValue("13", "00:00")
        key.SetValue("14", "False")
        key.SetValue("101", "localhost")
        key.SetValue("104", CStr(AgentTests.FreePort()))
        key.Flush()
        key.Close()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "valdenor-service-slots")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Try
            StringAssert.Contains("ValdeNor client is ready to scan this computer.", RunService(folder, "ready to scan", 20))
        Finally
            Registry.LocalMachine.CreateSubKey("Software").DeleteSubKeyTree("IT Walker", False)
        End Try
    End Sub
End Class
