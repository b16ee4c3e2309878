Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Web
Imports Microsoft.Win32
Imports ValdeNor.Client.Shared
Imports ValdeNor.Scheduler

''' <summary>
''' The Agent posting a scan: through the schedule form's "scan now", to a listener of the test's
''' own that stands where the site's scanner page would, and failing as its callers expect.
''' </summary>
<TestFixture(), Apartment(Threading.ApartmentState.STA)> _
Public Class AgentTests
    Private Const UNINSTALL As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Sub SetServer(ByVal Server As String, ByVal Port As Integer)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\IT Walker")
        key.SetValue("101", Server)
        key.SetValue("104", CStr(Port))
        key.SetValue("102", "cam")
        key.SetValue("103", "-4")
        key.Close()
    End Sub

    <SetUp()> Public Sub CleanRegistry()
        Dim soft As RegistryKey = Registry.LocalMachine.CreateSubKey("Software")
        soft.DeleteSubKeyTree("IT Walker", False)
        soft.DeleteSubKeyTree("Microsoft", False)
        soft.Close()
    End Sub

    Private Sub AddSoftware(ByVal Key As String, ByVal Name As String, ByVal Version As String, Optional ByVal SystemComponent As Boolean = False)
        Dim k As RegistryKey = Registry.LocalMachine.CreateSubKey(UNINSTALL & "\" & Key)
        k.SetValue("DisplayName", Name)
        k.SetValue("DisplayVersion", Version)
        If SystemComponent Then k.SetValue("SystemComponent", 1)
        k.Close()
    End Sub

    <Test()> Public Sub ScanNowPostsTheInventoryAsTheScannerPageReadsIt()
        Dim port As Integer = FreePort()
        SetServer("localhost", port)
        AddSoftware("A", "Alpha Editor", "1.0")
        AddSoftware("B", "Beta Viewer", "")
        AddSoftware("C", "alpha editor", "1.1")
        AddSoftware("D", "Hidden Runtime", "2.0", True)
        Dim listener As New Catcher(port)

        Dim frm As New frmSchedule
        frm.Show()
        Application.DoEvents()
        Dim shown As Dialogs = Dialogs.Click(frm, "cmdScanNow")
        frm.Close()
        listener.Wait()
        Dim form As NameValueCollection = listener.Form

        Assert.AreEqual("扫瞄完成", shown.Last)
        Assert.AreEqual("/cam/scanner/process.aspx", listener.Path)
        Assert.AreEqual(Environment.MachineName, form("ComputerName"))
        For Each required As String In New String() {"SerialNo", "ProductSuite", "BIOSVersion", "Processor", "Drive", "DriveType"}
            Assert.IsNotNull(form(required), required & " is read by the scanner page without a check")
        Next
        Assert.AreEqual(Environment.ProcessorCount, form("Processor").Split(","c).Length)
        Assert.AreEqual(-1, form("Processor").IndexOf(" ,"))
        Assert.IsTrue(IsNumeric(form("MachineType")) AndAlso IsNumeric(form("Major")) AndAlso IsNumeric(form("PlatformID")))

        ' Drives: letters and types split on ",", sizes on " ,", all of one length.
        Dim drives() As String = form("Drive").Split(","c)
        Assert.AreEqual("C", drives(0))
        Assert.AreEqual(drives.Length, form("DriveType").Split(","c).Length)
        Assert.AreEqual(drives.Length, Split(form("DriveSpace"), " ,").Length)
        Assert.AreEqual(drives.Length, Split(form("EmptySpace"), " ,").Length)

        ' Software: one name once, whatever its case; system components left out; split on " ,".
        Dim apps() As String = Split(form("App"), " ,"), versions() As String = Split(form("AppVersion"), " ,")
        CollectionAssert.AreEquivalent(New String() {"alpha editor", "beta viewer"}, Array.ConvertAll(apps, Function(a) a.ToLower))
        Assert.AreEqual(apps.Length, versions.Length)
        Assert.AreEqual("", versions(Array.IndexOf(apps, "Beta Viewer")))

        If form("NIC") IsNot Nothing Then
            Assert.AreEqual(form("NIC").Split(","c).Length, form("MAC").Split(","c).Length)
            StringAssert.IsMatch("^([0-9A-F]{2}-){5}[0-9A-F]{2}$", form("MAC").Split(","c)(0))
        End If
    End Sub

    <Test()> Public Sub ErrorMessageSaysWhatFailed()
        Dim agent As New Agent
        agent.ScanNow("/nonexistent/init.config")
        StringAssert.Contains("No server", agent.ErrorMessage)

        SetServer("localhost", FreePort())
        agent.ScanNow("/nonexistent/init.config")
        StringAssert.Contains("Cannot reach the server", agent.ErrorMessage)
    End Sub
End Class

''' <summary>
''' A listener standing where the scanner page would: it takes one request, answers 200 and keeps
''' the request's path and form.
''' </summary>
Public Class Catcher
    Public Form As NameValueCollection
    Public Path As String
    Private ReadOnly mListener As New HttpListener
    Private ReadOnly mThread As Thread

    Public Sub New(ByVal Port As Integer)
        mListener.Prefixes.Add("http://localhost:" & Port & "/")
        mListener.Start()
        mThread = New Thread(AddressOf Take)
        mThread.Start()
    End Sub

    Private Sub Take()
        Dim ctx As HttpListenerContext = mListener.GetContext()
        Path = ctx.Request.Url.AbsolutePath
        Using r As New StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8)
            Form = HttpUtility.ParseQueryString(r.ReadToEnd(), Text.Encoding.UTF8)
        End Using
        Dim body() As Byte = Text.Encoding.UTF8.GetBytes("<html><body>ok</body></html>")
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Public Sub Wait()
        mThread.Join(10000)
        mListener.Stop()
    End Sub
End Class
