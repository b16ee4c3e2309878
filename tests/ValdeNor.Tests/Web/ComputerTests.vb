Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports HtmlAgilityPack

Namespace Web
    ''' <summary>
    ''' The computer pages (Computer/*.aspx, ComputerPeripheral.aspx) used as an administrator uses them.
    ''' Each test makes its own computers (named with a prefix of its own) through the edit page or the
    ''' scan-file import and deletes them again: the trial licence allows ten computers in all.
    ''' </summary>
    <TestFixture()> _
    Public Class ComputerTests
        Private s As WebSession
        Private prefix As String

        <SetUp()> Public Sub LogIn()
            s = WebSession.LogIn()
            prefix = "CT" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper & "-"
        End Sub

        ''' <summary>Deletes what the test made, through the list pages: its computers, then its statuses and the
        ''' peripherals and programs its imports and scans added to the catalogue.</summary>
        <TearDown()> Public Sub RemoveComputers()
            Dim page As WebSession = WebSession.LogIn()
            DeleteTicked(page, "Computer/search.aspx?name=" & prefix)
            DeleteTicked(page, "Computer/status.aspx")
            DeleteTicked(page, "Peripherals/Search.aspx?name=" & prefix)
            DeleteTicked(page, "Software/Search.aspx?name=" & prefix)
        End Sub

        ''' <summary>Ticks every row of a list page's grid that shows this test's prefix and presses its delete.</summary>
        Private Sub DeleteTicked(ByVal page As WebSession, ByVal Path As String)
            page.GetPage(Path)
            Dim boxes As HtmlNodeCollection = page.Doc.DocumentNode.SelectNodes("//table[@id='dgItems']//tr[contains(., '" & prefix & "')]//input[@type='checkbox']")
            If boxes Is Nothing Then Return
            For Each box As HtmlNode In boxes
                page.Fields(box.GetAttributeValue("name", "")) = "on"
            Next
            page.PostBack("cmdDelete")
        End Sub

        ' --- helpers ---

        ''' <summary>The list of computers whose name holds Name: id to name, read from the rows' hidden inputs.</summary>
        Private Shared Function Ids(ByVal page As WebSession, ByVal Name As String, Optional ByVal Load As Boolean = True) As Dictionary(Of String, String)
            If Load Then page.GetPage("Computer/search.aspx?name=" & HttpUtility.UrlEncode(Name))
            Dim found As New Dictionary(Of String, String)
            For Each n As HtmlNode In If(page.Doc.DocumentNode.SelectNodes("//table[@id='dgItems']//input[@type='hidden']"), New HtmlNodeCollection(Nothing))
                found(n.GetAttributeValue("value", "")) = HttpUtility.HtmlDecode(n.GetAttributeValue("title", ""))
            Next
            Return found
        End Function

        Private Function IdOf(ByVal Name As String) As String
            For Each pair As KeyValuePair(Of String, String) In Ids(s, Name)
                If pair.Value = Name Then Return pair.Key
            Next
            Return Nothing
        End Function

        ''' <summary>The name of the check box in the grid row that shows Text (a cell text or a row's hidden id).</summary>
        Private Shared Function TickBox(ByVal page As WebSession, ByVal Grid As String, ByVal Text As String) As String
            Dim rows As HtmlNodeCollection = page.Doc.DocumentNode.SelectNodes("//table[@id='" & Grid & "']//tr[.//input[@type='hidden' and @value='" & Text & "']]")
            If rows Is Nothing Then rows = page.Doc.DocumentNode.SelectNodes("//table[@id='" & Grid & "']//tr[contains(., '" & Text & "')]")
            For Each tr As HtmlNode In If(rows, New HtmlNodeCollection(Nothing))
                Dim box As HtmlNode = tr.SelectSingleNode(".//input[@type='checkbox']")
                If box IsNot Nothing Then Return box.GetAttributeValue("name", "")
            Next
            Throw New ArgumentException("no row " & Text & " in " & Grid)
        End Function

        ''' <summary>The edit page's save. The page numbers its scan-log rows as MAX + 1, row by row: a test run of
        ''' another area writing the log at the same moment can take a number first ("duplicate key"); the
        ''' user then saves again.</summary>
        Private Sub Save()
            For attempt As Integer = 1 To 6
                s.Click("cmdSave")
                If Not s.Text("lblErrorMsg").Contains("duplicate key") Then Exit For
                Threading.Thread.Sleep(New Random().Next(200, 1000))
            Next
        End Sub

        ''' <summary>Adds a computer through the edit page (the list's "新增计算机"); returns its id.</summary>
        Private Function AddComputer(ByVal Name As String, Optional ByVal Dept As String = "", Optional ByVal Type As String = "") As String
            s.GetPage("Computer/edit.aspx")
            s.SetField("txtComputerName", Name)
            If Dept <> "" Then s.SelectText("cboDeptID", Dept)
            If Type <> "" Then s.SelectText("cboTypeID", Type)
            Save()
            Assert.IsTrue(s.Fields.ContainsKey("chkClose"), "saved: " & s.Text("lblErrorMsg"))
            Return IdOf(Name)
        End Function

        ''' <summary>Imports a scan file (the menu's "导入扫瞄档案") for a computer with two CPUs, drives C and D,
        ''' a printer and two programs; returns its id.</summary>
        Private Function ImportComputer(ByVal Name As String) As String
            Dim file As String = "[COMPUTER]" & vbCrLf & "computername=" & Name & vbCrLf & "serialno=SN-" & Name & vbCrLf &
                "machinetype=workstation" & vbCrLf & "site=总部" & vbCrLf & "department=信息科技部" & vbCrLf & "user=tester" & vbCrLf &
                "make=Dell" & vbCrLf & "model=OptiPlex" & vbCrLf & "ram=8192 MB" & vbCrLf & "ip=10.9.9.9" & vbCrLf & "os=Windows 10" & vbCrLf &
                "language=Chinese" & vbCrLf & "biosversion=A01" & vbCrLf & "biosdate=2020-01-02" & vbCrLf &
                "[NIC]" & vbCrLf & """Intel Ethernet"",""00:11:22:33:44:55""" & vbCrLf &
                "[CPU]" & vbCrLf & "CPU-A " & Name & vbCrLf & "CPU-B " & Name & vbCrLf &
                "[DRIVES]" & vbCrLf & """C"",""Local Disk"",""100 GB"",""50 GB""" & vbCrLf & """D"",""Local Disk"",""200 GB"",""150 GB""" & vbCrLf &
                "[PERIPHERALS]" & vbCrLf & "激光打印机=""HP"",""Printer " & Name & """,""PSN""" & vbCrLf &
                "[SOFTWARE]" & vbCrLf & """Office " & Name & """,""1.0""" & vbCrLf & """Viewer " & Name & """,""2.0""" & vbCrLf
            s.GetPage("ImportFile.aspx")
            Dim boundary As String = "----ct" & Guid.NewGuid().ToString("N")
            Dim body As New StringBuilder
            For Each pair As KeyValuePair(Of String, String) In s.Fields
                body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & pair.Key & """" & vbCrLf & vbCrLf & pair.Value & vbCrLf)
            Next
            body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""cmdImport""" & vbCrLf & vbCrLf & "导入" & vbCrLf)
            body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""txtFile""; filename=""scan.txt""" & vbCrLf &
                        "Content-Type: text/plain" & vbCrLf & vbCrLf & file & vbCrLf & "--" & boundary & "--" & vbCrLf)
            Dim req As HttpWebRequest = CType(WebRequest.Create(WebSession.BaseUrl & "ImportFile.aspx"), HttpWebRequest)
            req.CookieContainer = s.Cookies
            req.Method = "POST"
            req.ContentType = "multipart/form-data; boundary=" & boundary
            Dim data() As Byte = Encoding.UTF8.GetBytes(body.ToString())
            Using st As Stream = req.GetRequestStream()
                st.Write(data, 0, data.Length)
            End Using
            Using resp As WebResponse = req.GetResponse(), r As New StreamReader(resp.GetResponseStream())
                StringAssert.Contains("导入成功", r.ReadToEnd())
            End Using
            Return IdOf(Name)
        End Function

        ''' <summary>Posts a scan of a computer to the scanner page as the Agent does.</summary>
        Private Sub Scan(ByVal Name As String)
            Dim form As New Dictionary(Of String, String) From {
                {"ComputerName", Name}, {"SerialNo", ""}, {"ProductSuite", ""}, {"BIOSVersion", ""}, {"MachineType", "1"},
                {"Processor", "CPU"}, {"Drive", "C"}, {"DriveType", "Fixed"}, {"DriveSpace", "10 MB "}, {"EmptySpace", "5 MB "},
                {"App", "Tool " & Name}, {"AppVersion", "1 "}}
            Dim agent As New WebSession
            agent.PostForm("scanner/process.aspx", form)
            Assert.AreEqual(Name, agent.Text("lblComputerName"))
        End Sub

        ''' <summary>The list reloaded as its search button (or a filter popup) does, after Filters are set.</summary>
        Private Function Find(ByVal ParamArray Filters() As String) As List(Of String)
            s.GetPage("Computer/search.aspx")
            For i As Integer = 0 To Filters.Length - 1 Step 2
                s.SetField(Filters(i), Filters(i + 1))
            Next
            s.Check("chkReload", True)
            s.Click("cmdGo")
            Return New List(Of String)(Ids(s, "", False).Values)
        End Function

        Private Function Detail(ByVal Id As String) As String
            s.GetPage("Computer/computers.aspx?ComputerID=" & Id)
            Return s.PageText()
        End Function

        ' --- jobs ---

        <Test()> Public Sub FindComputersByNameAndEachFilterOfTheList()
            AddComputer(prefix & "A", "账务部", "服务器")
            Scan(prefix & "B")
            CollectionAssert.AreEquivalent(New String() {prefix & "A", prefix & "B"}, Find("txtComputerName", prefix))
            ' The filters AdvanceSearch writes into the list: department, site (-1 none), type, status, user.
            s.GetPage("Computer/AdvanceSearch.aspx")
            Dim dept As String = s.Find("cboDeptID").SelectSingleNode(".//option[text()='账务部']").GetAttributeValue("value", "")
            CollectionAssert.AreEqual(New String() {prefix & "A"}, Find("txtComputerName", prefix, "txtDeptID", dept))
            CollectionAssert.AreEqual(New String() {prefix & "A"}, Find("txtComputerName", prefix, "txtTypeID", "2"))
            CollectionAssert.AreEqual(New String() {prefix & "B"}, Find("txtComputerName", prefix, "txtTypeID", "1", "txtStatusID", "1"))
            CollectionAssert.Contains(Find("txtComputerName", prefix, "txtSiteID", "-1"), prefix & "A")
            Assert.AreEqual(0, Find("txtComputerName", prefix, "txtStatusID", "2").Count)
            Assert.AreEqual(0, Find("txtComputerName", prefix, "txtUserName", "nobody").Count)
            ' The reports' links: query-string filters, and "never scanned".
            s.GetPage("Computer/search.aspx?name=" & prefix & "&DeptID=" & dept & "&StatusID=1&TypeID=2&LastScan=5")
            CollectionAssert.AreEqual(New String() {prefix & "A"}, Ids(s, "", False).Values)
            StringAssert.Contains("发现 1个纪录", s.PageText())
            s.GetPage("Computer/search.aspx?name=" & prefix & "&LastScan=5")
            CollectionAssert.AreEqual(New String() {prefix & "A"}, Ids(s, "", False).Values, "B was scanned")
            Ids(s, prefix)
            Assert.AreEqual(Date.Today.ToString("yyyy-MM-dd"), Row("dgItems", prefix & "B")(11).Substring(0, 10), "its last scan (cell 11: the id column is hidden)")
        End Sub

        ''' <summary>Follows a link of a grid (sort header, pager, select button) by its text.</summary>
        Private Sub FollowLink(ByVal Grid As String, ByVal Text As String)
            Dim a As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//table[@id='" & Grid & "']//a[normalize-space(.)='" & Text & "']")
            Dim href As String = HttpUtility.HtmlDecode(a.GetAttributeValue("href", ""))
            s.PostBack(href.Split("'"c)(1), href.Split("'"c)(3))
        End Sub

        <Test()> Public Sub SortAndPageTheList()
            For i As Integer = 1 To 6
                AddComputer(prefix & i)
            Next
            s.GetPage("Computer/search.aspx?name=" & prefix)
            s.SelectText("cboPageSize", "5")
            s.PostBack("cboPageSize")
            CollectionAssert.AreEqual(New String() {prefix & 1, prefix & 2, prefix & 3, prefix & 4, prefix & 5}, Ids(s, "", False).Values)
            FollowLink("dgItems", "2")
            CollectionAssert.AreEqual(New String() {prefix & 6}, Ids(s, "", False).Values)
            FollowLink("dgItems", "1")
            FollowLink("dgItems", "计算机名称")
            CollectionAssert.AreEqual(New String() {prefix & 6, prefix & 5, prefix & 4, prefix & 3, prefix & 2}, Ids(s, "", False).Values, "the list's own order reversed")
            FollowLink("dgItems", "类型")
            Assert.AreEqual(5, Ids(s, "", False).Count)
        End Sub

        <Test()> Public Sub BulkEditWritesPurchaseAndMaintenanceDetailsOfTheTickedComputers()
            Dim a As String = AddComputer(prefix & "A"), b As String = AddComputer(prefix & "B"), c As String = AddComputer(prefix & "C")
            ' What BulkEdit's script writes into the list before it submits it.
            Ids(s, prefix)
            s.Check(TickBox(s, "dgItems", a), True)
            s.Check(TickBox(s, "dgItems", b), True)
            s.SetField("txtUpdateWhat", "0")
            s.SetField("txtVendor4Update", prefix & "vendor")
            s.SetField("txtPODate4Update", "2024-03-01")
            s.SetField("txtPO4Update", prefix & "po")
            s.SetField("txtInvoiceNo4Update", prefix & "inv")
            s.Check("chkUpdate", True)
            s.PostBack("")
            StringAssert.Contains("计算机记录已修改", s.Text("lblErrorMsg"))
            Ids(s, prefix)
            s.Check(TickBox(s, "dgItems", a), True)
            s.Check(TickBox(s, "dgItems", b), True)
            s.SetField("txtUpdateWhat", "3")
            s.SetField("txtMAVendor4Update", "1")
            s.SetField("txtMAStartDate4Update", "2024-04-01")
            s.SetField("txtMAExpiryDate4Update", "2031-05-06")
            s.SetField("txtMANo4Update", prefix & "ma")
            s.Check("chkUpdate", True)
            s.PostBack("")
            For Each id As String In New String() {a, b}
                Detail(id)
                Assert.AreEqual(prefix & "vendor", s.Text("lblVendor"))
                Assert.AreEqual(prefix & "po", s.Text("lblPONo"))
                Assert.AreEqual(prefix & "inv", s.Text("lblInvoiceNo"))
                StringAssert.Contains("2024", s.Text("lblPurchaseDate"))
                Assert.AreEqual("Sample Vendor", s.Text("lblMAVendor"))
                StringAssert.Contains("2031", s.Text("lblMAExpiry"))
                Assert.AreEqual(prefix & "ma", s.Text("lblMANo"))
            Next
            Detail(c)
            Assert.AreEqual("", s.Text("lblVendor") & s.Text("lblMANo"), "an unticked computer keeps its details")
            ' The list's advanced filters find them by these details.
            CollectionAssert.AreEquivalent(New String() {prefix & "A", prefix & "B"}, Find("txtComputerName", prefix, "txtMANo", prefix & "ma"))
            CollectionAssert.AreEquivalent(New String() {prefix & "A", prefix & "B"}, Find("txtComputerName", prefix, "txtInvoiceNo", prefix & "inv", "txtMAExpiryDate", "2031-12-31"))
            Assert.AreEqual(0, Find("txtComputerName", prefix, "txtMAExpiryDate", "2030-01-01").Count)
        End Sub

        <Test()> Public Sub DeleteComputersFromTheListAndFromTheirPage()
            Dim a As String = AddComputer(prefix & "A"), b As String = AddComputer(prefix & "B")
            AddComputer(prefix & "C")
            Ids(s, prefix)
            s.Check(TickBox(s, "dgItems", a), True)
            s.PostBack("cmdDelete")
            CollectionAssert.AreEquivalent(New String() {prefix & "B", prefix & "C"}, Ids(s, "", False).Values)
            Detail(b)
            s.Click("cmdDeleteComputer")
            StringAssert.Contains("请输入计算机名称", s.PageText())
            CollectionAssert.AreEqual(New String() {prefix & "C"}, Ids(s, prefix).Values)
        End Sub

        <Test()> Public Sub AddAComputerThenEditIt()
            s.GetPage("Computer/edit.aspx")
            s.SetField("txtComputerName", prefix & "A")
            s.SelectText("cboDeptID", "人事部")
            s.SetField("txtUserName", "alice")
            s.SetField("txtIP", "10.1.2.3 10.1.2.4")
            s.SetField("txtPurchaseDate", "2023-07-08")
            s.SetField("txtRemark", "first")
            Save()
            Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
            Dim id As String = IdOf(prefix & "A")
            s.GetPage("Computer/edit.aspx?ComputerID=" & id)
            Assert.AreEqual("alice", s.Fields("txtUserName"))
            Assert.AreEqual("2023-07-08", s.Fields("txtPurchaseDate"))
            s.SetField("txtUserName", "bob")
            s.SelectText("cboStatus", "使用中")
            Save()
            Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
            ' The fields left empty are no change in the computer's log.
            CollectionAssert.AreEquivalent(New String() {"最后登入者变更: bob", "状态变更: 使用中"}, ScanTests.LastScanItems(prefix & "A"))
            Detail(id)
            Assert.AreEqual("bob", s.Text("lblUserName"))
            Assert.AreEqual("使用中", s.Text("lblStatus"))
            Assert.AreEqual("人事部", s.Text("lblDeptName"))
            Assert.AreEqual("10.1.2.310.1.2.4", s.Text("lblIP"))
        End Sub

        <Test()> Public Sub TheComputersPageReloadedAfterAnEditNoLongerShowsTheFieldsTheEditCleared()
            Dim boxes As String() = {"txtOwner", "txtMAExpiry", "txtMANo", "txtRemark"}
            s.GetPage("Computer/edit.aspx")
            s.SetField("txtComputerName", prefix & "A")
            For Each box As String In boxes
                s.SetField(box, If(box = "txtMAExpiry", "2031-01-31", "x" & box))
            Next
            Save()
            Dim id As String = IdOf(prefix & "A")
            Dim page As WebSession = WebSession.LogIn()
            page.GetPage("Computer/computers.aspx?ComputerID=" & id)
            Assert.AreEqual("xtxtMANo", page.Text("lblMANo"))
            s.GetPage("Computer/edit.aspx?ComputerID=" & id)
            For Each box As String In boxes
                s.SetField(box, "")
            Next
            Save()
            ' A disk recorded after the page was shown, as a scan records one, is listed after the reload.
            SiteDb.Execute("INSERT INTO Disks (DiskID, ComputerID, DeviceID, Model, Interface, Capacity) " &
                           "SELECT ISNULL(MAX(DiskID), 0) + 1, @p0, 'sdz', @p1, 'SCSI', 1000000 FROM Disks", CInt(id), "Disk " & prefix)
            ' The edit popup reloads its opener as popupDone does: chkReload ticked, the form posted.
            page.Check("chkReload", True)
            page.PostBack("")
            For Each label As String In New String() {"lblOwner", "lblMAExpiry", "lblMANo", "lblRemark"}
                Assert.AreEqual("", page.Text(label), label)
            Next
            StringAssert.Contains("Disk " & prefix, page.PageText())
        End Sub

        <Test()> Public Sub ANameInUseIsRefused()
            AddComputer(prefix & "A")
            Dim b As String = AddComputer(prefix & "B")
            s.GetPage("Computer/edit.aspx")
            s.SetField("txtComputerName", prefix & "A")
            s.Click("cmdSave")
            Assert.IsFalse(s.Fields.ContainsKey("chkClose"))
            StringAssert.Contains("计算机名称已经存在", s.Text("lblErrorMsg"))
            s.GetPage("Computer/edit.aspx?ComputerID=" & b)
            s.SetField("txtComputerName", prefix & "A")
            s.Click("cmdSave")
            StringAssert.Contains("计算机名称已经存在", s.Text("lblErrorMsg"))
            Assert.AreEqual(2, Ids(s, prefix).Count)
        End Sub

        <Test()> Public Sub PastTheTenTrialSeatsANewComputerIsRefused()
            ' Adds computers until the licence refuses one (other areas' tests add and remove computers meanwhile).
            Dim refused As Boolean
            For i As Integer = 1 To 11
                s.GetPage("Computer/edit.aspx")
                s.SetField("txtComputerName", prefix & i)
                Save()
                refused = s.Text("lblErrorMsg").Contains("计算机数量超过已购买用戶证数量")
                If refused Then
                    Assert.IsFalse(s.Fields.ContainsKey("chkClose"))
                    Assert.IsNull(IdOf(prefix & i))
                    Assert.GreaterOrEqual(Ids(s, "").Count, 10)
                    Exit For
                End If
                Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
            Next
            Assert.IsTrue(refused)
        End Sub

        <Test()> Public Sub OpenAComputerByNameAndItsPopupDetail()
            Dim id As String = ImportComputer(prefix & "A")
            s.GetPage("Computer/computers.aspx")
            s.SetField("txtFind", prefix & "A")
            s.PostBack("cmdFind")
            StringAssert.EndsWith("computers.aspx?ComputerID=" & id, s.Url)
            Assert.AreEqual(prefix & "A", s.Text("lblComputerName"))
            Assert.AreEqual("信息科技部", s.Text("lblDeptName"))
            Assert.AreEqual("Dell OptiPlex", s.Text("lblMakeModel"))
            StringAssert.Contains("CPU-B " & prefix & "A", s.Text("dlCPUs"))
            s.GetPage("Computer/read.aspx?ComputerID=" & id)
            Assert.AreEqual(prefix & "A", s.Text("lblComputerName"))
            Assert.AreEqual(2, s.Rows("dgDrives").Count - 1)
            StringAssert.Contains("Printer " & prefix & "A", s.Text("dgPeripherals"))
            StringAssert.Contains("Office " & prefix & "A", s.Text("dgSoftware"))
            s.GetPage("Computer/computers.aspx")
            s.SetField("txtFind", prefix & "none")
            s.PostBack("cmdFind")
            StringAssert.Contains("计算机名称不存在", s.Text("lblErrorMsg"))
        End Sub

        <Test()> Public Sub AuthoriseForbidAndRemoveSoftware()
            Dim id As String = ImportComputer(prefix & "A")
            Detail(id)
            s.Check(TickBox(s, "dgSoftware", "Office " & prefix), True)
            s.Click("cmdAuthorize")
            Assert.AreEqual("yes", Row("dgSoftware", "Office " & prefix)(4))
            Assert.AreNotEqual("yes", Row("dgSoftware", "Viewer " & prefix)(4))
            s.Check(TickBox(s, "dgSoftware", "Office " & prefix), True)
            s.Click("cmdDeauthorize")
            Assert.AreNotEqual("yes", Row("dgSoftware", "Office " & prefix)(4))
            s.Check(TickBox(s, "dgSoftware", "Viewer " & prefix), True)
            s.Click("cmdRemoveSoftware")
            StringAssert.DoesNotContain("Viewer " & prefix, s.Text("dgSoftware"))
            StringAssert.Contains("Office " & prefix, s.Text("dgSoftware"))
        End Sub

        Private Function Row(ByVal Grid As String, ByVal Text As String) As String()
            For Each cells As String() In s.Rows(Grid)
                If String.Join("|", cells).Contains(Text) Then Return cells
            Next
            Return Nothing
        End Function

        <Test()> Public Sub DeleteADriveACpuAndAPeripheral()
            Dim id As String = ImportComputer(prefix & "A")
            Detail(id)
            s.Check(TickBox(s, "dgDrives", "200 GB"), True)
            s.Click("cmdDeleteDrives")
            Assert.AreEqual(2, s.Rows("dgDrives").Count, "header and drive C")
            Assert.AreEqual("C", s.Rows("dgDrives")(1)(1))
            s.Check(TickBox(s, "dgPeripherals", "Printer " & prefix), True)
            s.Click("cmdDeletePeripherals")
            Assert.AreEqual(1, s.Rows("dgPeripherals").Count)
            s.GetPage("Computer/read.aspx?ComputerID=" & id)
            Dim cpu As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//table[@id='dlCPUs']//tr[contains(., 'CPU-B')]//input[@type='image']")
            s.Click(cpu.GetAttributeValue("name", ""))
            StringAssert.DoesNotContain("CPU-B", s.Text("dlCPUs"))
            StringAssert.Contains("CPU-A", s.Text("dlCPUs"))
        End Sub

        <Test()> Public Sub MoveAPeripheralToAnotherComputer()
            Dim a As String = ImportComputer(prefix & "A"), b As String = AddComputer(prefix & "B")
            s.GetPage("Computer/read.aspx?ComputerID=" & a)
            s.SelectText("cboComputers", prefix & "B")
            s.Check(TickBox(s, "dgPeripherals", "Printer " & prefix), True)
            s.PostBack("cmdMoveAccessory")
            Assert.AreEqual(1, s.Rows("dgPeripherals").Count)
            Detail(b)
            StringAssert.Contains("Printer " & prefix & "A", s.Text("dgPeripherals"))
        End Sub

        <Test()> Public Sub PrintAComputersSheet()
            Dim id As String = ImportComputer(prefix & "A")
            s.GetPage("Computer/PrintTemplate.aspx?ComputerID=" & id)
            Assert.AreEqual(prefix & "A", s.Text("lblComputerName"))
            Assert.AreEqual("SN-" & prefix & "A", s.Text("lblSerialNo"))
            StringAssert.Contains("CPU-A", s.Text("dlCPUs"))
            StringAssert.Contains("Printer " & prefix, s.Text("dgPeripherals"))
            StringAssert.Contains("Viewer " & prefix, s.Text("dgSoftware"))
        End Sub

        <Test()> Public Sub AddAPeripheralToComputersAndEditIt()
            ImportComputer(prefix & "A")
            Dim b As String = AddComputer(prefix & "B"), c As String = AddComputer(prefix & "C")
            s.GetPage("ComputerPeripheral.aspx?ComputerID=" & b & "," & c)
            s.SelectText("cboPeripherals", "HP Printer " & prefix & "A 激光打印机")
            s.SetField("txtSerialNo", "sn1")
            s.SetField("txtPurchaseDate", "2024-02-03")
            s.SelectText("cboMAVendor", "Sample Vendor")
            s.Click("cmdSave")
            Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
            Detail(c)
            Assert.AreEqual("SN1", Row("dgPeripherals", "Printer " & prefix)(2))
            Detail(b)
            Assert.AreEqual("Sample Vendor", Row("dgPeripherals", "Printer " & prefix)(8))
            ' The peripheral's link opens it for editing.
            Dim href As String = s.Doc.DocumentNode.SelectSingleNode("//table[@id='dgPeripherals']//a[contains(@href, 'compEditPeripheral')]").GetAttributeValue("href", "")
            Dim cpid As String = href.Split("("c)(1).TrimEnd(")"c)
            s.GetPage("ComputerPeripheral.aspx?ComputerPeripheralID=" & cpid & "&ComputerID=" & b)
            Assert.AreEqual("SN1", s.Fields("txtSerialNo"))
            s.SetField("txtSerialNo", "sn2")
            s.SetField("txtInvoiceNo", prefix & "inv")
            s.Click("cmdSave")
            Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
            Detail(b)
            Assert.AreEqual("SN2", Row("dgPeripherals", "Printer " & prefix)(2))
            Assert.AreEqual(prefix & "inv", Row("dgPeripherals", "Printer " & prefix)(6))
            Detail(c)
            Assert.AreEqual("SN1", Row("dgPeripherals", "Printer " & prefix)(2))
        End Sub

        <Test()> Public Sub ReadAComputersScanLogByDateAndSearchAllLogs()
            ImportComputer(prefix & "A")
            s.GetPage("Computer/log.aspx")
            s.SelectText("cboName", prefix & "A")
            s.Click("cmdFind")
            Dim today As String = Date.Today.ToString("yyyy-MM-dd")
            Assert.AreEqual(today, s.Rows("dgLog")(1)(0))
            Assert.AreEqual(1, s.Rows("dgItems").Count, "no entry chosen yet")
            FollowLink("dgLog", today)
            StringAssert.Contains(prefix & "A", s.Text("dgItems"))
            s.GetPage("Computer/FindLog.aspx?s=" & HttpUtility.UrlEncode("SN-" & prefix & "A"))
            Assert.Greater(CInt(s.Text("lblRowCount")), 0)
            Assert.AreEqual(prefix & "A", s.Rows("dgItems")(1)(0))
            s.GetPage("Computer/FindLog.aspx?s=" & prefix & "none")
            Assert.AreEqual("0", s.Text("lblRowCount"))
        End Sub

        <Test()> Public Sub ListAddEditAndDeleteComputerStatuses()
            s.GetPage("Computer/status_edit.aspx")
            s.SetField("txtName", prefix & "status")
            s.Click("cmdSave")
            Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
            s.GetPage("Computer/status.aspx")
            Dim href As String = s.Doc.DocumentNode.SelectSingleNode("//table[@id='dgItems']//a[text()='" & prefix & "status']").GetAttributeValue("href", "")
            Dim id As String = href.Split("="c)(1).Split("'"c)(0)
            s.GetPage("Computer/status_edit.aspx?StatusID=" & id)
            Assert.AreEqual(prefix & "status", s.Fields("txtName"))
            s.SetField("txtName", prefix & "renamed")
            s.Click("cmdSave")
            Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
            s.GetPage("Computer/status.aspx")
            Assert.IsNotNull(Row("dgItems", prefix & "renamed"))
            s.Check(TickBox(s, "dgItems", prefix & "renamed"), True)
            s.PostBack("cmdDelete")
            Assert.IsNull(Row("dgItems", prefix & "renamed"))
            Assert.IsNotNull(Row("dgItems", "使用中"))
        End Sub

        <Test()> Public Sub AStatusNameInUseOrAStatusWithComputersIsRefused()
            s.GetPage("Computer/status_edit.aspx")
            s.SetField("txtName", "使用中")
            s.Click("cmdSave")
            StringAssert.Contains("状态名称經已存在", s.Text("lblErrorMsg"))
            s.SetField("txtName", prefix & "S")
            s.Click("cmdSave")
            s.GetPage("Computer/edit.aspx")
            s.SetField("txtComputerName", prefix & "A")
            s.SelectText("cboStatus", prefix & "S")
            Save()
            s.GetPage("Computer/status.aspx")
            Assert.AreEqual("1", Row("dgItems", prefix & "S")(2))
            s.Check(TickBox(s, "dgItems", prefix & "S"), True)
            s.PostBack("cmdDelete")
            StringAssert.Contains("被拒绝因为有计算机属於这状态", s.Text("lblErrorMsg"))
            Assert.IsNull(s.Doc.DocumentNode.SelectSingleNode("//table[@id='dgItems']//tr[contains(., '新发现')]//input[@type='checkbox']"), "the scan's own status has no box")
            DeleteTicked(s, "Computer/search.aspx?name=" & prefix)
            s.GetPage("Computer/status.aspx")
            s.Check(TickBox(s, "dgItems", prefix & "S"), True)
            s.PostBack("cmdDelete")
            Assert.IsNull(Row("dgItems", prefix & "S"))
        End Sub

        <Test()> Public Sub TheConsoleOpensWithItsFrames()
            Dim id As String = AddComputer(prefix & "A", "营业部")
            Dim frames As String = s.GetPage("Computer/console.htm")
            For Each frame As String In New String() {"console_head.aspx", "ConsoleLeft.aspx", "computers.aspx"}
                StringAssert.Contains("src=""" & frame & """", frames)
                s.GetPage("Computer/" & frame)
                Assert.AreEqual(200, s.Status, frame)
            Next
            s.GetPage("Computer/ConsoleLeft.aspx")
            Dim link As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//a[text()='" & prefix & "A']")
            Assert.AreEqual("computers.aspx?ComputerID=" & id, link.GetAttributeValue("href", ""))
            StringAssert.Contains("营业部", link.ParentNode.ParentNode.InnerText)
        End Sub

        <Test()> Public Sub AUserWithoutTheRightsIsRefused()
            Dim id As String = AddComputer(prefix & "A")
            Dim login As String = prefix.ToLower & "user"
            s.GetPage("security/UserEdit.aspx")
            s.SetField("txtName", login)
            s.SetField("txtLoginName", login)
            s.SetField("txtPassword", "pw")
            s.SetField("txtPassword2", "pw")
            s.Click("cmdSave")
            Try
                Dim u As WebSession = WebSession.LogIn(login, "pw")
                u.GetPage("Computer/search.aspx?name=" & prefix)
                Assert.IsNull(u.Doc.GetElementbyId("trAdd"), "no add link")
                Assert.IsNull(u.Doc.GetElementbyId("cmdDelete"), "no delete link")
                u.Check(TickBox(u, "dgItems", id), True)
                u.PostBack("cmdDelete")
                StringAssert.Contains("删除计算机记录被拒绝", u.Text("lblErrorMsg"))
                u.SetField("txtUpdateWhat", "0")
                u.SetField("txtVendor4Update", "x")
                u.Check("chkUpdate", True)
                u.PostBack("")
                StringAssert.Contains("编辑计算机记录被拒绝", u.Text("lblErrorMsg"))
                Assert.AreEqual(1, Ids(u, prefix).Count)
                u.GetPage("Computer/edit.aspx")
                StringAssert.Contains("新增计算机记录被拒绝", u.Text("lblErrorMsg"))
                Assert.IsNull(u.Doc.GetElementbyId("cmdSave"))
                u.GetPage("Computer/edit.aspx?ComputerID=" & id)
                StringAssert.Contains("修改计算机记录被拒绝", u.Text("lblErrorMsg"))
                u.GetPage("Computer/computers.aspx?ComputerID=" & id)
                Assert.AreEqual(prefix & "A", u.Text("lblComputerName"))
                For Each hidden As String In New String() {"cmdDeleteComputer", "cmdEditComputer", "cmdDeleteDrives", "cmdAddPeripheral", "cmdAuthorize", "cmdRemoveSoftware", "lnkEdit"}
                    Assert.IsNull(u.Doc.GetElementbyId(hidden), hidden)
                Next
                u.GetPage("ComputerPeripheral.aspx?ComputerID=" & id)
                StringAssert.Contains("新增外设被拒绝", u.Text("lblErrorMsg"))
                u.GetPage("Computer/status.aspx")
                Assert.IsNull(u.Doc.GetElementbyId("tblAction"))
                u.GetPage("Computer/status_edit.aspx?StatusID=2")
                StringAssert.Contains("修改计算机状态记录被拒绝", u.Text("lblErrorMsg"))
            Finally
                s.GetPage("security/Users.aspx")
                s.Check(TickBox(s, "dgItems", login), True)
                s.PostBack("cmdDelete")
            End Try
        End Sub
    End Class
End Namespace
