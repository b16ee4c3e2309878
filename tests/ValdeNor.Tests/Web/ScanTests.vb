Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Web
Imports HtmlAgilityPack
Imports Microsoft.Win32
Imports ValdeNor.Scheduler

Namespace Web
    ''' <summary>
    ''' Scanning end to end: the schedule form's "scan now" runs the Agent, which posts to the site's
    ''' scanner page (cam.Process), which records the computer through the SQL Server stand-in; the
    ''' rules that page rests on; a scan file imported through ImportFile.aspx; the scanner pages.
    ''' The scanning computer is this machine (Environment.MachineName); every computer a test makes
    ''' is removed again.
    ''' </summary>
    <TestFixture(), Apartment(Threading.ApartmentState.STA)> _
    Public Class ScanTests
        Private Const UNINSTALL As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"
        Private Const TRIAL_SEATS As Integer = 10
        ' Names of the rows a test makes: unique to the test run.
        Private Tag As String

        <SetUp()> Public Sub NewTag()
            Tag = "ScanT" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim soft As RegistryKey = Registry.LocalMachine.CreateSubKey("Software")
            soft.DeleteSubKeyTree("Microsoft", False)
            soft.DeleteSubKeyTree("IT Walker", False)
            soft.CreateSubKey("IT Walker").Close()
            soft.Close()
        End Sub

        <TearDown()> Public Sub RemoveRows()
            RemoveComputer(Environment.MachineName)
            SiteDb.Execute("DELETE FROM Computers WHERE ComputerName LIKE @p0", Tag & "%")
            SiteDb.Execute("DELETE FROM ScanLog WHERE ComputerName LIKE @p0", Tag & "%")
            SiteDb.Execute("DELETE FROM ComputerSoftware WHERE SoftwareID IN (SELECT SoftwareID FROM Software WHERE Description LIKE @p0)", Tag & "%")
            SiteDb.Execute("DELETE FROM Software WHERE Description LIKE @p0", Tag & "%")
            SiteDb.Execute("DELETE FROM Peripherals WHERE Description LIKE @p0", Tag & "%")
            SiteDb.Execute("DELETE FROM Brands WHERE Brand LIKE @p0", Tag & "%")
            SiteDb.Execute("DELETE FROM Cats WHERE Category LIKE @p0", Tag & "%")
        End Sub

        ''' <summary>A computer and its scan log; its CPUs, drives, NICs, disks and software go with it.</summary>
        Public Shared Sub RemoveComputer(ByVal Name As String)
            SiteDb.Execute("DELETE FROM Computers WHERE ComputerName = @p0", Name)
            SiteDb.Execute("DELETE FROM ScanLog WHERE ComputerName = @p0", Name)
        End Sub

        Public Shared Function ComputerID(ByVal Name As String) As Integer
            Dim t As DataTable = SiteDb.Query("SELECT ComputerID FROM Computers WHERE ComputerName = @p0", Name)
            If t.Rows.Count = 0 Then Return 0
            Return CInt(t.Rows(0)(0))
        End Function

        Public Shared Function Count(ByVal Sql As String, ByVal ParamArray Args() As Object) As Integer
            Return CInt(SiteDb.Query(Sql, Args).Rows(0)(0))
        End Function

        ''' <summary>Description: new value (or old value when removed) of the items of the computer's last scan.</summary>
        Public Shared Function LastScanItems(ByVal Name As String) As List(Of String)
            LastScanItems = New List(Of String)
            Dim t As DataTable = SiteDb.Query("SELECT i.Description, i.OldValue, i.NewValue FROM ScanLogItems i INNER JOIN ScanLog l ON i.LogID = l.LogID " &
                "WHERE l.LogID = (SELECT MAX(LogID) FROM ScanLog WHERE ComputerName = @p0)", Name)
            For Each r As DataRow In t.Rows
                LastScanItems.Add(CStr(r(0)) & ": " & If(CStr(r(2)) = "", CStr(r(1)), CStr(r(2))))
            Next
        End Function

        Public Shared Function SysLogSince(ByVal Since As Date) As String
            SysLogSince = ""
            For Each r As DataRow In SiteDb.Query("SELECT Details FROM SysLog WHERE LogTime >= @p0", Since.AddSeconds(-1)).Rows
                SysLogSince &= CStr(r(0)) & vbLf
            Next
        End Function

        ' ---- the scanner page, posted as the Agent posts ----

        ''' <summary>A scan of a made-up computer as the Agent would post it; Changes overrides fields.</summary>
        Public Shared Function PostScan(ByVal Name As String, ByVal ParamArray Changes() As String) As WebSession
            Dim form As New Dictionary(Of String, String) From {
                {"ComputerName", Name}, {"UserName", "VM\tester"}, {"IP", "10.1.2.3"}, {"Make", "Acme"}, {"Model", "Box"},
                {"SerialNo", ""}, {"Memory", "2048 MB"}, {"OS", Name & " OS"}, {"Version", "6.1"}, {"Build", "1"}, {"ServicePack", ""},
                {"Major", "6"}, {"Minor", "1"}, {"PlatformID", "4"}, {"ProductSuite", ""}, {"Language", "en-US"},
                {"BIOSVersion", "1.0"}, {"BIOSDate", "2020-01-02"}, {"MachineType", "1"}, {"Processor", "CPU A,CPU A"},
                {"NIC", "eth0,eth1"}, {"MAC", "02-00-00-00-00-01,02-00-00-00-00-02"},
                {"Drive", "C,D"}, {"DriveType", "Fixed,Fixed"}, {"DriveSpace", "100 MB ,200 MB"}, {"EmptySpace", "50 MB ,60 MB"},
                {"DeviceID", "sda"}, {"DiskModel", "Disk X"}, {"Interface", "SCSI"}, {"DiskSize", "1000000"},
                {"PartitionDeviceID", "sda1"}, {"DiskDeviceID", "sda"}, {"FileSystem", "ext4"}, {"PartitionSize", "500000"}, {"PartitionDrive", "C"},
                {"App", Name & " Tool"}, {"AppVersion", "1.0"}}
            For i As Integer = 0 To Changes.Length - 1 Step 2
                form(Changes(i)) = Changes(i + 1)
            Next
            PostScan = New WebSession
            PostScan.PostForm("scanner/process.aspx", form)
        End Function

        ' ---- the schedule form ----

        ''' <summary>Opens the schedule form, sets the server fields, presses Scan now; returns the messages shown.</summary>
        Private Function ScanNow(ByVal Server As String, ByVal Port As String) As Dialogs
            Dim frm As New frmSchedule
            frm.Show()
            Application.DoEvents()
            CType(Dialogs.Ctl(frm, "txtServer"), TextBox).Text = Server
            CType(Dialogs.Ctl(frm, "txtPort"), TextBox).Text = Port
            CType(Dialogs.Ctl(frm, "txtAppName"), TextBox).Text = "cam"
            ScanNow = Dialogs.Click(frm, "cmdScanNow")
            frm.Close()
        End Function

        Public Shared Function SitePort() As String
            SitePort = Environment.GetEnvironmentVariable("CAM_PORT")
            If SitePort = "" Then SitePort = "8080"
        End Function

        Private Shared Sub AddSoftware(ByVal Key As String, ByVal Name As String, ByVal Version As String)
            Dim k As RegistryKey = Registry.LocalMachine.CreateSubKey(UNINSTALL & "\" & Key)
            k.SetValue("DisplayName", Name)
            k.SetValue("DisplayVersion", Version)
            k.Close()
        End Sub

        <Test()> Public Sub ScanNowRecordsThisComputerAndARescanLogsTheRemovedSoftware()
            Dim name As String = Environment.MachineName
            RemoveComputer(name)
            AddSoftware("E", Tag & " Editor", "1.0")
            AddSoftware("V", Tag & " Viewer", "2.0")

            Assert.AreEqual("扫瞄完成", ScanNow("localhost", SitePort()).Last)

            Dim id As Integer = ComputerID(name)
            Assert.AreNotEqual(0, id, "the computer is recorded")
            For Each table As String In New String() {"CPUs", "Drives", "NIC"}
                Assert.Greater(Count("SELECT COUNT(*) FROM " & table & " WHERE ComputerID = @p0", id), 0, table)
            Next
            If Directory.GetDirectories("/sys/block").Length > 0 Then
                Assert.Greater(Count("SELECT COUNT(*) FROM Disks WHERE ComputerID = @p0", id), 0, "Disks")
            End If
            Assert.AreEqual(2, Count("SELECT COUNT(*) FROM ComputerSoftware cs INNER JOIN Software s ON cs.SoftwareID = s.SoftwareID " &
                                     "WHERE cs.ComputerID = @p0 AND s.Description LIKE @p1", id, Tag & "%"))
            Assert.AreEqual("Computer Scan", CStr(SiteDb.Query("SELECT Status FROM ScanLog WHERE ComputerName = @p0", name).Rows(0)(0)).Trim,
                            "the status the computer pages look for")

            ' On the site: the computer's page lists what the scan found.
            Dim web As WebSession = WebSession.LogIn()
            web.GetPage("Computer/computers.aspx?ComputerID=" & id)
            StringAssert.Contains(Tag & " Viewer", web.PageText())

            Registry.LocalMachine.DeleteSubKeyTree(UNINSTALL & "\V")
            Assert.AreEqual("扫瞄完成", ScanNow("localhost", SitePort()).Last)

            CollectionAssert.Contains(LastScanItems(name), "不允许软件已经移除: " & Tag & " Viewer")
            Assert.AreEqual(1, Count("SELECT COUNT(*) FROM ComputerSoftware cs INNER JOIN Software s ON cs.SoftwareID = s.SoftwareID " &
                                     "WHERE cs.ComputerID = @p0 AND s.Description LIKE @p1", id, Tag & "%"))
        End Sub

        <Test()> Public Sub ScanNowRefusesAnEmptyServerAndLogsTheAgentsErrorForAnUnreachableOne()
            Assert.AreEqual("服务器名称未输入", ScanNow("", SitePort()).Last)

            Dim shown As Dialogs = ScanNow("localhost", CStr(AgentTests.FreePort()))
            Assert.AreEqual("扫瞄完成", shown.Last, "the form says it is done whatever the Agent says")
            Dim logDir As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length)
            Dim entries As String = ""
            For Each f As String In Directory.GetFiles(logDir, "*.log", SearchOption.AllDirectories)
                entries &= File.ReadAllText(f)
            Next
            StringAssert.Contains("Cannot reach the server", entries)
        End Sub

        <Test()> Public Sub AnAddressOutsideTheIPFilterIsRefusedAndNothingSaved()
            ' The ranges that take this machine's 127.0.0.1 are set aside for the post; a range of 10.x.x.x stays.
            Dim ranges As DataTable = SiteDb.Query("SELECT * FROM IPRanges")
            Dim local() As Byte = {127, 0, 0, 1}
            Dim admitting As New List(Of DataRow)
            For Each r As DataRow In ranges.Rows
                Dim inside As Boolean = True
                For i As Integer = 0 To 3
                    inside = inside AndAlso (CInt(r("IP" & (i + 1))) And CInt(r("Mask" & (i + 1)))) = (local(i) And CInt(r("Mask" & (i + 1))))
                Next
                If inside Then admitting.Add(r)
            Next
            Dim added As Boolean = ranges.Select("IP1 = 10 AND IP2 = 0 AND IP3 = 0 AND IP4 = 0").Length = 0
            Dim since As Date = Date.Now
            Try
                For Each r As DataRow In admitting
                    SiteDb.Execute("DELETE FROM IPRanges WHERE IP1 = @p0 AND IP2 = @p1 AND IP3 = @p2 AND IP4 = @p3", r("IP1"), r("IP2"), r("IP3"), r("IP4"))
                Next
                If added Then SiteDb.Execute("INSERT INTO IPRanges (IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4) VALUES (10, 0, 0, 0, 255, 0, 0, 0)")
                Dim page As WebSession = PostScan(Tag & "-A")
                Assert.AreEqual(Tag & "-A", page.Text("lblComputerName"), "the page still shows what was posted")
            Finally
                If added Then SiteDb.Execute("DELETE FROM IPRanges WHERE IP1 = 10 AND IP2 = 0 AND IP3 = 0 AND IP4 = 0")
                For Each r As DataRow In admitting
                    SiteDb.Execute("INSERT INTO IPRanges (IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                            r("IP1"), r("IP2"), r("IP3"), r("IP4"), r("Mask1"), r("Mask2"), r("Mask3"), r("Mask4"))
                Next
            End Try
            Assert.AreEqual(0, ComputerID(Tag & "-A"))
            Assert.AreEqual(0, Count("SELECT COUNT(*) FROM ScanLog WHERE ComputerName = @p0", Tag & "-A"))
            StringAssert.Contains("用戶计算机 " & Tag & "-A 在 127.0.0.1 提交计算机扫瞄数据。系统拒绝提交由於用戶IP地址 (127.0.0.1) 不在IP过滤范围之內。", SysLogSince(since))
        End Sub

        <Test()> Public Sub OnceTheSeatsAreUsedANewComputerIsRefusedButAKnownOneIsStillScanned()
            Dim before As Integer = Count("SELECT COUNT(*) FROM Computers")
            PostScan(Tag & "-B")
            Dim since As Date = Date.Now
            Try
                For i As Integer = before + 2 To TRIAL_SEATS
                    SiteDb.Execute("INSERT INTO Computers (ComputerID, ComputerName, TypeID, StatusID) " &
                            "SELECT ISNULL(MAX(ComputerID), 0) + 1, @p0, 1, 1 FROM Computers", Tag & "-F" & i)
                Next
                PostScan(Tag & "-A")
                PostScan(Tag & "-B", "Memory", "4096 MB")
                Assert.AreEqual(0, ComputerID(Tag & "-A"), "the new computer is refused")
                Assert.AreEqual("4096 MB", SiteDb.Query("SELECT Memory FROM Computers WHERE ComputerName = @p0", Tag & "-B").Rows(0)(0), "a known one is still scanned")
            Finally
                ' The seats are given back at once: the other tests share them.
                SiteDb.Execute("DELETE FROM Computers WHERE ComputerName LIKE @p0", Tag & "%")
            End Try
            Dim log As String = SysLogSince(since)
            StringAssert.Contains("计算机数量 (" & (TRIAL_SEATS + 1) & ") 超过已购买用戶证 (" & TRIAL_SEATS & ") 数量", log)
            StringAssert.Contains("发现新计算机 '" & Tag & "-A'", log)
        End Sub

        <Test()> Public Sub ARescanLogsEachHardwareChangeAndRecordsTheNewState()
            Dim name As String = Tag & "-A"
            PostScan(name)
            Dim id As Integer = ComputerID(name)
            Dim page As WebSession = PostScan(name, "Processor", "CPU B", "Memory", "4096 MB", "IP", "10.1.2.4",
                                              "DriveSpace", "150 MB ,200 MB", "NIC", "eth0", "MAC", "02-00-00-00-00-01",
                                              "DiskSize", "2000000", "PartitionSize", "600000")

            Dim items As List(Of String) = LastScanItems(name)
            For Each expected As String In New String() {"内存变更: 4096 MB", "IP地址变更: 10.1.2.4", "CPU changed: CPU B x 1",
                                                         "磁盘容量变更: C, Fixed, 总容量150 MB", "网络卡移除: eth1 (02-00-00-00-00-02)",
                                                         "Disk changed: sda" & vbCrLf & "Disk X" & vbCrLf & "SCSI" & vbCrLf & "2000000",
                                                         "Partition changed: sda1" & vbCrLf & "ext4" & vbCrLf & "C" & vbCrLf & "600000"}
                CollectionAssert.Contains(items, expected)
            Next
            CollectionAssert.DoesNotContain(items, "新增网络卡: eth0 (02-00-00-00-00-01)", "a NIC is known by its MAC")
            Assert.AreEqual("CPU B", CStr(SiteDb.Query("SELECT Description FROM CPUs WHERE ComputerID = @p0", id).Rows(0)(0)))
            Assert.AreEqual(1, Count("SELECT COUNT(*) FROM NIC WHERE ComputerID = @p0", id))
            Assert.AreEqual("150 MB", CStr(SiteDb.Query("SELECT TotalSpace FROM Drives WHERE ComputerID = @p0 AND Drive = 'C'", id).Rows(0)(0)))
            Assert.AreEqual("4096 MB", page.Text("lblMemory"))

            ' Names that hold spaces, posted with the " ," separator, are kept whole and beside their MACs.
            PostScan(Tag & "-B", "Processor", "Intel Core i5 ,Intel Core i5", "NIC", "Intel PRO 1000 ,Realtek GbE",
                     "MAC", "02-00-00-00-00-01 ,02-00-00-00-00-02")
            id = ComputerID(Tag & "-B")
            CollectionAssert.AreEqual({"Intel Core i5", "Intel Core i5"},
                                      SiteDb.Query("SELECT Description FROM CPUs WHERE ComputerID = @p0", id).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            CollectionAssert.AreEqual({"Intel PRO 1000|02-00-00-00-00-01", "Realtek GbE|02-00-00-00-00-02"},
                                      SiteDb.Query("SELECT NICName, MAC FROM NIC WHERE ComputerID = @p0 ORDER BY MAC", id).Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)))
        End Sub

        <Test()> Public Sub AScanWithNoSoftwareRecordsNoBlankTitleAndGoesOnToTheNetworkCards()
            Dim name As String = Tag & "-A"
            PostScan(name, "App", "", "AppVersion", "")
            Dim id As Integer = ComputerID(name)
            Assert.AreEqual(0, Count("SELECT COUNT(*) FROM ComputerSoftware cs INNER JOIN Software s ON cs.SoftwareID = s.SoftwareID " &
                                     "WHERE cs.ComputerID = @p0 AND s.Description = ''", id))
            CollectionAssert.DoesNotContain(LastScanItems(name), "发现不允许软件: ")
            Assert.AreEqual(2, Count("SELECT COUNT(*) FROM NIC WHERE ComputerID = @p0", id))
        End Sub

        <Test()> Public Sub ARescanIsNoSerialNumberConflictWithItselfButWithAnotherComputerItIs()
            PostScan(Tag & "-A", "SerialNo", Tag & "-SN")
            PostScan(Tag & "-B")
            Dim since As Date = Date.Now
            PostScan(Tag & "-A", "SerialNo", Tag & "-SN")
            StringAssert.DoesNotContain("序号沖突", SysLogSince(since))
            PostScan(Tag & "-B", "SerialNo", Tag & "-SN")
            StringAssert.Contains("扫瞄计算机 '" & Tag & "-B' 发现序号 '" & Tag & "-SN' 与另一计算机 '" & Tag & "-A' 序号相同。", SysLogSince(since))
        End Sub

        <Test()> Public Sub ARescanWhoseBIOSDateIsNoDateChangesNothingAndTheComputersPagesStillRead()
            Dim name As String = Tag & "-A"
            PostScan(name)
            Dim id As Integer = ComputerID(name)
            PostScan(name, "BIOSDate", "n/a", "Memory", "4096 MB")
            Dim row As DataRow = SiteDb.Query("SELECT BIOSDate, Memory FROM Computers WHERE ComputerID = @p0", id).Rows(0)
            Assert.AreEqual(New Date(2020, 1, 2), row("BIOSDate"))
            Assert.AreEqual("2048 MB", row("Memory"), "SQL Server refuses the whole statement")
            Dim web As WebSession = WebSession.LogIn()
            For Each page As String In New String() {"Computer/computers.aspx", "Computer/edit.aspx"}
                web.GetPage(page & "?ComputerID=" & id)
                Assert.AreEqual("", web.Text("lblErrorMsg"), page)
            Next
            Assert.AreEqual(name, web.Fields("txtComputerName"))
        End Sub

        <Test()> Public Sub AnImportedScanFileIsRecordedAsAScanWouldRecordIt()
            Dim name As String = Tag & "-A"
            Dim file As String = ScanFile(name, Tag & "-SN", "1024 MB")

            Dim web As WebSession = WebSession.LogIn()
            web.GetPage("ImportFile.aspx")
            Upload(web, "txtFile", name & ".txt", file, "cmdImport")
            Assert.AreEqual("计算机 '" & name & "' 扫瞄纪录导入成功.", web.Text("lblErrorMsg"))
            StringAssert.DoesNotContain("FROM MachineTypes", web.Html, "no SQL is written into the page")

            Dim row As DataRow = SiteDb.Query("SELECT * FROM Computers WHERE ComputerName = @p0", name).Rows(0)
            Dim id As Integer = CInt(row("ComputerID"))
            Assert.AreEqual(2, CInt(row("TypeID")))
            Assert.AreEqual(Tag & "-SN", row("SerialNo"))
            Assert.AreEqual("1024 MB", row("Memory"))
            Assert.AreEqual("A-77", row("AssetNo"))
            Assert.AreEqual(New Date(2004, 5, 6), row("BIOSDate"))
            Assert.AreEqual(2, Count("SELECT COUNT(*) FROM CPUs WHERE ComputerID = @p0", id))
            Assert.AreEqual("Intel PRO/100", CStr(SiteDb.Query("SELECT NICName FROM NIC WHERE ComputerID = @p0", id).Rows(0)(0)))
            Assert.AreEqual("40 GB", CStr(SiteDb.Query("SELECT TotalSpace FROM Drives WHERE ComputerID = @p0 AND Drive = 'C'", id).Rows(0)(0)))
            Assert.AreEqual(Tag & " Office", CStr(SiteDb.Query("SELECT s.Description FROM ComputerSoftware cs INNER JOIN Software s " &
                                                         "ON cs.SoftwareID = s.SoftwareID WHERE cs.ComputerID = @p0", id).Rows(0)(0)))
            Assert.AreEqual("P-1", CStr(SiteDb.Query("SELECT cp.SerialNo FROM ComputerPeripherals cp INNER JOIN Peripherals p ON cp.PeripheralID = p.PeripheralID " &
                                              "WHERE cp.ComputerID = @p0 AND p.Description = @p1", id, Tag & " Printer").Rows(0)(0)))
            Assert.AreEqual("导入计算机纪录", CStr(SiteDb.Query("SELECT Status FROM ScanLog WHERE ComputerName = @p0", name).Rows(0)(0)).Trim)
            CollectionAssert.Contains(LastScanItems(name), "发现新计算机: " & name)

            ' The same computer imported again, its file without a memory line, is still updated.
            web.GetPage("ImportFile.aspx")
            Upload(web, "txtFile", name & ".txt", file.Replace("ram=1024 MB" & vbCrLf, "").Replace("model=Box 9", "model=Box 10"), "cmdImport")
            Assert.AreEqual("Box 10", SiteDb.Scalar("SELECT Model FROM Computers WHERE ComputerID = @p0", id))
        End Sub

        ''' <summary>Posts the page's form with one file chosen, as a browser posts a multipart form.</summary>
        Public Shared Sub Upload(ByVal Web As WebSession, ByVal Field As String, ByVal FileName As String, ByVal Content As String, ByVal Button As String)
            Dim boundary As String = "----scan" & Guid.NewGuid().ToString("N")
            Dim body As New StringBuilder
            Dim fields As New Dictionary(Of String, String)(Web.Fields)
            fields(Button) = Web.Find(Button).GetAttributeValue("value", "")
            For Each pair As KeyValuePair(Of String, String) In fields
                body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & pair.Key & """" & vbCrLf & vbCrLf & pair.Value & vbCrLf)
            Next
            body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & Field & """; filename=""" & FileName & """" & vbCrLf)
            body.Append("Content-Type: text/plain" & vbCrLf & vbCrLf & Content & vbCrLf & "--" & boundary & "--" & vbCrLf)
            Dim data() As Byte = Encoding.UTF8.GetBytes(body.ToString())
            Dim req As HttpWebRequest = CType(WebRequest.Create(Web.Url), HttpWebRequest)
            req.CookieContainer = Web.Cookies
            req.Method = "POST"
            req.ContentType = "multipart/form-data; boundary=" & boundary
            req.ContentLength = data.Length
            Using s As Stream = req.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse), r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                Web.Html = r.ReadToEnd()
            End Using
            Web.Doc = New HtmlDocument
            Web.Doc.LoadHtml(Web.Html)
            Web.Fields = New Dictionary(Of String, String)
            For Each node As HtmlNode In Web.Doc.DocumentNode.SelectNodes("//input[@type='hidden' or @checked]")
                Web.Fields(node.GetAttributeValue("name", "")) = HttpUtility.HtmlDecode(node.GetAttributeValue("value", ""))
            Next
        End Sub

        ''' <summary>A scan file of one computer, as ImportFile.aspx parses it.</summary>
        Private Function ScanFile(ByVal Name As String, ByVal SerialNo As String, ByVal Memory As String) As String
            Return String.Join(vbCrLf, New String() {
                "[COMPUTER]", "computername=" & Name, "assetno=A-77", "machinetype=server", "user=VM\tester", "make=Acme", "model=Box 9",
                "serialno=" & SerialNo, "ram=" & Memory, "ip=10.9.8.7", "os=Windows XP", "osversion=5.1", "build=2600",
                "servicepack=Service Pack 2", "language=zh-CN", "biosversion=A01", "biosdate=2004-05-06",
                "[CPU]", "Intel Pentium 4", "Intel Pentium 4",
                "[NIC]", """Intel PRO/100"",""00-11-22-33-44-55""",
                "[DRIVES]", """C"",""Fixed"",""40 GB"",""10 GB""",
                "[PERIPHERALS]", Tag & "Cat=""" & Tag & "Brand"",""" & Tag & " Printer"",""P-1""",
                "[SOFTWARE]", """" & Tag & " Office"",""11.0"""})
        End Function

        <Test()> Public Sub AnImportWhoseSerialNumberDiffersIsMergedIntoTheOriginalWhenTheUserChoosesSo()
            Dim name As String = Tag & "-A"
            Dim web As WebSession = WebSession.LogIn()
            web.GetPage("ImportFile.aspx")
            Upload(web, "txtFile", "a.txt", ScanFile(name, Tag & "-SN1", "1024 MB"), "cmdImport")
            Dim original As Integer = ComputerID(name)

            web.GetPage("ImportFile.aspx")
            Upload(web, "txtFile", "b.txt", ScanFile(name, Tag & "-SN2", "2048 MB"), "cmdImport")
            Assert.AreEqual("导入的计算机名称及序号与本来的计算机记录产生冲突。", web.Text("lblErrorMsg"))
            Assert.AreEqual(Tag & "-SN1", web.Text("lblOrgSerialNo"))
            Assert.AreEqual(Tag & "-SN2", web.Text("lblNewSerialNo"))
            Assert.AreNotEqual(0, ComputerID(name & "-" & Tag & "-SN2"), "kept under a new name until the user decides")

            web.Check("rdoChoice_1", True)
            web.Click("cmdProcess")
            Assert.AreEqual("计算机纪录 '" & name & "' 修改成功", web.Text("lblErrorMsg"))
            Assert.AreEqual(0, ComputerID(name & "-" & Tag & "-SN2"))
            Dim row As DataRow = SiteDb.Query("SELECT * FROM Computers WHERE ComputerID = @p0", original).Rows(0)
            Assert.AreEqual(name, row("ComputerName"))
            Assert.AreEqual("2048 MB", row("Memory"))
        End Sub

        <Test()> Public Sub TheScannerPagesShowTheSitesOwnAddresses()
            Dim web As WebSession = WebSession.LogIn()
            Dim site As String = "http://localhost:" & SitePort() & "/cam/scanner/"
            web.GetPage("scanner/HTABuilder.aspx")
            Dim hta As String = web.Text("txtResult")
            For Each url As String In New String() {site & "j.js", site & "process.aspx", site & "CAM.CAB#version=1,1,0,0"}
                StringAssert.Contains("'" & url & "'", hta)
            Next

            web.GetPage("scanner/schedule.aspx?ComputerName=" & Tag)
            Assert.AreEqual(200, web.Status)
            Assert.AreEqual(Tag, web.Text("lblComputerName"))
            Assert.AreEqual("localhost:" & SitePort() & "/cam", web.Text("lblServer") & ":" & web.Text("lblPort") & "/" & web.Text("lblApp"))

            web.GetPage("scanner/scan.aspx?ComputerName=" & Tag)
            Assert.AreEqual(Tag, web.Text("lblComputer"))
            Assert.AreEqual("process.aspx", web.Doc.DocumentNode.SelectSingleNode("//form[@name='frm']").GetAttributeValue("action", ""))
            Assert.IsNotNull(web.Doc.DocumentNode.SelectSingleNode("//form[@name='frm']/input[@name='CloseFlag']"), "a manual scan keeps its result open")
        End Sub
    End Class
    ''' <summary>
    ''' The client service's scheduled scan: ValdeNorClient.exe copied to a folder of its own with an
    ''' init.config whose scan time is the current minute, started under mono-service as the README starts it.
    ''' </summary>
    <TestFixture()> _
    Public Class ServiceScanTests
        <Test()> Public Sub OnItsFirstStartTheServiceImportsInitConfigAndScansOnceInTheScheduledMinute()
            Dim folder As String = Path.Combine(Path.GetTempPath(), "valdenor-svcscan-" & Guid.NewGuid().ToString("N").Substring(0, 8))
            Directory.CreateDirectory(folder & "/eventlog")
            File.Copy(Path.Combine(TestContext.CurrentContext.TestDirectory, "ValdeNorClient.exe"), folder & "/ValdeNorClient.exe")
            Dim soft As RegistryKey = Registry.LocalMachine.CreateSubKey("Software")
            soft.DeleteSubKeyTree("IT Walker", False)
            soft.Close()
            ScanTests.RemoveComputer(Environment.MachineName)
            ' The start and the scan fall in one minute, after its timer check at second 1.
            If Date.Now.Second > 40 Then Threading.Thread.Sleep((63 - Date.Now.Second) * 1000)
            If Date.Now.Second < 3 Then Threading.Thread.Sleep(3000)
            Dim minute As String = Date.Now.ToString("HH:mm")
            File.WriteAllText(folder & "/init.config", "SERVER=localhost" & vbLf & "PORT=" & ScanTests.SitePort() & vbLf & "APPNAME=cam" & vbLf & "SERVERTYPE=-4" & vbLf &
                              "FREQUENCY=-1" & vbLf & "TIME1=" & minute & vbLf & "TIME1ENABLED=True" & vbLf & "TIME2=" & minute & vbLf & "TIME2ENABLED=True" & vbLf)

            Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & folder & "/lock -d:" & folder & " " & folder & "/ValdeNorClient.exe")
            info.UseShellExecute = False
            info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & folder & "/eventlog"
            Dim svc As Process = Process.Start(info)
            Dim entries As String = ""
            Try
                Dim until As Date = Date.Now.AddSeconds(50)
                Do
                    Threading.Thread.Sleep(500)
                    entries = ""
                    For Each f As String In Directory.GetFiles(folder & "/eventlog", "*.log", SearchOption.AllDirectories)
                        entries &= File.ReadAllText(f) & vbLf
                    Next
                Loop Until entries.Contains("finished to scan") OrElse Date.Now > until
            Finally
                svc.Kill()
                svc.WaitForExit()
            End Try

            Try
                Assert.AreEqual("localhost", SchedulerTests.RegValue("101"), "init.config imported")
                Assert.AreEqual(minute, SchedulerTests.RegValue("11"))
                Assert.AreEqual(1, Split(entries, "ValdeNor Scanning Task started.").Length - 1, entries)
                StringAssert.Contains("ValdeNor Scanning Task completed.", entries)
                StringAssert.DoesNotContain("Initial Configuration not found", entries)
                Assert.AreEqual(1, ScanTests.Count("SELECT COUNT(*) FROM ScanLog WHERE ComputerName = @p0", Environment.MachineName))
                Assert.AreNotEqual(0, ScanTests.ComputerID(Environment.MachineName))
            Finally
                ScanTests.RemoveComputer(Environment.MachineName)
                Directory.Delete(folder, True)
            End Try
        End Sub
    End Class
End Namespace
