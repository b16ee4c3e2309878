Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports HtmlAgilityPack

Namespace Web
    ''' <summary>
    ''' The help desk (/oblevex/HelpDesk/) used as its user does: service calls raised against a computer,
    ''' their work log and solutions, and the catalogues of problems, solutions, suppliers and call statuses.
    ''' Popups are opened at the address their link names; what their script does on closing (ticking the
    ''' opener's chkReload, filling its hidden boxes) is done by the test. Every row the tests make carries
    ''' the fixture's tag and is removed at the end; the computer the calls are raised for is inserted with
    ''' the site's own login, as a scan would make it.
    ''' </summary>
    <TestFixture()> _
    Public Class HelpDeskTests
        Private Const Root As String = "oblevex/HelpDesk/"
        Private Tag As String
        Private ComputerName As String
        Private ComputerID As Integer
        ''' <summary>The problem calls are raised for: the first of the wizard's, picked by name as a user picks it.</summary>
        Private Problem As String

        <OneTimeSetUp()> Public Sub MakeComputer()
            Tag = "HDT" & Guid.NewGuid().ToString("N").Substring(0, 6)
            ComputerName = Tag & "-PC"
            ComputerID = New Random().Next(700000, 799999)
            Problem = CStr(SiteDb.Scalar("SELECT SubCatName FROM ProblemSubCats WHERE SubCatID = (SELECT MIN(SubCatID) FROM ProblemSubCats)"))
            SiteDb.Query("INSERT INTO Computers (ComputerID, TypeID, SiteID, DeptID, ComputerName, Make, Model, SerialNo, Memory, OS, " &
                "ServicePack, StatusID, BIOSVersion, BIOSDate, MAVendor) " &
                "SELECT @p0, 1, MIN(SiteID), (SELECT MIN(DeptID) FROM Depts), @p1, 'Dell', 'OptiPlex 755', @p2, '2048 MB', " &
                "'Windows XP', 'SP3', (SELECT MIN(StatusID) FROM ComputerStatuses), 'A05', '2008-03-01', (SELECT MIN(SID) FROM SI) FROM Sites",
                ComputerID, ComputerName, Tag & "-SN")
        End Sub

        <OneTimeTearDown()> Public Sub RemoveRows()
            SiteDb.Query("DELETE FROM Jobs WHERE ComputerName LIKE @p0", Tag & "%")
            SiteDb.Query("DELETE FROM Computers WHERE ComputerID = @p0", ComputerID)
            RemoveTagged()
        End Sub

        ''' <summary>
        ''' Removes the catalogue rows, users and roles the tests made. A row that a call of someone else
        ''' names (a list's first entry is what a call gets by default) is left, not failing the tests.
        ''' </summary>
        Private Sub RemoveTagged()
            For Each table As String In {"ProblemCats.CatName", "ProblemSubCats.SubCatName", "SolutionCats.CatName", "SolutionSubCats.SubCatName",
                                         "SI.SIName", "JobStatuses.Status", "Users.UserName", "Roles.RoleName"}
                Try
                    SiteDb.Query("DELETE FROM " & table.Split("."c)(0) & " WHERE " & table.Split("."c)(1) & " LIKE @p0", Tag & "%")
                Catch ex As SqlException
                    TestContext.Progress.WriteLine("left in " & table & ": " & ex.Message)
                End Try
            Next
        End Sub

#Region " Helpers "

        ''' <summary>Opens the address a link of the current page leads to: its href, or the page its script opens.</summary>
        Private Shared Sub Follow(ByVal s As WebSession, ByVal LinkText As String)
            Dim a As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//a[normalize-space(.)='" & LinkText & "']")
            If a Is Nothing Then Throw New ArgumentException("no link " & LinkText & " on " & s.Url)
            Dim href As String = HttpUtility.HtmlDecode(a.GetAttributeValue("href", ""))
            If href.StartsWith("javascript:") Then
                Dim parts() As String = href.Split("'"c)
                href = parts(1)
                ' hdOpenWithId('X?ID=', 'lblID', ...) and openPopup('X?ID=' + hdText('lblID'), ...) end the address with a label's text.
                If parts.Length > 3 AndAlso parts(3).StartsWith("lbl") Then href &= s.Text(parts(3))
            End If
            s.GetPage(New Uri(New Uri(s.Url), href).ToString())
        End Sub

        ''' <summary>Ticks the check box of the grid row that has a cell reading Text.</summary>
        Private Shared Sub TickRow(ByVal s As WebSession, ByVal Grid As String, ByVal Text As String)
            Dim box As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//table[@id='" & Grid & "']/tr[td[normalize-space(.)='" & Text & "']]//input[@type='checkbox']")
            If box Is Nothing Then Throw New ArgumentException("no row " & Text & " to tick in " & Grid)
            s.Fields(box.GetAttributeValue("name", "")) = "on"
        End Sub

        ''' <summary>Clicks a postback link (grid button, header, pager) by its text.</summary>
        Private Shared Sub ClickLink(ByVal s As WebSession, ByVal Grid As String, ByVal Text As String)
            Dim a As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//table[@id='" & Grid & "']//a[normalize-space(.)='" & Text & "']")
            s.PostBack(HttpUtility.HtmlDecode(a.GetAttributeValue("href", "")).Split("'"c)(1))
        End Sub

        ''' <summary>The texts of one column of a grid, header row left out.</summary>
        Private Shared Function Column(ByVal s As WebSession, ByVal Grid As String, ByVal Index As Integer) As String()
            Dim rows As List(Of String()) = s.Rows(Grid)
            Dim result As New List(Of String)
            For i As Integer = 1 To rows.Count - 1
                If rows(i).Length > Index Then result.Add(rows(i)(Index))
            Next
            Return result.ToArray()
        End Function

        ''' <summary>A popup that saved: it ticked chkClose, so its script closes it and reloads its opener.</summary>
        Private Shared Function Saved(ByVal s As WebSession) As Boolean
            Return s.Fields.ContainsKey("chkClose")
        End Function

        ''' <summary>The opener reloaded by a popup's script: chkReload ticked and the form submitted.</summary>
        Private Shared Sub Reload(ByVal s As WebSession)
            s.Check("chkReload", True)
            s.PostBack("")
        End Sub

        ''' <summary>Fills and saves a popup with one name box (and more fields when given).</summary>
        Private Shared Sub SavePopup(ByVal s As WebSession, ByVal Page As String, ByVal ParamArray Fields() As String)
            s.GetPage(Root & Page)
            For i As Integer = 0 To Fields.Length - 1 Step 2
                s.SetField(Fields(i), Fields(i + 1))
            Next
            s.Click("cmdSave")
        End Sub

        ''' <summary>Raises a call for the fixture's computer from the call list, as its "new call" popup does; returns the call's number.</summary>
        Private Function RaiseCall(ByVal s As WebSession, ByVal Description As String) As String
            s.GetPage(Root & "Job.aspx")
            Follow(s, "新增服务记录")
            s.SelectText("cboComputer", ComputerName)
            s.PostBack("cboComputer")
            s.SelectText("cboProblem", Problem)
            s.SetField("txtDescription", Description)
            s.SetField("txtContact", "张三")
            s.SetField("txtRefNo", Tag & "-R")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))
            Return s.Text("lblJobID")
        End Function

        ''' <summary>A user of a role holding exactly these tasks, logged in; everything carries the tag.</summary>
        Private Function UserWith(ByVal ParamArray Tasks() As Task) As WebSession
            Dim id As Integer = New Random().Next(20000, 32000)
            Dim hash As String = BitConverter.ToString(System.Security.Cryptography.SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes("pw"))).Replace("-", "")
            SiteDb.Query("INSERT INTO Roles (RoleID, RoleName) VALUES (@p0, @p1)", id, Tag & "r" & id)
            SiteDb.Query("INSERT INTO Users (UserID, UserName, DisplayName, Pwd, Expired) VALUES (@p0, @p1, @p1, @p2, 0)", id, Tag & "u" & id, hash)
            SiteDb.Query("INSERT INTO RoleMembers (RoleID, MemberID) VALUES (@p0, @p0)", id)
            For Each t As Task In Tasks
                SiteDb.Query("INSERT INTO Permissions (RoleID, TaskID) VALUES (@p0, @p1)", id, CInt(t))
            Next
            Return WebSession.LogIn(Tag & "u" & id, "pw")
        End Function

        Private Enum Task
            ServiceCallAdd = 211 : ServiceCallEdit = 212
            ProblemCatEdit = 222 : ProblemCatDelete = 223
            SolutionCatEdit = 232 : SolutionCatDelete = 233
            CallStatusEdit = 242 : CallStatusDelete = 243
            SIAdd = 251 : SIDelete = 253
        End Enum

#End Region

#Region " Service calls "

        <Test()> Public Sub RaisingACallCopiesTheComputerIntoIt()
            Dim s As WebSession = WebSession.LogIn()
            Dim id As String = RaiseCall(s, "屏幕不亮")

            s.GetPage(Root & "JobLog.aspx?JobID=" & id)
            Assert.AreEqual("", s.Text("divError"))
            Assert.AreEqual(ComputerName, s.Text("lblComputerName"))
            Assert.AreEqual(SiteDb.Scalar("SELECT MIN(SiteName) FROM Sites WHERE SiteID = (SELECT MIN(SiteID) FROM Sites)"), s.Text("lblSite"))
            Assert.AreEqual(SiteDb.Scalar("SELECT MIN(DeptName) FROM Depts WHERE DeptID = (SELECT MIN(DeptID) FROM Depts)"), s.Text("lblDeptName"))
            Assert.AreEqual("Dell OptiPlex 755", s.Text("lblModel"))
            Assert.AreEqual("Windows XP SP3", s.Text("lblOS"))
            Assert.AreEqual(Tag & "-SN", s.Text("lblSerialNo"))
            Assert.AreEqual("A05", s.Text("lblBIOSVersion"))
            Assert.AreEqual("屏幕不亮", s.Text("lblDescription"))
            Assert.AreEqual("张三", s.Text("lblContact"))
            Assert.AreEqual("新记录", s.Text("lblStatus"))
            Assert.AreEqual(SiteDb.Scalar("SELECT MIN(SIName) FROM SI WHERE SID = (SELECT MIN(SID) FROM SI)"), s.Text("lblSI"), "the computer's maintenance supplier")
        End Sub

        <Test()> Public Sub EditingACallSavesTheChangesAndShowsTheCallInTheDialog()
            Dim s As WebSession = WebSession.LogIn()
            Dim id As String = RaiseCall(s, "打印机卡纸")

            s.GetPage(Root & "JobLog.aspx?JobID=" & id)
            Follow(s, "编辑服务记录")
            Assert.AreEqual("服务记录: " & id, s.Text("lblCaption"))
            Assert.AreEqual("打印机卡纸", s.Fields("txtDescription").Trim)
            Assert.AreEqual(Tag & "-R", s.Fields("txtRefNo"))
            s.SelectText("cboStatus", "等候零件")
            s.SelectText("cboPriority", "1 (最高)")
            s.SetField("txtResponsible", "王五")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & "JobLog.aspx?JobID=" & id)
            Assert.AreEqual("等候零件", s.Text("lblStatus"))
            Assert.AreEqual("1", s.Text("lblPriority"))
            Assert.AreEqual("王五", s.Text("lblResponsible"))
            Assert.AreEqual("打印机卡纸", s.Text("lblDescription"))
        End Sub

        <Test()> Public Sub RaisingACallCanMailTheSupplier()
            Dim old As DataTable = SiteDb.Query("SELECT ID, DefaultValue FROM Defaults WHERE ID IN (1, 2)")
            Dim listener As New TcpListener(IPAddress.Loopback, 25)
            Dim mail As New StringBuilder
            listener.Start()
            Dim server As New Threading.Thread(Sub() FakeSmtp(listener, mail)) With {.IsBackground = True}
            server.Start()
            Try
                SiteDb.Query("UPDATE Defaults SET DefaultValue = 'localhost' WHERE ID = 1")
                SiteDb.Query("UPDATE Defaults SET DefaultValue = 'helpdesk@example.com' WHERE ID = 2")
                Dim s As WebSession = WebSession.LogIn()
                s.GetPage(Root & "JobEdit.aspx?ComputerID=" & ComputerID)
                Assert.AreEqual("on", s.Fields("chkSendMail"), "mailing is offered once a mail server is set")
                s.SetField("txtDescription", "不能开机")
                s.Click("cmdSave")
                Assert.IsTrue(Saved(s), s.Text("divError"))
                Assert.IsTrue(server.Join(10000), "no mail arrived")
            Finally
                For Each r As DataRow In old.Rows
                    SiteDb.Query("UPDATE Defaults SET DefaultValue = @p0 WHERE ID = @p1", r("DefaultValue"), r("ID"))
                Next
                listener.Stop()
            End Try
            StringAssert.Contains(CStr(SiteDb.Scalar("SELECT MIN(Email) FROM SI WHERE SID = (SELECT MIN(SID) FROM SI)")), mail.ToString(), "to the computer's supplier")
            StringAssert.Contains(ComputerName, mail.ToString())
            StringAssert.Contains("不能开机", mail.ToString())
        End Sub

        ''' <summary>Takes one message on the listener, writing what the client says into Mail.</summary>
        Private Shared Sub FakeSmtp(ByVal Listener As TcpListener, ByVal Mail As StringBuilder)
            Try
                Talk(Listener.AcceptTcpClient(), Mail)
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Shared Sub Talk(ByVal Connection As TcpClient, ByVal Mail As StringBuilder)
            Using client As TcpClient = Connection
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.UTF8)
                Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                writer.WriteLine("220 fake")
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Mail.AppendLine(line)
                    If line.StartsWith("DATA") Then
                        writer.WriteLine("354 go")
                        Do
                            line = reader.ReadLine()
                            Mail.AppendLine(line)
                        Loop Until line Is Nothing OrElse line = "."
                        writer.WriteLine("250 ok")
                    ElseIf line.StartsWith("QUIT") Then
                        writer.WriteLine("221 bye")
                        Exit Do
                    Else
                        writer.WriteLine("250 ok")
                    End If
                Loop
            End Using
        End Sub

        <Test()> Public Sub TheCallListIsFilteredSortedAndPaged()
            Dim first As Integer = CInt(SiteDb.Scalar("SELECT ISNULL(MAX(JobID), 0) FROM Jobs")) + 1000
            Dim computer As String = Tag & "-LIST"
            For i As Integer = 0 To 11
                SiteDb.Query("INSERT INTO Jobs (JobID, ComputerName, MachineType, OS, ProblemSubCatID, SID, CreateOn, Severity, Priority, StatusID) " &
                    "SELECT @p0, @p1, N'工作站', 'Windows XP', MIN(SubCatID), (SELECT MIN(SID) FROM SI), @p2, 3, 3, @p3 FROM ProblemSubCats",
                    first + i, computer, New Date(2020, 1, 1).AddDays(i), If(i < 3, -1, 1))
            Next
            Dim s As WebSession = WebSession.LogIn()
            Follow(s, "服务记录")
            StringAssert.EndsWith("/oblevex/HelpDesk/Job.aspx", s.Url, "the menu leads to the call list")

            ' The search dialog offers its choices; its script writes them into the list's hidden boxes.
            Follow(s, "搜寻")
            Assert.IsNotNull(s.Find("cboStatus").SelectSingleNode("option[contains(.,'未完成')]"))
            Assert.IsNotNull(s.Find("cboProblem").SelectSingleNode("option[contains(.,'全部')]"))
            s.GetPage(Root & "Job.aspx")
            s.SetField("txtComputer", computer)
            Reload(s)
            Assert.AreEqual("发现 12 个纪录", s.Text("lblResult"))
            Assert.AreEqual(CStr(first + 11), Column(s, "dgItems", 3)(0), "newest first")

            s.SelectText("cboPageSize", "10")
            s.PostBack("cboPageSize")
            Assert.AreEqual(10, Column(s, "dgItems", 3).Length)
            ClickLink(s, "dgItems", "2")
            CollectionAssert.AreEqual({CStr(first + 1), CStr(first)}, Column(s, "dgItems", 3))

            ClickLink(s, "dgItems", "1")
            ClickLink(s, "dgItems", "编号")
            Assert.AreEqual(CStr(first), Column(s, "dgItems", 3)(0), "ascending by number")
            ClickLink(s, "dgItems", "编号")
            Assert.AreEqual(CStr(first + 11), Column(s, "dgItems", 3)(0), "the same header again turns the order")

            s.SetField("txtStatus", "-1")
            Reload(s)
            Assert.AreEqual("发现 3 个纪录", s.Text("lblResult"))
        End Sub

#End Region

#Region " A call's detail: work log and solutions "

        <Test()> Public Sub WorkLogEntriesAreAddedEditedAndDeleted()
            Dim s As WebSession = WebSession.LogIn()
            Dim id As String = RaiseCall(s, "硬盘有异声")
            s.GetPage(Root & "JobLog.aspx?JobID=" & id)

            Follow(s, "新增工作记录")
            s.SetField("txtDate", "2024-03-05")
            s.SelectText("cboStatus", "进行中")
            s.SelectText("cboFromHour", "9")
            s.SelectText("cboFromMinute", "30")
            s.SelectText("cboToHour", "10")
            s.SelectText("cboToMinute", "15")
            s.SetField("txtDescription", "检查硬盘")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & "JobLog.aspx?JobID=" & id)
            CollectionAssert.AreEqual({"", "2024-03-05", "进行中", "09:30", "10:15", "检查硬盘"}, s.Rows("dgActivities")(1))
            Assert.AreEqual("进行中", s.Text("lblStatus"), "the entry's status becomes the call's")

            Follow(s, "2024-03-05")
            Assert.AreEqual("9", s.Fields("cboFromHour"))
            Assert.AreEqual("检查硬盘", s.Fields("txtDescription").Trim)
            s.SelectText("cboStatus", "完成")
            s.SetField("txtDescription", "更换硬盘")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & "JobLog.aspx?JobID=" & id)
            CollectionAssert.AreEqual({"", "2024-03-05", "完成", "09:30", "10:15", "更换硬盘"}, s.Rows("dgActivities")(1))
            Assert.AreEqual("完成", s.Text("lblStatus"))

            ' The date is changed too; a minute left blank is on the hour, and the hour after midnight is 0.
            Follow(s, "2024-03-05")
            s.SetField("txtDate", "2024-03-06")
            s.SelectText("cboFromHour", "0")
            s.SelectText("cboToMinute", "")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))
            s.GetPage(Root & "JobLog.aspx?JobID=" & id)
            CollectionAssert.AreEqual({"", "2024-03-06", "完成", "00:30", "10:00", "更换硬盘"}, s.Rows("dgActivities")(1))

            TickRow(s, "dgActivities", "2024-03-06")
            s.PostBack("cmdDeleteActivity")
            Assert.AreEqual(1, s.Rows("dgActivities").Count, "only the header is left")
        End Sub

        <Test()> Public Sub SolutionsAreAttachedToACallAndRemoved()
            Dim s As WebSession = WebSession.LogIn()
            Dim id As String = RaiseCall(s, "系统很慢")
            s.GetPage(Root & "JobLog.aspx?JobID=" & id)

            Follow(s, "新增解决方案")
            Dim solution As String = CStr(SiteDb.Scalar("SELECT SubCatName FROM SolutionSubCats WHERE SubCatID = (SELECT MIN(SubCatID) FROM SolutionSubCats)"))
            TickRow(s, "dgItems", solution)
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & "JobLog.aspx?JobID=" & id)
            CollectionAssert.AreEqual({solution}, Column(s, "dgSolutions", 1))
            s.GetPage(Root & "AddSolution.aspx?JobID=" & id)
            CollectionAssert.DoesNotContain(Column(s, "dgItems", 1), solution, "a solution is attached once")
            s.GetPage(Root & "Job.aspx?ComputerName=" & ComputerName)
            Dim row As String() = s.Rows("dgItems").First(Function(r) r.Length > 3 AndAlso r(3) = id)
            Assert.AreEqual(solution, row(row.Length - 1), "the list shows the call's solutions")

            s.GetPage(Root & "JobLog.aspx?JobID=" & id)
            TickRow(s, "dgSolutions", solution)
            s.PostBack("cmdDeleteSolution")
            Assert.AreEqual(1, s.Rows("dgSolutions").Count)
        End Sub

#End Region

#Region " Catalogues "

        ''' <summary>Problems.aspx and Solutions.aspx: category and item added, renamed, listed and deleted.</summary>
        Private Sub CategoriesAndItems(ByVal List As String, ByVal CatEdit As String, ByVal NewItem As String)
            Dim s As WebSession = WebSession.LogIn()
            Dim cat As String = Tag & "类", item As String = Tag & "项"
            s.GetPage(Root & List)
            Follow(s, NewItem & "种类")
            s.SetField("txtName", cat & "x")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))
            s.GetPage(Root & List)
            Dim catId As String = CStr(SiteDb.Scalar("SELECT CatID FROM " & CatEdit.Replace("Edit.aspx", "s") & " WHERE CatName = @p0", cat & "x"))
            SavePopup(s, CatEdit & "?CatID=" & catId, "txtName", cat)
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & List)
            ClickLink(s, "dgItems", cat)
            Assert.AreEqual(catId, s.Text("lblCatID"))
            Follow(s, NewItem)
            s.SetField("txtName", item & "x")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & List)
            ClickLink(s, "dgItems", cat)
            Follow(s, item & "x")
            s.SetField("txtName", item)
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & List)
            ClickLink(s, "dgItems", cat)
            CollectionAssert.AreEqual({item}, Column(s, "dgSubCats", 1), "the item is kept in the category picked")
            TickRow(s, "dgSubCats", item)
            s.PostBack("cmdRevoke")
            Assert.AreEqual("", s.Text("divError"))
            Assert.AreEqual(1, s.Rows("dgSubCats").Count)
            TickRow(s, "dgItems", cat)
            s.PostBack("cmdDelete")
            Assert.AreEqual("", s.Text("divError"))
            CollectionAssert.DoesNotContain(Column(s, "dgItems", 1), cat)
        End Sub

        <Test()> Public Sub ProblemCategoriesAndProblemsAreKept()
            CategoriesAndItems("Problems.aspx", "ProblemCatEdit.aspx", "新增问题")
        End Sub

        <Test()> Public Sub SolutionCategoriesAndSolutionsAreKept()
            CategoriesAndItems("Solutions.aspx", "SolutionCatEdit.aspx", "新增解决方案")

            ' With a category picked, deleting every category leaves an empty list. The seeded rows are put back.
            Dim tables As String() = {"SolutionCats", "SolutionSubCats", "JobSolutions"}
            Dim saved As DataTable() = tables.Select(Function(n) SiteDb.Query("SELECT * FROM " & n)).ToArray()
            Try
                SiteDb.Execute("DELETE FROM JobSolutions")
                Dim s As WebSession = WebSession.LogIn()
                s.GetPage(Root & "Solutions.aspx")
                ClickLink(s, "dgItems", CStr(saved(0).Rows(0)("CatName")))
                For Each r As DataRow In saved(0).Rows
                    TickRow(s, "dgItems", CStr(r("CatName")))
                Next
                s.PostBack("cmdDelete")
                Assert.AreEqual(200, s.Status)
                Assert.AreEqual(1, s.Rows("dgItems").Count, "only the header is left")
            Finally
                SiteDb.Execute("DELETE FROM JobSolutions")
                SiteDb.Execute("DELETE FROM SolutionCats")
                For i As Integer = 0 To tables.Length - 1
                    Dim names As String() = saved(i).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
                    For Each r As DataRow In saved(i).Rows
                        SiteDb.Execute("INSERT INTO " & tables(i) & " (" & String.Join(", ", names) & ") VALUES (@p" & String.Join(", @p", Enumerable.Range(0, names.Length)) & ")", r.ItemArray)
                    Next
                Next
            End Try
        End Sub

        <Test()> Public Sub SuppliersAreAddedEditedAndDeleted()
            Dim s As WebSession = WebSession.LogIn()
            Dim name As String = Tag & "供货商"
            s.GetPage(Root & "si.aspx")
            Follow(s, "新增服务供货商")
            s.SetField("txtName", name & "x")
            s.SetField("txtContact", "陈先生")
            s.SetField("txtPhone", "2345 6789")
            s.SetField("txtEmail", "chan@example.com")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))
            Assert.AreNotEqual("0", s.Text("lblSID"), "the new id is handed to a call being raised")

            s.GetPage(Root & "si.aspx")
            Follow(s, name & "x")
            Assert.AreEqual("陈先生", s.Fields("txtContact"))
            s.SetField("txtName", name)
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & "si.aspx")
            CollectionAssert.Contains(s.Rows("dgItems").Select(Function(r) String.Join("|", r)).ToArray(), "|" & name & "|陈先生|2345 6789|chan@example.com|")
            TickRow(s, "dgItems", name)
            s.PostBack("cmdDelete")
            Assert.AreEqual("", s.Text("divError"))
            CollectionAssert.DoesNotContain(Column(s, "dgItems", 1), name)
        End Sub

        <Test()> Public Sub CallStatusesAreAddedEditedAndDeleted()
            Dim s As WebSession = WebSession.LogIn()
            Dim name As String = Tag & "状态"
            s.GetPage(Root & "status.aspx")
            Follow(s, "新增服务记录状态")
            s.SetField("txtName", name & "x")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & "status.aspx")
            Follow(s, name & "x")
            s.SetField("txtName", name)
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & "status.aspx")
            CollectionAssert.Contains(Column(s, "dgItems", 1), name)
            Assert.IsNull(s.Doc.DocumentNode.SelectSingleNode("//table[@id='dgItems']/tr[td[.='新记录']]//input"), "the reserved statuses cannot be ticked")
            TickRow(s, "dgItems", name)
            s.PostBack("cmdDelete")
            Assert.AreEqual("", s.Text("divError"))
            CollectionAssert.DoesNotContain(Column(s, "dgItems", 1), name)
        End Sub

