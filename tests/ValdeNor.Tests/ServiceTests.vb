Imports System.IO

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
End Class
