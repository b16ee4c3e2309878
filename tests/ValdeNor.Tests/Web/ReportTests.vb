Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports HtmlAgilityPack

Namespace Web
    ''' <summary>
    ''' The report pages (Report/*.aspx), each opened from the menu's Report/Home.aspx as an administrator
    ''' opens it. The fixture puts the rows the reports count straight into the site's database (web.config's
    ''' dsn): a department, a site and a maintenance supplier of its own, three computers, software with
    ''' licences, a software group, a peripheral and help-desk jobs, all named with a tag of its own, and
    ''' removes them at the end (the trial licence allows ten computers in all). The reports only read them.
    ''' A count's link is a javascript: call of the page's script; the list it opens is named here once
    ''' (ComputerList, JobList) and opened with the query string the report built.
    ''' </summary>
    <TestFixture()> _
    Public Class ReportTests
        Private Const ComputerList As String = "Computer/search.aspx"
        Private Const JobList As String = "oblevex/HelpDesk/Job.aspx"
        Private Shared T As String
        Private Shared Dept, Site, SI, Pc1, Pc2, Pc3, Word, Group, Draw, Paint, Game, Screen, Job1, Job2, Job3 As Integer
        Private Shared Names As String()
        Private s As WebSession

        ' ---- the database, as the site reaches it ----

        <OneTimeSetUp()> Public Shared Sub MakeRows()
            Dim r As New Random
            T = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper
            Dept = r.Next(30000, 32000) : Site = Dept : SI = Dept
            Pc1 = r.Next(600000, 699990) : Pc2 = Pc1 + 1 : Pc3 = Pc1 + 2
            Word = Pc1 : Draw = Pc1 + 1 : Paint = Pc1 + 2 : Game = Pc1 + 3 : Group = Pc1 : Screen = Pc1 : Job1 = Pc1 : Job2 = Pc2 : Job3 = Pc3
            Names = New String() {"RPT" & T & "-1", "RPT" & T & "-2", "RPT" & T & "-3"}
            SiteDb.Execute("INSERT INTO Depts (DeptID, DeptName) VALUES (@p0, @p1)", Dept, "报表部" & T)
            SiteDb.Execute("INSERT INTO Sites (SiteID, SiteName) VALUES (@p0, @p1)", Site, "报表地点" & T)
            SiteDb.Execute("INSERT INTO SI (SID, SIName, Contact, Phone, Email) VALUES (@p0, @p1, 'c', '1', 'e')", SI, "保养商" & T)
            ' 1 and 2: a workstation and a server in use, in the department and the site, one with a maintenance
            ' contract; 3: a spare workstation of the department without a site.
            Dim insert As String = "INSERT INTO Computers (ComputerID, TypeID, StatusID, DeptID, SiteID, ComputerName, Make, Model, OS, " &
                "Memory, Language, MAVendor, MAExpiryDate, MANo, PONo, InvoiceNo) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 'RptMake', @p6, @p7, " &
                "'512 MB', 'English', @p8, @p9, @p10, @p11, @p12)"
            SiteDb.Execute(insert, Pc1, 1, 2, Dept, Site, Names(0), "M" & T, "OS" & T, SI, New Date(2031, 1, 31), "MA" & T, "PO" & T, "INV" & T)
            SiteDb.Execute(insert, Pc2, 2, 2, Dept, Site, Names(1), "M" & T, "OS" & T, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
            SiteDb.Execute(insert, Pc3, 1, 3, Dept, DBNull.Value, Names(2), "M" & T, "OS" & T, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
            SiteDb.Execute("INSERT INTO NIC (NICID, ComputerID, NICName) VALUES (@p0, @p0, @p1)", Pc1, "NIC" & T)
            SiteDb.Execute("INSERT INTO ScanLog (LogID, LogTime, LogBy, ComputerName, Status) VALUES (@p0, @p1, 'test', @p2, 'Computer Scan')", Pc1, Now, Names(0))
            ' Word: approved, 1 licence (1 given to the department), on 1 and 2. The group: 5 licences (1 to the
            ' department); its Draw on 1 and 2, Paint on 1. Game: not approved, on 3.
            SiteDb.Execute("INSERT INTO SoftwareGroups (GroupID, GroupName, Approved, CAL) VALUES (@p0, @p1, 1, 5)", Group, "RptGrp" & T)
            Dim soft As String = "INSERT INTO Software (SoftwareID, Description, Version, Approved, CAL, GroupID, ShowOnComputer) VALUES (@p0, @p1, '1.0', @p2, @p3, @p4, 1)"
            SiteDb.Execute(soft, Word, "RptWord" & T, 1, 1, DBNull.Value)
            SiteDb.Execute(soft, Draw, "RptDraw" & T, 0, 0, Group)
            SiteDb.Execute(soft, Paint, "RptPaint" & T, 0, 0, Group)
            SiteDb.Execute(soft, Game, "RptGame" & T, 0, 0, DBNull.Value)
            ' A blank title, which the software list may hold (unless there is one already).
            SiteDb.Execute("INSERT INTO Software (SoftwareID, Description, Approved, CAL, ShowOnComputer) SELECT @p0, '', 0, 0, 1 " &
                "WHERE NOT EXISTS (SELECT SoftwareID FROM Software WHERE Description = '')", Game + 1)
            For Each pair As Integer() In New Integer()() {New Integer() {Pc1, Word}, New Integer() {Pc2, Word}, New Integer() {Pc1, Draw},
                                                         New Integer() {Pc2, Draw}, New Integer() {Pc1, Paint}, New Integer() {Pc3, Game}}
                SiteDb.Execute("INSERT INTO ComputerSoftware (ComputerID, SoftwareID) VALUES (@p0, @p1)", pair(0), pair(1))
            Next
            SiteDb.Execute("INSERT INTO DeptCAL (DeptID, SoftwareID, CAL) VALUES (@p0, @p1, 1)", Dept, Word)
            SiteDb.Execute("INSERT INTO DeptSoftwareGroupCal (DeptID, GroupID, CAL) VALUES (@p0, @p1, 1)", Dept, Group)
            ' A screen (brand 1 联想, category 1 液晶显示器) on 1 (with maintenance) and on 2.
            SiteDb.Execute("INSERT INTO Peripherals (PeripheralID, BrandID, CatID, Description) VALUES (@p0, 1, 1, @p1)", Screen, "RptScreen" & T)
            SiteDb.Execute("INSERT INTO ComputerPeripherals (ComputerPeripheralID, ComputerID, PeripheralID, SerialNo, MAVendor, MAExpiryDate, MANo) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", Pc1, Pc1, Screen, "PS1" & T, SI, New Date(2029, 6, 30), "MB" & T)
            SiteDb.Execute("INSERT INTO ComputerPeripherals (ComputerPeripheralID, ComputerID, PeripheralID, SerialNo) VALUES (@p0, @p1, @p2, @p3)",
                Pc2, Pc2, Screen, "PS2" & T)
            ' Jobs of this month with the supplier: on 1 a new one and a finished one (solved by solution 6), on 2 a
            ' finished one without a solution.
            Dim job As String = "INSERT INTO Jobs (JobID, ComputerName, MachineType, OS, ProblemSubCatID, SID, CreateOn, Severity, Priority, StatusID) " &
                "VALUES (@p0, @p1, '工作站', 'OS', 1, @p2, @p3, 1, 1, @p4)"
            SiteDb.Execute(job, Job1, Names(0), SI, Now, 1)
            SiteDb.Execute(job, Job2, Names(0), SI, Now, -1)
            SiteDb.Execute(job, Job3, Names(1), SI, Now, -1)
            SiteDb.Execute("INSERT INTO JobSolutions (JobID, SubCatID) VALUES (@p0, 6)", Job2)
        End Sub

        <OneTimeTearDown()> Public Shared Sub RemoveRows()
            Dim steps As String() = {
                "DELETE FROM JobSolutions WHERE JobID IN (@p0, @p1, @p2)", "DELETE FROM Jobs WHERE JobID IN (@p0, @p1, @p2)",
                "DELETE FROM ScanLog WHERE LogID = @p0", "DELETE FROM ComputerPeripherals WHERE ComputerID IN (@p0, @p1, @p2)",
                "DELETE FROM Peripherals WHERE PeripheralID = @p0", "DELETE FROM ComputerSoftware WHERE ComputerID IN (@p0, @p1, @p2)",
                "DELETE FROM DeptCAL WHERE DeptID = @p3", "DELETE FROM DeptSoftwareGroupCal WHERE DeptID = @p3",
                "DELETE FROM Software WHERE SoftwareID IN (@p0, @p1, @p2, @p4, @p5)", "DELETE FROM SoftwareGroups WHERE GroupID = @p0",
                "DELETE FROM NIC WHERE NICID = @p0", "DELETE FROM Computers WHERE ComputerID IN (@p0, @p1, @p2)",
                "DELETE FROM SI WHERE SID = @p3", "DELETE FROM Sites WHERE SiteID = @p3", "DELETE FROM Depts WHERE DeptID = @p3"}
            For Each st As String In steps
                Try
                    SiteDb.Execute(st, Pc1, Pc2, Pc3, Dept, Game, Game + 1)
                Catch ex As SqlException
                    TestContext.Progress.WriteLine("clean-up: " & ex.Message)
                End Try
            Next
        End Sub

        ' ---- the pages ----

        ''' <summary>Logs in, follows the menu to Report/Home.aspx and from there the link of that id to its report.</summary>
        Private Sub Open(ByVal LinkId As String)
            s = WebSession.LogIn()
            s.GetPage("./" & s.Doc.DocumentNode.SelectSingleNode("//a[text()='报表']").GetAttributeValue("href", ""))
            StringAssert.EndsWith("/Report/Home.aspx", s.Url)
            Dim caption As String = s.Text(LinkId)
            s.GetPage("./" & s.Find(LinkId).GetAttributeValue("href", ""))
            Assert.AreEqual(200, s.Status)
            Assert.AreEqual(caption, HttpUtility.HtmlDecode(s.Doc.DocumentNode.SelectSingleNode("//h3").InnerText), "the report of the link")
        End Sub

        ''' <summary>Picks an option of an AutoPostBack drop-down (by value or by text), which posts the page.</summary>
        Private Sub Pick(ByVal Field As String, ByVal Value As Integer)
            s.SetField(Field, CStr(Value))
            s.PostBack(Field)
        End Sub

        Private Sub Pick(ByVal Field As String, ByVal Text As String)
            s.SelectText(Field, Text)
            s.PostBack(Field)
        End Sub

        ''' <summary>The cells of the row of a table (tblResult or a grid) whose first cell is Row.</summary>
        Private Function RowOf(ByVal Table As String, ByVal Row As String) As HtmlNodeCollection
            Dim trs As HtmlNodeCollection = s.Doc.DocumentNode.SelectNodes("//table[@id='" & Table & "']/tr")
            Assert.IsNotNull(trs, "no table " & Table & ": " & s.Text("lblErrorMsg"))
            For Each tr As HtmlNode In trs
                Dim tds As HtmlNodeCollection = tr.SelectNodes("td")
                If HttpUtility.HtmlDecode(tds(0).InnerText).Trim = Row Then Return tds
            Next
            Return Nothing
        End Function

        ''' <summary>The cell of the row Row under the header Col (the table's first row).</summary>
        Private Function Cell(ByVal Table As String, ByVal Row As String, ByVal Col As String) As HtmlNode
            Dim header As HtmlNodeCollection = s.Doc.DocumentNode.SelectNodes("//table[@id='" & Table & "']/tr[1]/td")
            Dim tds As HtmlNodeCollection = RowOf(Table, Row)
            Assert.IsNotNull(tds, "no row " & Row)
            For i As Integer = 0 To header.Count - 1
                If HttpUtility.HtmlDecode(header(i).InnerText).Trim = Col Then Return tds(i)
            Next
            Assert.Fail("no column " & Col)
            Return Nothing
        End Function

        Private Function Count(ByVal Table As String, ByVal Row As String, ByVal Col As String) As String
            Return HttpUtility.HtmlDecode(Cell(Table, Row, Col).InnerText).Trim
        End Function

        Private Shared Function LinkOf(ByVal Td As HtmlNode) As String
            Return HttpUtility.HtmlDecode(Td.SelectSingleNode(".//a").GetAttributeValue("href", ""))
        End Function

        Private Function Href(ByVal Table As String, ByVal Row As String, ByVal Col As String) As String
            Return LinkOf(Cell(Table, Row, Col))
        End Function

        ''' <summary>The query string a javascript: link hands on (the browser percent-decodes the link once).</summary>
        Private Shared Function Query(ByVal Link As String) As String
            Return Uri.UnescapeDataString(Link.Split(""""c)(1))
        End Function

        ''' <summary>The fixture's computers a page shows as links, in name order.</summary>
        Private Shared Function Shown(ByVal Page As WebSession) As String()
            Dim found As New List(Of String)
            For Each a As HtmlNode In If(Page.Doc.DocumentNode.SelectNodes("//a"), New HtmlNodeCollection(Nothing))
                Dim name As String = HttpUtility.HtmlDecode(a.InnerText).Trim
                If Array.IndexOf(Names, name) >= 0 AndAlso Not found.Contains(name) Then found.Add(name)
            Next
            found.Sort()
            Return found.ToArray()
        End Function

        ''' <summary>The fixture's computers the list at Path shows.</summary>
        Private Shared Function Listed(ByVal Path As String) As String()
            Dim page As WebSession = WebSession.LogIn()
            page.GetPage(Path)
            Assert.AreEqual(200, page.Status, Path)
            Return Shown(page)
        End Function

        ' ---- one test per report ----

        <Test()> Public Sub HomeLinksEveryReportAndEachOpensWithoutError()
            For Each link As String In New String() {"lnkComputerList", "lnkComputerStat", "lnkSoftware", "Hyperlink2", "lnkLicenseAvailability",
                                                     "lnkPeripheralList", "lblPeripherals", "HyperLink4", "lnkJobStat"}
                Open(link)
                Assert.AreEqual("", s.Text("lblErrorMsg"), link)
            Next
        End Sub

        <Test()> Public Sub ComputerStatCountsComputersPerDepartmentAndTypeAndLinksToThem()
            Open("lnkComputerStat")
            Pick("cboDepts", "报表部" & T)
            Dim row As String = "报表部" & T
            Assert.AreEqual("2", Count("tblResult", row, "工作站"))
            Assert.AreEqual("1", Count("tblResult", row, "服务器"))
            Assert.AreEqual("3", Count("tblResult", row, "总数"))
            Dim link As String = Href("tblResult", row, "工作站")
            Assert.AreEqual("javascript:openComputer(""?DeptID=" & Dept & "&TypeID=1"")", link)
            CollectionAssert.AreEqual(New String() {Names(0), Names(2)}, Listed(ComputerList & Query(link)))
        End Sub

        <Test()> Public Sub ComputerStatLinksCarryTheFiltersAndTheAxesMustDiffer()
            Open("lnkComputerStat")
            Pick("cboSites", "报表地点" & T)
            Pick("cboStatus", "使用中")
            Pick("cboRowFields", 5)
            Pick("cboColumnField", 3)
            Dim row As String = "RptMake M" & T
            Assert.AreEqual("2", Count("tblResult", row, "使用中"))
            Assert.AreEqual("javascript:openComputer(""?Model=RptMake+M" & T & "&StatusID=2&SiteID=" & Site & """)", Href("tblResult", row, "使用中"))
            Dim total As String = Href("tblResult", row, "总数")
            Assert.AreEqual("javascript:openComputer(""?Model=RptMake+M" & T & "&SiteID=" & Site & """)", total, "the filters go inside the call")
            CollectionAssert.AreEqual(New String() {Names(0), Names(1)}, Listed(ComputerList & Query(total)))
            Pick("cboColumnField", 1)
            Pick("cboRowFields", 1)
            StringAssert.Contains("must different", s.Text("lblErrorMsg"))
        End Sub

        <Test()> Public Sub ComputerStatsLastScanFilterCountsTheComputersLastScannedThenAndLinksToAsMany()
            Open("lnkComputerStat")
            Pick("cboDepts", "报表部" & T)
            Pick("cboLastScan", 1)
            Dim row As String = "报表部" & T
            Assert.AreEqual("1", Count("tblResult", row, "总数"), "scanned within 7 days")
            CollectionAssert.AreEqual(New String() {Names(0)}, Listed(ComputerList & Query(Href("tblResult", row, "总数"))))
            Pick("cboLastScan", 4)
            Assert.IsNull(RowOf("tblResult", row), "none last scanned over 30 days ago")
        End Sub

        <Test()> Public Sub ComputerListFiltersByDepartmentTypeAndLastScan()
            Open("lnkComputerList")
            Pick("cboDepts", "报表部" & T)
            CollectionAssert.AreEqual(Names, Shown(s))
            Assert.AreEqual("NIC" & T, Count("dgItems", Names(0), "网卡"))
            Pick("cboMachineType", "服务器")
            CollectionAssert.AreEqual(New String() {Names(1)}, Shown(s))
            Pick("cboMachineType", "< 全部 >")
            Pick("cboLastScan", 1)
            CollectionAssert.AreEqual(New String() {Names(0)}, Shown(s), "scanned within 7 days")
            Pick("cboLastScan", 5)
            CollectionAssert.AreEqual(New String() {Names(1), Names(2)}, Shown(s), "never scanned")
        End Sub

        <Test()> Public Sub SoftwareStatCountsInstallsPerDepartmentAndThoseWithout()
            Open("lnkSoftware")
            s.SetField("txtName", T)
            s.PostBack("txtName")
            Dim col As String = "报表部" & T
            Assert.AreEqual("2", Count("tblResult", "RptWord" & T, col))
            Assert.AreEqual("2", Count("tblResult", "RptGrp" & T & " **", col), "a computer counts once for its group")
            Assert.AreEqual("javascript:openComputers(" & Word & ",""""," & Dept & ")", Href("tblResult", "RptWord" & T, col))
            Assert.AreEqual("javascript:openComputers(""""," & Group & "," & Dept & ")", Href("tblResult", "RptGrp" & T & " **", col))
            CollectionAssert.AreEqual(New String() {Names(0), Names(1)}, Listed(ComputerList & "?SoftwareID=" & Word & "&DeptID=" & Dept))
            Pick("cboOption", 1)
            Assert.AreEqual("1", Count("tblResult", "RptGame" & T, col), "not approved")
            Assert.IsNull(RowOf("tblResult", "RptWord" & T))
            ' Not installed: Word is missing on 3 only; the page's script adds ex=1 for the list.
            Pick("cboOption", 3)
            Assert.AreEqual("1", Count("tblResult", "RptWord" & T, col))
            CollectionAssert.AreEqual(New String() {Names(2)}, Listed(ComputerList & "?SoftwareID=" & Word & "&DeptID=" & Dept & "&ex=1"))
            ' Over all titles the blank one sorts first and still gets a row of its own.
            s.SetField("txtName", "")
            s.PostBack("txtName")
            Assert.AreEqual("", s.Text("lblErrorMsg"))
            Assert.AreEqual("1", Count("tblResult", "RptWord" & T, col))
            ' The name and the option changed before one post: the table is built once.
            s.SetField("txtName", T)
            s.SetField("cboOption", "1")
            s.PostBack("")
            Assert.AreEqual(1, s.Doc.DocumentNode.SelectNodes("//table[@id='tblResult']/tr[normalize-space(td[1])='名称']").Count)
        End Sub

        ''' <summary>DepartmentalSoftwareStat: the place of the fixture's department in the header; its cells in a
        ''' row are 3k-2 to 3k (allocated, installed, free).</summary>
        Private Function DeptGroup() As Integer
            Dim header As HtmlNodeCollection = s.Doc.DocumentNode.SelectNodes("//table[@id='tblResult']/tr[1]/td")
            For i As Integer = 1 To header.Count - 1
                If HttpUtility.HtmlDecode(header(i).InnerText) = "报表部" & T Then DeptGroup = i
            Next
        End Function

        <Test()> Public Sub DepartmentalSoftwareStatShowsLicencesAllocatedInstalledAndFree()
            Open("Hyperlink2")
            Dim k As Integer = DeptGroup()
            Assert.Greater(k, 0, "a column group for the department")
            Dim texts As New List(Of String)
            For Each name As String In New String() {"RptWord" & T, "RptGrp" & T & " **"}
                Dim tds As HtmlNodeCollection = RowOf("tblResult", name)
                For Each i As Integer In New Integer() {3 * k - 2, 3 * k - 1, 3 * k, tds.Count - 6, tds.Count - 5, tds.Count - 4, tds.Count - 3, tds.Count - 2, tds.Count - 1}
                    texts.Add(HttpUtility.HtmlDecode(tds(i).InnerText).Trim)
                Next
            Next
            Assert.AreEqual("javascript:read(" & Word & ", " & Dept & ")", LinkOf(RowOf("tblResult", "RptWord" & T)(3 * k - 1)))
            ' Per department: allocated, installed, free; then the department total and the software's licences,
            ' licences less installs, licences not allocated.
            CollectionAssert.AreEqual(New String() {"1", "2", "(1)", "1", "2", "(1)", "1", "(1)", "",
                                                    "1", "3", "(2)", "1", "3", "(2)", "5", "2", "4"}, texts)
            CollectionAssert.AreEqual(New String() {Names(0), Names(1)}, Listed(ComputerList & "?SoftwareID=" & Word & "&DeptID=" & Dept & "&DeptCal=1"))
        End Sub

        <Test()> Public Sub DepartmentalSoftwareStatEndsWithTheDepartmentTotals()
            Open("Hyperlink2")
            Dim k As Integer = DeptGroup()
            Dim tds As HtmlNodeCollection = RowOf("tblResult", "Department Total")
            Assert.IsNotNull(tds, "the totals row")
            ' The department's Word and group: allocated 1 + 1, installed 2 + 3, free -3.
            Dim texts As New List(Of String)
            For i As Integer = 3 * k - 2 To 3 * k
                texts.Add(HttpUtility.HtmlDecode(tds(i).InnerText).Trim)
            Next
            CollectionAssert.AreEqual(New String() {"2", "5", "(3)"}, texts)
        End Sub

        <Test()> Public Sub LicenseAvailabilityShowsLicencesBoughtAgainstInstalled()
            Open("lnkLicenseAvailability")
            Dim sw As HtmlNodeCollection = RowOf("dgItems", "RptWord" & T)
            Assert.AreEqual("1|2|-1", sw(2).InnerText.Trim & "|" & sw(3).InnerText.Trim & "|" & sw(4).InnerText.Trim)
            StringAssert.Contains("red", sw(4).GetAttributeValue("style", "").ToLower, "overused")
            Assert.AreEqual("javascript:read(" & Word & ")", LinkOf(sw(3)))
            Dim grp As HtmlNodeCollection = RowOf("dgItems", "RptGrp" & T & " **")
            Assert.AreEqual("5|2|3", grp(2).InnerText.Trim & "|" & grp(3).InnerText.Trim & "|" & grp(4).InnerText.Trim)
            Assert.AreEqual("javascript:readByGroup(" & Group & ")", LinkOf(grp(0)))
            CollectionAssert.AreEqual(New String() {Names(0), Names(1)}, Listed(ComputerList & "?GroupID=" & Group))
        End Sub

        <Test()> Public Sub PeripheralUsageCountsPeripheralsPerDepartmentAndComputer()
            Open("lblPeripherals")
            Pick("cboDepts", "报表部" & T)
            Dim item As String = "联想 RptScreen" & T & " 液晶显示器"
            Assert.AreEqual("2", Count("tblResult", item, "报表部" & T))
            Dim link As String = Href("tblResult", item, "报表部" & T)
            Assert.AreEqual("javascript:openComputers(" & Screen & "," & Dept & ")", link)
            CollectionAssert.AreEqual(New String() {Names(0), Names(1)}, Listed(ComputerList & "?PeripheralID=" & Screen & "&DeptID=" & Dept))
            Pick("cboColumnType", 2)
            Assert.AreEqual("javascript:openComputer(" & Pc1 & ")", Href("tblResult", item, Names(0)))
        End Sub

        <Test()> Public Sub PeripheralListFiltersByDepartmentAndCategory()
            Open("lnkPeripheralList")
            Pick("cboDepts", "报表部" & T)
            CollectionAssert.AreEqual(New String() {Names(0), Names(1)}, Shown(s))
            StringAssert.Contains("PS1" & T, s.PageText())
            Pick("cboCats", "激光打印机")
            Assert.IsEmpty(Shown(s))
        End Sub

        <Test()> Public Sub MAItemStatListsMaintenanceBySupplierExpiryAndContract()
            Open("HyperLink4")
            Pick("cboSI", "保养商" & T)
            Dim rows As List(Of String()) = s.Rows("dgItems")
            Assert.AreEqual(3, rows.Count, "the header, the screen and the computer, by expiry")
            CollectionAssert.AreEqual(New String() {"MB" & T, "2029-06-30", Names(0), "液晶显示器"}, New ArraySegment(Of String)(rows(1), 1, 4))
            CollectionAssert.AreEqual(New String() {"MA" & T, "2031-01-31", Names(0), "工作站"}, New ArraySegment(Of String)(rows(2), 1, 4))
            s.SetField("txtMAExpiry", "2030-12-31")
            s.PostBack("txtMAExpiry")
            Assert.AreEqual(2, s.Rows("dgItems").Count, "expiring by then")
            s.SetField("txtMAExpiry", "")
            Pick("cboMANo", "MA" & T)
            Assert.AreEqual("MA" & T, s.Rows("dgItems")(1)(1))
            Assert.AreEqual(2, s.Rows("dgItems").Count)
        End Sub

        <Test()> Public Sub JobStatCountsJobsPerStatusAndSolutionAndLinksToTheJobList()
            Open("lnkJobStat")
            Pick("cboSI", "保养商" & T)
            Pick("cboRowFields", 10)
            Assert.AreEqual("1|1|2", Count("tblResult", Names(0), "新记录") & "|" & Count("tblResult", Names(0), "完成") & "|" & Count("tblResult", Names(0), "总数"))
            Assert.AreEqual("1", Count("tblResult", Names(1), "完成"))
            Dim link As String = Href("tblResult", Names(0), "新记录")
            StringAssert.StartsWith("javascript:openJob(""?ComputerName=" & Names(0) & "&StatusID=1&SI=" & SI & "&DateFrom=", link)
            Dim page As WebSession = WebSession.LogIn()
            page.GetPage(JobList & Query(link))
            StringAssert.Contains(CStr(Job1), page.PageText())
            StringAssert.DoesNotContain(CStr(Job2), page.PageText())
            ' By solution: a job without one falls under "< 未設定 >".
            Pick("cboColumnField", 22)
            Assert.AreEqual("1|1", Count("tblResult", Names(0), "重装操作系统") & "|" & Count("tblResult", Names(0), "< 未設定 >"))
            Assert.AreEqual("1", Count("tblResult", Names(1), "< 未設定 >"))
            Pick("cboStatus", "< 未完成 >")
            Assert.AreEqual("1", Count("tblResult", Names(0), "总数"))
            Assert.IsNull(RowOf("tblResult", Names(1)))
            ' A job whose OS is empty sorts first; BIOS NULL (job 1) and '' (this job) are two groups of one name.
            SiteDb.Execute("INSERT INTO Jobs (JobID, ComputerName, MachineType, OS, BiosVersion, ProblemSubCatID, SID, CreateOn, Severity, Priority, StatusID) " &
                           "VALUES (@p0, @p1, '工作站', '', '', 1, @p2, @p3, 1, 1, 1)", Job3 + 1, Names(2), SI, Now)
            Try
                Pick("cboRowFields", 9)
                Assert.AreEqual("", s.Text("lblErrorMsg"))
                Assert.AreEqual("1", Count("tblResult", "OS", "总数"))
                Pick("cboRowFields", 3)
                Dim totals As New List(Of String)
                For Each tr As HtmlNode In s.Doc.DocumentNode.SelectNodes("//table[@id='tblResult']/tr")
                    Dim tds As HtmlNodeCollection = tr.SelectNodes("td")
                    If HttpUtility.HtmlDecode(tds(0).InnerText).Trim = "< 未設定 >" Then totals.Add(HttpUtility.HtmlDecode(tds(tds.Count - 1).InnerText).Trim)
                Next
                CollectionAssert.AreEqual({"1", "1"}, totals)
            Finally
                SiteDb.Execute("DELETE FROM Jobs WHERE JobID = @p0", Job3 + 1)
            End Try
        End Sub
    End Class
End Namespace