#End Region

#Region " Rules "

        <Test()> Public Sub NamesAlreadyTakenAreRefused()
            Dim s As WebSession = WebSession.LogIn()
            Dim cases(,) As String = {
                {"ProblemCatEdit.aspx", "SELECT MIN(CatName) FROM ProblemCats", "问题种类名称已经存在。"},
                {"ProblemSubCatEdit.aspx", "SELECT MIN(SubCatName) FROM ProblemSubCats", "问题名称已经存在。"},
                {"SolutionCatEdit.aspx", "SELECT MIN(CatName) FROM SolutionCats", "解决方案种类名称已经存在。"},
                {"SolutionSubCatEdit.aspx?CatID=1", "SELECT MIN(SubCatName) FROM SolutionSubCats", "解决方案名称已经存在。"},
                {"statusedit.aspx", "SELECT MIN(Status) FROM JobStatuses", "状态名称已经存在。"}}
            SavePopup(s, "SIEdit.aspx", "txtName", CStr(SiteDb.Scalar("SELECT MIN(SIName) FROM SI")), "txtContact", "c", "txtPhone", "1", "txtEmail", "c@example.com")
            Assert.AreEqual("服务供货商名称已经存在", s.Text("divError"))
            Assert.IsFalse(Saved(s))
            For i As Integer = 0 To cases.GetLength(0) - 1
                SavePopup(s, cases(i, 0), "txtName", CStr(SiteDb.Scalar(cases(i, 1))))
                Assert.AreEqual(cases(i, 2), s.Text("divError"), cases(i, 0))
                Assert.IsFalse(Saved(s), cases(i, 0))
            Next
        End Sub

        ''' <summary>A validator's message when the validator shows it.</summary>
        Private Shared Function Shown(ByVal s As WebSession, ByVal Validator As String) As String
            Dim node As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//*[@id='" & Validator & "']")
            If node Is Nothing OrElse node.GetAttributeValue("style", "").Replace(" ", "").Contains("display:none") Then Return ""
            Return s.Text(Validator)
        End Function

        <Test()> Public Sub MissingEntriesAreRefused()
            Dim s As WebSession = WebSession.LogIn()
            SavePopup(s, "SIEdit.aspx", "txtName", Tag & "缺", "txtContact", "", "txtPhone", "1", "txtEmail", "c@example.com")
            Assert.AreEqual("联络人未输入", Shown(s, "RequiredFieldValidator1"))
            Assert.AreEqual("", Shown(s, "RequiredFieldValidator2"))
            SavePopup(s, "statusedit.aspx", "txtName", "")
            Assert.AreEqual("名称未输入", Shown(s, "rfvName"))
            Assert.AreEqual(0, CInt(SiteDb.Scalar("SELECT COUNT(*) FROM SI WHERE SIName = @p0", Tag & "缺")))

            Dim id As String = RaiseCall(s, "键盘失灵")
            SavePopup(s, "LogEdit.aspx?JobID=" & id, "txtDate", "昨天")
            Assert.AreEqual("日期未输入", s.Text("divError"))
            Assert.IsFalse(Saved(s))
        End Sub

        <Test()> Public Sub SuppliersStatusesAndProblemsInUseAreNotDeleted()
            Dim s As WebSession = WebSession.LogIn()
            SavePopup(s, "SIEdit.aspx", "txtName", Tag & "用供", "txtContact", "c", "txtPhone", "1", "txtEmail", "c@example.com")
            SavePopup(s, "statusedit.aspx", "txtName", Tag & "用状")
            SavePopup(s, "ProblemCatEdit.aspx", "txtName", Tag & "用类")
            SavePopup(s, "ProblemSubCatEdit.aspx?CatID=" & CStr(SiteDb.Scalar("SELECT CatID FROM ProblemCats WHERE CatName = @p0", Tag & "用类")), "txtName", Tag & "用题")
            Try
                InUseAreKept(s)
            Finally
                ' These rows come first in the lists of every call being raised, so they go at once.
                SiteDb.Query("DELETE FROM Jobs WHERE ComputerName = @p0 AND SID IN (SELECT SID FROM SI WHERE SIName LIKE @p1)", ComputerName, Tag & "%")
                RemoveTagged()
            End Try
        End Sub

        Private Sub InUseAreKept(ByVal s As WebSession)
            s.GetPage(Root & "JobEdit.aspx?ComputerID=" & ComputerID)
            s.SelectText("cboSI", Tag & "用供")
            s.SelectText("cboStatus", Tag & "用状")
            s.SelectText("cboProblem", Tag & "用题")
            s.Click("cmdSave")
            Assert.IsTrue(Saved(s), s.Text("divError"))

            s.GetPage(Root & "si.aspx")
            TickRow(s, "dgItems", Tag & "用供")
            s.PostBack("cmdDelete")
            Assert.AreEqual("删除服务供货商 '" & Tag & "用供' 被拒绝。 有服务纪录属於这服务供货商。", s.Text("divError"))
            s.GetPage(Root & "status.aspx")
            TickRow(s, "dgItems", Tag & "用状")
            s.PostBack("cmdDelete")
            Assert.AreEqual("删除服务记录状态 '" & Tag & "用状' 被拒绝。 有服务纪录属於这状态。", s.Text("divError"))
            s.GetPage(Root & "Problems.aspx")
            TickRow(s, "dgItems", Tag & "用类")
            s.PostBack("cmdDelete")
            Assert.AreNotEqual("", s.Text("divError"), "the database keeps a problem that a call names")
            CollectionAssert.Contains(Column(s, "dgItems", 1), Tag & "用类")
        End Sub

        <Test()> Public Sub AUserWithoutHelpDeskRightsIsRefused()
            Dim s As WebSession = UserWith()
            s.GetPage(Root & "Job.aspx")
            Assert.Throws(Of ArgumentException)(Sub() Follow(s, "新增服务记录"))
            Dim refusals(,) As String = {
                {"JobEdit.aspx", "新增服务记录被拒绝"}, {"JobEdit.aspx?JobID=999999", "修改服务记录被拒绝"},
                {"LogEdit.aspx?JobID=1", "编辑服务记录被拒绝"}, {"AddSolution.aspx?JobID=1", "新增解决方案至服务记录被拒绝"},
                {"ProblemCatEdit.aspx", "新增问题种类记录被拒绝"}, {"ProblemSubCatEdit.aspx?SubCatID=1", "修改问题记录被拒绝"},
                {"SolutionCatEdit.aspx?CatID=1", "修改解决方案种类记录被拒绝"}, {"SolutionSubCatEdit.aspx", "新增解决方案记录被拒绝"},
                {"SIEdit.aspx", "新增服务供货商记录被拒绝"}, {"statusedit.aspx?StatusID=1", "修改服务记录状态被拒绝"}}
            For i As Integer = 0 To refusals.GetLength(0) - 1
                s.GetPage(Root & refusals(i, 0))
                Assert.AreEqual(refusals(i, 1), s.Text("divError"), refusals(i, 0))
                Assert.IsFalse(s.Html.Contains("id=""cmdSave"""), refusals(i, 0))
            Next
            For Each list As String In {"si.aspx", "status.aspx", "Problems.aspx", "Solutions.aspx"}
                s.GetPage(Root & list)
                Assert.AreEqual("", s.Text("divError"), list)
                Assert.IsFalse(s.Html.Contains("id=""trNew""") OrElse s.Html.Contains("id=""cmdDelete"""), list)
            Next
        End Sub

        <Test()> Public Sub EachCataloguePageAsksForItsOwnRight()
            Dim s As WebSession = UserWith(Task.SIAdd, Task.CallStatusEdit, Task.CallStatusDelete, Task.ProblemCatEdit, Task.SolutionCatEdit)
            s.GetPage(Root & "SIEdit.aspx")
            Assert.AreEqual("", s.Text("divError"), "adding a supplier asks for SIAdd")
            Assert.IsTrue(s.Html.Contains("id=""cmdSave"""))
            s.GetPage(Root & "status.aspx")
            Assert.IsTrue(s.Html.Contains("id=""cmdDelete"""), "the delete row asks for CallStatusDelete")
            Assert.IsNotNull(s.Doc.DocumentNode.SelectSingleNode("//a[contains(@href,'statusedit.aspx?StatusID=')]"), "status links ask for CallStatusEdit")
            For Each list As String In {"Problems.aspx", "Solutions.aspx"}
                s.GetPage(Root & list)
                Dim category As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//table[@id='dgItems']//a[contains(@href,'__doPostBack')]")
                ClickLink(s, "dgItems", category.InnerText.Trim)
                Assert.IsTrue(s.Html.Contains("id=""tblSubCat"""), list & ": the items of a category ask for the catalogue's edit right")
            Next
        End Sub

        <Test()> Public Sub ARightWithdrawnAfterThePageWasShownRefusesTheDelete()
            Dim s As WebSession = UserWith(Task.SIDelete, Task.CallStatusDelete, Task.ProblemCatDelete, Task.SolutionCatDelete, Task.ServiceCallEdit)
            Dim id As String = RaiseCall(WebSession.LogIn(), "鼠标失灵")
            Dim pages(,) As String = {
                {"si.aspx", "cmdDelete", "删除服务供货商被拒绝"}, {"status.aspx", "cmdDelete", "删除服务记录状态被拒绝"},
                {"Problems.aspx", "cmdDelete", "删除问题种类被拒绝"}, {"Solutions.aspx", "cmdDelete", "删除解决方案种类被拒绝"},
                {"JobLog.aspx?JobID=" & id, "cmdDeleteActivity", "删除服务记录被拒绝"}, {"JobLog.aspx?JobID=" & id, "cmdDeleteSolution", "删除解决方案被拒绝"}}
            Dim shown As New List(Of WebSession)
            For i As Integer = 0 To pages.GetLength(0) - 1
                Dim page As New WebSession
                page.Cookies.Add(s.Cookies.GetCookies(New Uri(WebSession.BaseUrl)))
                page.GetPage(Root & pages(i, 0))
                Assert.IsTrue(page.Html.Contains("id=""" & pages(i, 1) & """"), pages(i, 0))
                shown.Add(page)
            Next
            SiteDb.Query("DELETE FROM Permissions WHERE RoleID IN (SELECT RoleID FROM Roles WHERE RoleName LIKE @p0)", Tag & "%")
            For i As Integer = 0 To pages.GetLength(0) - 1
                shown(i).PostBack(pages(i, 1))
                Assert.AreEqual(pages(i, 2), shown(i).Text("divError"), pages(i, 0))
            Next
        End Sub

        <Test()> Public Sub AnExpiredAccountIsSentToTheExpiredPage()
            Dim s As WebSession = UserWith()
            SiteDb.Query("UPDATE Users SET Expired = 1 WHERE UserName LIKE @p0", Tag & "%")
            For Each list As String In {"si.aspx", "status.aspx", "Problems.aspx", "Solutions.aspx"}
                s.GetPage(Root & list)
                Assert.AreEqual(WebSession.BaseUrl & "expired.aspx", s.Url, list)
            Next
        End Sub

#End Region
    End Class
End Namespace
