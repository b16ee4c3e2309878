Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports HtmlAgilityPack

Namespace Web
    ''' <summary>
    ''' The catalogues of the cam site used as an administrator uses them: software and software groups
    ''' (/Software/, /oblevex/Software/), departments, machine types, peripherals with their brands and
    ''' categories, and sites with their IP ranges. Popups are opened at the address their link names;
    ''' what their script does on closing (ticking the opener's chkReload, filling its hidden boxes) is done
    ''' by the test. Software rows come only from scans, so the tests insert theirs with the site's own
    ''' login; everything else is made through the pages. Every row carries the fixture's tag and is removed
    ''' at the end.
    ''' </summary>
    <TestFixture()> _
    Public Class CatalogueTests
        Private Tag As String

        <OneTimeSetUp()> Public Sub MakeTag()
            Tag = "CAT" & Guid.NewGuid().ToString("N").Substring(0, 5).ToUpper
        End Sub

        <OneTimeTearDown()> Public Sub RemoveRows()
            Dim pattern As String = Tag & "%"
            SiteDb.Query("DELETE FROM Computers WHERE ComputerName LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM Software WHERE Description LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM SoftwareGroups WHERE GroupName LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM Depts WHERE DeptName LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM MachineTypes WHERE TypeName LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM Peripherals WHERE Description LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM Brands WHERE Brand LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM Cats WHERE Category LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM Sites WHERE SiteName LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM Users WHERE UserName LIKE @p0", pattern)
            SiteDb.Query("DELETE FROM Roles WHERE RoleName LIKE @p0", pattern)
        End Sub

#Region " Helpers "

        ''' <summary>A software title as a scan stores it; returns its SoftwareID.</summary>
        Private Function NewSoftware(ByVal Name As String, Optional ByVal CAL As Integer = -1) As Integer
            Dim id As Integer = New Random().Next(5000000, 5999999)
            SiteDb.Query("INSERT INTO Software (SoftwareID, Description, Version, Approved, CAL, ShowOnComputer) VALUES (@p0, @p1, '1.0', @p2, @p3, 1)",
                id, Tag & Name, If(CAL >= 0, 1, 0), Math.Max(CAL, 0))
            Return id
        End Function

        ''' <summary>Fills a popup (field, value, ...; a Boolean ticks or clears a box), saves it; True when it saved and closes.</summary>
        Private Shared Function Save(ByVal s As WebSession, ByVal Page As String, ByVal ParamArray Fields() As Object) As Boolean
            If Page <> "" Then s.GetPage(Page)
            For i As Integer = 0 To Fields.Length - 1 Step 2
                If TypeOf Fields(i + 1) Is Boolean Then s.Check(CStr(Fields(i)), CBool(Fields(i + 1))) Else s.SetField(CStr(Fields(i)), CStr(Fields(i + 1)))
            Next
            s.Click("cmdSave")
            Return Saved(s)
        End Function

        ''' <summary>A popup that saved ticked chkClose: its script then reloads the opener and closes it.</summary>
        Private Shared Function Saved(ByVal s As WebSession) As Boolean
            Return s.Fields.ContainsKey("chkClose")
        End Function

        ''' <summary>The list reloaded as a popup's script (or a filter popup) does: chkReload ticked and the form posted.</summary>
        Private Shared Sub Reload(ByVal s As WebSession)
            s.Check("chkReload", True)
            s.PostBack("")
        End Sub

        ''' <summary>The rendered cells of the first grid row that has a cell reading Text; Nothing when there is none.</summary>
        Private Shared Function Row(ByVal s As WebSession, ByVal Text As String, Optional ByVal Grid As String = "dgItems") As String()
            For Each r As String() In s.Rows(Grid)
                If Array.IndexOf(r, Text) >= 0 Then Return r
            Next
            Return Nothing
        End Function

        ''' <summary>The name of an input (the first, or the first of a type) in the grid row that has a cell reading Text.</summary>
        Private Shared Function Box(ByVal s As WebSession, ByVal Text As String, Optional ByVal Type As String = "checkbox", Optional ByVal Grid As String = "dgItems") As String
            Dim input As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//table[@id='" & Grid & "']//tr[td[normalize-space(.)='" & Text & "']]//input[@type='" & Type & "']")
            If input Is Nothing Then Throw New ArgumentException("no row " & Text & " in " & Grid & " of " & s.Url)
            Return input.GetAttributeValue("name", "")
        End Function

        Private Shared Sub Tick(ByVal s As WebSession, ByVal ParamArray Texts() As String)
            For Each t As String In Texts
                s.Fields(Box(s, t)) = "on"
            Next
        End Sub

        ''' <summary>Opens a list, ticks rows and runs one of its action links; returns the message shown.</summary>
        Private Shared Function Act(ByVal s As WebSession, ByVal Page As String, ByVal Action As String, ByVal ParamArray Texts() As String) As String
            If Page <> "" Then s.GetPage(Page)
            Tick(s, Texts)
            s.PostBack(Action)
            Return s.Text("divError")
        End Function

        Private Function Id(ByVal Table As String, ByVal Key As String, ByVal NameColumn As String, ByVal Name As String) As Integer
            Return CInt(SiteDb.Scalar("SELECT " & Key & " FROM " & Table & " WHERE " & NameColumn & " = @p0", Tag & Name))
        End Function

        ''' <summary>A department made through its popup; returns its DeptID.</summary>
        Private Function AddDept(ByVal s As WebSession, ByVal Name As String) As Integer
            Assert.IsTrue(Save(s, "Departments/Edit.aspx", "txtName", Tag & Name), s.Text("divError"))
            Return Id("Depts", "DeptID", "DeptName", Name)
        End Function

        ''' <summary>An authorised software group made through its popup; returns its GroupID.</summary>
        Private Function AddGroup(ByVal s As WebSession, ByVal Name As String, ByVal CAL As Integer) As Integer
            Assert.IsTrue(Save(s, "Software/Group.aspx", "txtName", Tag & Name, "chkAuthorized", True, "txtCAL", CAL))
            Return Id("SoftwareGroups", "GroupID", "GroupName", Name)
        End Function

        ''' <summary>A site made through its page; returns its SiteID.</summary>
        Private Function AddSite(ByVal s As WebSession, ByVal Name As String) As Integer
            Assert.IsTrue(Save(s, "Sites/Edit.aspx", "txtName", Tag & Name, "txtAddress", "长街1号"), s.Text("divError"))
            Return Id("Sites", "SiteID", "SiteName", Name)
        End Function

        ''' <summary>Adds an IP range to a site through its popup; True when it saved.</summary>
        Private Shared Function AddRange(ByVal s As WebSession, ByVal Site As Integer, ByVal IP As String, ByVal Mask As String) As Boolean
            s.GetPage("Sites/IPRangeEdit.aspx?SiteID=" & Site)
            For i As Integer = 0 To 3
                s.SetField("txtIP" & (i + 1), IP.Split("."c)(i))
                s.SetField("cboMask" & (i + 1), Mask.Split("."c)(i))
            Next
            Return Save(s, "")
        End Function

        ''' <summary>A user of a role holding exactly these tasks (cam's Task numbers), logged in.</summary>
        Private Function UserWith(ByVal ParamArray Tasks() As Integer) As WebSession
            Dim uid As Integer = New Random().Next(20000, 32000)
            Dim hash As String = BitConverter.ToString(System.Security.Cryptography.SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes("pw"))).Replace("-", "")
            SiteDb.Query("INSERT INTO Roles (RoleID, RoleName) VALUES (@p0, @p1)", uid, Tag & "r" & uid)
            SiteDb.Query("INSERT INTO Users (UserID, UserName, DisplayName, Pwd, Expired) VALUES (@p0, @p1, @p1, @p2, 0)", uid, Tag & "u" & uid, hash)
            SiteDb.Query("INSERT INTO RoleMembers (RoleID, MemberID) VALUES (@p0, @p0)", uid)
            For Each t As Integer In Tasks
                SiteDb.Query("INSERT INTO Permissions (RoleID, TaskID) VALUES (@p0, @p1)", uid, t)
            Next
            Return WebSession.LogIn(Tag & "u" & uid, "pw")
        End Function

        Private Const SoftwareEdit As Integer = 22, SoftwareDelete As Integer = 23, DepartmentAdd As Integer = 31

#End Region

        <Test()> Public Sub TheMenuOpensEachCatalogue()
            Dim s As WebSession = WebSession.LogIn()
            Dim links(,) As String = {{"软件", "软件"}, {"软件组", "软件群组"}, {"部门", "部门"}, {"计算机类型", "计算机类型"},
                                      {"外设", "外设"}, {"外设品牌", "外设品牌"}, {"外设种类", "外设种类"}, {"地点", "地点"}}
            For i As Integer = 0 To links.GetLength(0) - 1
                s.GetPage("default.aspx")
                Dim a As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//a[normalize-space(.)='" & links(i, 0) & "']")
                s.GetPage(a.GetAttributeValue("href", ""))
                Assert.AreEqual(200, s.Status, links(i, 0))
                Assert.AreEqual(links(i, 1), s.Doc.DocumentNode.SelectSingleNode("//h3").InnerText.Trim, links(i, 0))
                Assert.AreEqual("", s.Text("divError"), links(i, 0))
            Next
        End Sub

#Region " Software "

        <Test()> Public Sub FindSoftwareByNameAndBySearchOption()
            NewSoftware(" 查文字", 3)
            NewSoftware(" 查绘图")
            Dim s As WebSession = WebSession.LogIn()
            s.GetPage("Software/Search.aspx")
            s.SetField("txtDescription", Tag & " 查")
            s.Click("cmdSearch")
            Assert.AreEqual("发现 2个纪录.", s.Text("lblResult"))
            Assert.AreEqual("3", Row(s, Tag & " 查文字")(7), "licences bought")

            ' The advanced search sets the option box and ticks chkFind (3: software with licences bought).
            s.SetField("txtOption", "3")
            s.Check("chkFind", True)
            s.PostBack("")
            Assert.AreEqual("发现 1个纪录.", s.Text("lblResult"))
            Assert.IsNotNull(Row(s, Tag & " 查文字"))
        End Sub

        <Test()> Public Sub EditASoftwareTitle()
            Dim sid As Integer = NewSoftware(" 编辑")
            Dim s As WebSession = WebSession.LogIn()
            Dim page As String = "Software/Edit.aspx?SoftwareID=" & sid
            s.GetPage(page)
            Assert.AreEqual(Tag & " 编辑", s.Fields("txtName"))
            Assert.IsTrue(Save(s, "", "txtName", Tag & " 编辑二", "txtVersion", "9.1", "chkAuthorized", True, "txtCAL", "12", "chkShownOnComputer", False))

            s.GetPage(page)
            Assert.AreEqual(Tag & " 编辑二", s.Fields("txtName"))
            Assert.AreEqual("9.1", s.Fields("txtVersion"))
            Assert.AreEqual("12", s.Fields("txtCAL"))
            Assert.IsTrue(s.Fields.ContainsKey("chkAuthorized"))
            Assert.IsFalse(s.Fields.ContainsKey("chkShownOnComputer"))
            s.GetPage("Software/Search.aspx?SoftwareID=" & sid)
            Assert.AreEqual("12", Row(s, Tag & " 编辑二")(7))
        End Sub

        <Test()> Public Sub DeleteSoftware()
            NewSoftware(" 删除")
            Dim s As WebSession = WebSession.LogIn()
            Act(s, "Software/Search.aspx?name=" & Tag, "cmdDelete", Tag & " 删除")
            Assert.IsNull(Row(s, Tag & " 删除"))
            Assert.AreEqual(0, CInt(SiteDb.Scalar("SELECT COUNT(*) FROM Software WHERE Description = @p0", Tag & " 删除")))
        End Sub

        <Test()> Public Sub AuthoriseAndForbidSoftwareAndGroups()
            Dim sid As Integer = NewSoftware(" 授权")
            Dim s As WebSession = WebSession.LogIn()
            Dim gid As Integer = AddGroup(s, " 授权组", 0)
            Dim list As String = "Software/Search.aspx?SoftwareID=" & sid
            Act(s, list, "cmdAuthorized", Tag & " 授权")
            Assert.IsTrue(CBool(SiteDb.Scalar("SELECT Approved FROM Software WHERE SoftwareID = @p0", sid)))
            Assert.AreEqual("没限制", Row(s, Tag & " 授权")(7), "authorised with no licence count")
            Act(s, list, "cmdDeauthorize", Tag & " 授权")
            Assert.IsFalse(CBool(SiteDb.Scalar("SELECT Approved FROM Software WHERE SoftwareID = @p0", sid)))

            Act(s, "oblevex/Software/GroupSearch.aspx", "cmdDeauthorize", Tag & " 授权组")
            Assert.IsFalse(CBool(SiteDb.Scalar("SELECT Approved FROM SoftwareGroups WHERE GroupID = @p0", gid)))
            Act(s, "", "cmdAuthorized", Tag & " 授权组")
            Assert.IsTrue(CBool(SiteDb.Scalar("SELECT Approved FROM SoftwareGroups WHERE GroupID = @p0", gid)))
        End Sub

        ''' <summary>The list's "group" link opens GroupIt for the ids its ticked rows carry.</summary>
        Private Shared Sub OpenGroupIt(ByVal s As WebSession, ByVal ParamArray Names() As String)
            Dim ids As New List(Of String)
            For Each n As String In Names
                ids.Add(s.Doc.DocumentNode.SelectSingleNode("//table[@id='dgItems']//tr[td[normalize-space(.)='" & n & "']]//*[@sid]").GetAttributeValue("sid", ""))
            Next
            s.GetPage("oblevex/Software/GroupIt.aspx?id=" & String.Join(",", ids.ToArray()))
        End Sub

        <Test()> Public Sub PutTickedSoftwareIntoANewGroupThenIntoAnExistingOne()
            Dim a As Integer = NewSoftware(" 甲"), b As Integer = NewSoftware(" 乙"), c As Integer = NewSoftware(" 丙")
            Dim s As WebSession = WebSession.LogIn()
            s.GetPage("Software/Search.aspx?name=" & Tag)
            OpenGroupIt(s, Tag & " 甲", Tag & " 乙")
            Assert.IsTrue(Save(s, "", "cboGroups", "0", "txtGroupName", Tag & " 新组", "txtCAL", "5", "chkApproved", True), s.Text("divError"))
            Dim gid As Integer = Id("SoftwareGroups", "GroupID", "GroupName", " 新组")
            Assert.AreEqual(5, CInt(SiteDb.Scalar("SELECT CAL FROM SoftwareGroups WHERE GroupID = @p0", gid)))

            s.GetPage("Software/Search.aspx?name=" & Tag)
            OpenGroupIt(s, Tag & " 丙")
            s.SelectText("cboGroups", Tag & " 新组")
            Assert.IsTrue(Save(s, ""))
            s.GetPage("Software/Search.aspx?GroupID=" & gid)
            Assert.AreEqual("发现 3个纪录.", s.Text("lblResult"))
            Assert.AreEqual(Tag & " 新组", Row(s, Tag & " 丙")(10))
        End Sub

        <Test()> Public Sub RemoveSoftwareFromItsGroup()
            Dim a As Integer = NewSoftware(" 分甲"), b As Integer = NewSoftware(" 分乙")
            Dim s As WebSession = WebSession.LogIn()
            Dim gid As Integer = AddGroup(s, " 分组", 0)
            SiteDb.Query("UPDATE Software SET GroupID = @p0 WHERE SoftwareID IN (@p1, @p2)", gid, a, b)
            Act(s, "Software/Search.aspx?GroupID=" & gid, "cmdUngroup", Tag & " 分甲")
            Assert.IsNull(Row(s, Tag & " 分甲"))
            Assert.IsNotNull(Row(s, Tag & " 分乙"))
            Assert.IsTrue(IsDBNull(SiteDb.Scalar("SELECT GroupID FROM Software WHERE SoftwareID = @p0", a)))
        End Sub

        <Test()> Public Sub ListAddAndEditSoftwareGroups()
            Dim s As WebSession = WebSession.LogIn()
            Dim gid As Integer = AddGroup(s, " 群组甲", 8)
            s.GetPage("oblevex/Software/GroupSearch.aspx")
            Assert.AreEqual("8", Row(s, Tag & " 群组甲")(4), "licences bought")

            s.GetPage("Software/Group.aspx?GroupID=" & gid)
            Assert.AreEqual(Tag & " 群组甲", s.Fields("txtName"))
            Assert.IsTrue(Save(s, "", "txtName", Tag & " 群组乙", "txtCAL", "6"))
            s.GetPage("oblevex/Software/GroupSearch.aspx")
            Assert.IsNull(Row(s, Tag & " 群组甲"))
            Assert.AreEqual("6", Row(s, Tag & " 群组乙")(4))
        End Sub

        <Test()> Public Sub SplitASoftwareTitlesAndAGroupsLicencesAcrossDepartments()
            Dim s As WebSession = WebSession.LogIn()
            Dim sid As Integer = NewSoftware(" 分配", 5)
            Dim gid As Integer = AddGroup(s, " 分配组", 4)
            AddDept(s, " 部一")
            AddDept(s, " 部二")
            Dim page As String = "Software/softwareDeptCAL.aspx?id=" & sid
            s.GetPage(page)
            Assert.AreEqual(Tag & " 分配", s.Text("lblSoftware"))
            Assert.AreEqual("5", s.Text("lblCAL"))
            s.SetField(Box(s, Tag & " 部一", "text"), "3")
            s.SetField(Box(s, Tag & " 部二", "text"), "2")
            Assert.IsTrue(Save(s, ""), s.Text("divError"))
            s.GetPage(page)
            Assert.AreEqual("5", s.Text("lblAllocated"), "the licences now allocated")
            Assert.AreEqual("3", s.Fields(Box(s, Tag & " 部一", "text")))

            ' More than were bought is refused and nothing changes.
            s.SetField(Box(s, Tag & " 部一", "text"), "4")
            Assert.IsFalse(Save(s, ""))
            Assert.AreEqual("部门软件许可证分配数量是6但可用许可证数量是5. 請重新分配再贮存。", s.Text("divError"))
            Assert.AreEqual(3, CInt(SiteDb.Scalar("SELECT SUM(CAL) FROM DeptCal WHERE SoftwareID = @p0 AND DeptID = @p1", sid, Id("Depts", "DeptID", "DeptName", " 部一"))))

            page = "Software/DeptCAL4SoftwareGroup.aspx?id=" & gid
            s.GetPage(page)
            Assert.AreEqual(Tag & " 分配组", s.Text("lblSoftwareGroup"))
            s.SetField(Box(s, Tag & " 部二", "text"), "4")
            Assert.IsTrue(Save(s, ""), s.Text("divError"))
            s.GetPage(page)
            Assert.AreEqual("4", s.Text("lblAllocated"))
            Assert.AreEqual("4", s.Fields(Box(s, Tag & " 部二", "text")))
        End Sub

#End Region

#Region " Departments and machine types "

        ''' <summary>Adds, lists, renames and deletes a row of a list with a one-name popup (departments, machine types, brands, categories).</summary>
        Private Sub AddEditAndDelete(ByVal s As WebSession, ByVal List As String, ByVal Popup As String, ByVal IdQuery As String, ByVal IdOf As Func(Of String, Integer))
            Assert.IsTrue(Save(s, Popup, "txtName", Tag & " 新"), List & ": " & s.Text("divError"))
            s.GetPage(List)
            Assert.IsNotNull(Row(s, Tag & " 新"), List)
            Assert.IsTrue(Save(s, Popup & "?" & IdQuery & "=" & IdOf(" 新"), "txtName", Tag & " 改"), List)
            s.GetPage(List)
            Assert.IsNull(Row(s, Tag & " 新"), List)
            Assert.AreEqual("", Act(s, "", "cmdDelete", Tag & " 改"), List)
            Assert.IsNull(Row(s, Tag & " 改"), List)
        End Sub

        <Test()> Public Sub ListAddEditAndDeleteADepartment()
            AddEditAndDelete(WebSession.LogIn(), "Departments/Search.aspx", "Departments/Edit.aspx", "DeptID", Function(n) Id("Depts", "DeptID", "DeptName", n))
        End Sub

        <Test()> Public Sub ListAddEditAndDeleteAMachineType()
            AddEditAndDelete(WebSession.LogIn(), "MachineTypes/Search.aspx", "MachineTypes/Edit.aspx", "TypeID", Function(n) Id("MachineTypes", "TypeID", "TypeName", n))
        End Sub

        <Test()> Public Sub ADepartmentsLicencesOverAllLicensedSoftwareAndGroups()
            Dim s As WebSession = WebSession.LogIn()
            Dim sid As Integer = NewSoftware(" 部门软件", 6)
            AddGroup(s, " 部门组", 3)
            Dim other As Integer = AddDept(s, " 其他部"), mine As Integer = AddDept(s, " 本部")
            s.GetPage("Departments/DeptCAL.aspx?id=" & other)
            s.SetField(Box(s, Tag & " 部门软件", "text"), "2")
            s.Click("cmdSave")

            Dim page As String = "Departments/DeptCAL.aspx?id=" & mine
            s.GetPage(page)
            Assert.AreEqual(Tag & " 本部", s.Text("lblDeptName"))
            ' Bought, allocated to other departments, still free.
            Assert.AreEqual("6|2|4", String.Join("|", Row(s, Tag & " 部门软件"), 2, 3))
            s.SetField(Box(s, Tag & " 部门软件", "text"), "4")
            s.SetField(Box(s, Tag & " 部门组 **", "text"), "1")
            s.Click("cmdSave")
            s.GetPage(page)
            Assert.AreEqual("4", s.Fields(Box(s, Tag & " 部门软件", "text")))
            Assert.AreEqual("1", s.Fields(Box(s, Tag & " 部门组 **", "text")))
            s.GetPage("Departments/Search.aspx")
            Assert.AreEqual("2", Row(s, Tag & " 本部")(4), "licence rows of the department")
        End Sub

#End Region

#Region " Peripherals "

        <Test()> Public Sub ListAndFilterPeripherals()
            Dim s As WebSession = WebSession.LogIn()
            Assert.IsTrue(Save(s, "Peripherals/EditBrand.aspx", "txtName", Tag & " 品牌"))
            Dim brand As String = s.Fields("txtBrandID")
            Assert.IsTrue(Save(s, "Peripherals/EditCat.aspx", "txtName", Tag & " 种类二"))
            Assert.IsTrue(Save(s, "Peripherals/EditCat.aspx", "txtName", Tag & " 种类"))
            Dim cat As String = s.Fields("txtCatID")
            For Each d As String In {"甲型", "乙型"}
                s.GetPage("Peripherals/Edit.aspx")
                s.SelectText("cboBrands", Tag & " 品牌")
                s.SelectText("cboCats", Tag & If(d = "甲型", " 种类", " 种类二"))
                Assert.IsTrue(Save(s, "", "txtDescription", d))
            Next

            ' The brands list counts them and links to the list of that brand.
            s.GetPage("Peripherals/brands.aspx")
            Assert.AreEqual("2", Row(s, Tag & " 品牌")(2))
            s.GetPage("Peripherals/Search.aspx?BrandID=" & brand)
            Assert.AreEqual("发现 2 个纪录", s.Text("lblResult"))
            ' The filter popup writes the list's hidden boxes and reloads it.
            s.SetField("txtCatID", cat)
            Reload(s)
            Assert.AreEqual("发现 1 个纪录", s.Text("lblResult"))
            Assert.IsNotNull(Row(s, Tag & " 品牌 甲型 " & Tag & " 种类"))
            s.SetField("txtCatID", "0")
            s.SetField("txtDescription", "乙型")
            Reload(s)
            Assert.AreEqual("发现 1 个纪录", s.Text("lblResult"))
        End Sub

        <Test()> Public Sub AddEditAndDeleteAPeripheralWithANewBrand()
            Dim s As WebSession = WebSession.LogIn()
            Dim popup As New WebSession
            popup.Cookies.Add(s.Cookies.GetCookies(New Uri(WebSession.BaseUrl)))
            s.GetPage("Peripherals/Edit.aspx")
            ' "新增品牌" opens EditBrand; saved, it hands the new id to this popup's txtBrandID and posts it.
            Assert.AreEqual("EditBrand.aspx", HttpUtility.HtmlDecode(s.Find("lnkNewBrand").GetAttributeValue("href", "")).Split("'"c)(1))
            Assert.IsTrue(Save(popup, "Peripherals/EditBrand.aspx", "txtName", Tag & " 新牌"))
            s.SetField("txtBrandID", popup.Fields("txtBrandID"))
            s.PostBack("")
            Assert.AreEqual(popup.Fields("txtBrandID"), s.Fields("cboBrands"))
            Assert.IsTrue(Save(s, "", "txtDescription", "投影"))
            Dim pid As String = s.Fields("txtPeripheralID")
            Assert.AreNotEqual("0", pid, "the new id, for a computer's peripheral page that opened it")

            Assert.IsTrue(Save(s, "Peripherals/Edit.aspx?PeripheralID=" & pid, "txtDescription", "投影二"))
            Dim name As String = Tag & " 新牌 投影二 " & s.Find("cboCats").SelectSingleNode("option[@selected]").InnerText.Trim
            s.GetPage("Peripherals/Search.aspx?BrandID=" & popup.Fields("txtBrandID"))
            Assert.IsNotNull(Row(s, name))
            Act(s, "", "cmdDelete", name)
            Assert.AreEqual("发现 0 个纪录", s.Text("lblResult"))
        End Sub

        <Test()> Public Sub ListAddEditAndDeleteBrandsAndCategories()
            Dim s As WebSession = WebSession.LogIn()
            AddEditAndDelete(s, "Peripherals/brands.aspx", "Peripherals/EditBrand.aspx", "BrandID", Function(n) Id("Brands", "BrandID", "Brand", n))
            AddEditAndDelete(s, "Peripherals/cats.aspx", "Peripherals/EditCat.aspx", "CatID", Function(n) Id("Cats", "CatID", "Category", n))
        End Sub

#End Region

#Region " Sites "

        <Test()> Public Sub AddASiteThenEditIt()
            Dim s As WebSession = WebSession.LogIn()
            Dim site As Integer = AddSite(s, " 地点")
            Dim a As HtmlNode = s.Doc.DocumentNode.SelectSingleNode("//a[normalize-space(.)='" & Tag & " 地点']")
            Assert.AreEqual("Edit.aspx?SiteID=" & site, a.GetAttributeValue("href", ""), "the site list of the page")
            s.GetPage("Sites/" & a.GetAttributeValue("href", ""))
            Assert.AreEqual("长街1号", s.Fields("txtAddress"))
            Assert.IsTrue(Save(s, "", "txtName", Tag & " 地点二", "txtAddress", "短街2号"))
            s.GetPage("Sites/Edit.aspx?SiteID=" & site)
            Assert.AreEqual(Tag & " 地点二", s.Fields("txtName"))
            Assert.AreEqual("短街2号", s.Fields("txtAddress"))
        End Sub

        <Test()> Public Sub ListAddAndDeleteASitesIPRanges()
            Dim s As WebSession = WebSession.LogIn()
            Dim site As Integer = AddSite(s, " 网段")
            Dim net As String = "10." & New Random().Next(100, 250) & "." & New Random().Next(0, 250)
            Dim list As New WebSession
            list.Cookies.Add(s.Cookies.GetCookies(New Uri(WebSession.BaseUrl)))
            list.GetPage("Sites/IPRange.aspx?SiteID=" & site)
            Assert.AreEqual(Tag & " 网段", list.Text("lblSite"))
            StringAssert.Contains("IPRangeEdit.aspx?SiteID=", list.Find("lnkAdd").GetAttributeValue("href", ""))

            Assert.IsTrue(AddRange(s, site, net & ".0", "255.255.255.0"))
            ' A mask ends at its first octet under 255.
            Assert.IsTrue(AddRange(s, site, net & ".128", "255.255.0.255"))
            Reload(list)
            Assert.AreEqual("255.255.255.0", Row(list, net & ".0")(2))
            Assert.AreEqual("255.255.0.0", Row(list, net & ".128")(2))
            ' Two deletes one after the other on the same page.
            Assert.AreEqual("", Act(list, "", "cmdDelete", net & ".0"))
            Assert.AreEqual("", Act(list, "", "cmdDelete", net & ".128"))
            Assert.AreEqual(1, list.Rows("dgItems").Count, "only the header is left")
        End Sub

        <Test()> Public Sub AScanFromAnAddressInARangeIsGivenThatSite()
            Dim s As WebSession = WebSession.LogIn()
            Dim site As Integer = AddSite(s, " 扫瞄点")
            ' The Agent of this test posts from 127.0.0.2, an address no other range names.
            Assert.IsTrue(AddRange(s, site, "127.0.0.2", "255.255.255.255"), s.Text("divError"))
            Dim body As String = "ComputerName=" & HttpUtility.UrlEncode(Tag & "-PC") & "&SerialNo=&ProductSuite=&BIOSVersion=&MachineType=1" &
                "&Processor=CPU&Drive=C&DriveType=Fixed&DriveSpace=10+MB+&EmptySpace=5+MB+&App=" & HttpUtility.UrlEncode(Tag & " 扫瞄软件") & "&AppVersion=1+"
            Dim target As New Uri(WebSession.BaseUrl & "scanner/process.aspx")
            Using client As New TcpClient(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 0))
                client.Connect(IPAddress.Loopback, target.Port)
                Dim data() As Byte = Encoding.UTF8.GetBytes(body)
                Dim head() As Byte = Encoding.ASCII.GetBytes("POST " & target.AbsolutePath & " HTTP/1.0" & vbCrLf & "Host: " & target.Authority & vbCrLf &
                    "Content-Type: application/x-www-form-urlencoded" & vbCrLf & "Content-Length: " & data.Length & vbCrLf & vbCrLf)
                Dim st As NetworkStream = client.GetStream()
                st.Write(head, 0, head.Length)
                st.Write(data, 0, data.Length)
                Dim reply As String = New StreamReader(st, Encoding.UTF8).ReadToEnd()
                StringAssert.StartsWith("HTTP/1.1 200", reply)
            End Using
            Assert.AreEqual(CStr(site), Convert.ToString(SiteDb.Scalar("SELECT SiteID FROM Computers WHERE ComputerName = @p0", Tag & "-PC")))
        End Sub

#End Region

#Region " Rules "

        <Test()> Public Sub ANameInUseIsRefusedInEachCatalogue()
            Dim s As WebSession = WebSession.LogIn()
            Dim popups(,) As String = {
                {"Departments/Edit.aspx", "部门名称已经存在。"}, {"MachineTypes/Edit.aspx", "计算机类型名称已经存在"},
                {"Peripherals/EditBrand.aspx", "品牌名称已经存在"}, {"Peripherals/EditCat.aspx", "外设名称已经存在"},
                {"Sites/Edit.aspx", "地点名称已经存在"}, {"Software/Group.aspx", ""}}
            For i As Integer = 0 To popups.GetLength(0) - 1
                Assert.IsTrue(Save(s, popups(i, 0), "txtName", Tag & " 同名"), popups(i, 0))
                Assert.IsFalse(Save(s, popups(i, 0), "txtName", Tag.ToLower & " 同名"), popups(i, 0) & ": names are compared without case")
                If popups(i, 1) <> "" Then Assert.AreEqual(popups(i, 1), s.Text("divError"), popups(i, 0))
            Next
            Assert.AreEqual(1, CInt(SiteDb.Scalar("SELECT COUNT(*) FROM SoftwareGroups WHERE GroupName LIKE @p0", Tag & " 同名")))

            ' A software title renamed to one that exists.
            NewSoftware(" 同名")
            Dim sid As Integer = NewSoftware(" 另名")
            Assert.IsFalse(Save(s, "Software/Edit.aspx?SoftwareID=" & sid, "txtName", Tag & " 同名"))
            Assert.AreEqual("软件已经存在", s.Text("divError"))
            ' An IP range that a site has already.
            Dim site As Integer = Id("Sites", "SiteID", "SiteName", " 同名")
            Dim net As String = "10.99." & New Random().Next(0, 250) & ".0"
            Assert.IsTrue(AddRange(s, site, net, "255.255.255.0"))
            Assert.IsFalse(AddRange(s, site, net, "255.255.0.0"))
            Assert.AreEqual("IP范围已经存在", s.Text("divError"))
        End Sub

        <Test()> Public Sub WhatIsInUseIsNotDeleted()
            Dim s As WebSession = WebSession.LogIn()
            Dim sid As Integer = NewSoftware(" 在用")
            Dim dept As Integer = AddDept(s, " 在用部")
            Assert.IsTrue(Save(s, "MachineTypes/Edit.aspx", "txtName", Tag & " 在用型"))
            Dim gid As Integer = AddGroup(s, " 在用组", 0)
            SiteDb.Query("UPDATE Software SET GroupID = @p0 WHERE SoftwareID = @p1", gid, sid)
            Assert.IsTrue(Save(s, "Peripherals/EditBrand.aspx", "txtName", Tag & " 在用牌"))
            Dim brand As String = s.Fields("txtBrandID")
            s.GetPage("Peripherals/Edit.aspx")
            s.SelectText("cboBrands", Tag & " 在用牌")
            Assert.IsTrue(Save(s, "", "txtDescription", "在用"))
            Dim pid As String = s.Fields("txtPeripheralID")
            Dim peripheral As String = Tag & " 在用牌 在用 " & s.Find("cboCats").SelectSingleNode("option[@selected]").InnerText.Trim
            Dim cid As Integer = New Random().Next(800000, 899999)
            SiteDb.Query("INSERT INTO Computers (ComputerID, TypeID, DeptID, ComputerName, StatusID) SELECT @p0, @p1, @p2, @p3, MIN(StatusID) FROM ComputerStatuses",
                cid, Id("MachineTypes", "TypeID", "TypeName", " 在用型"), dept, Tag & "-USED")
            Try
                SiteDb.Query("INSERT INTO ComputerSoftware (ComputerID, SoftwareID) VALUES (@p0, @p1)", cid, sid)
                SiteDb.Query("INSERT INTO ComputerPeripherals (ComputerPeripheralID, ComputerID, PeripheralID) SELECT COALESCE(MAX(ComputerPeripheralID), 0) + 1, @p0, @p1 FROM ComputerPeripherals", cid, pid)
                Assert.AreEqual("删除软件 '" & Tag & " 在用' 被拒绝。 有计算机纪录包含这软件。", Act(s, "Software/Search.aspx?SoftwareID=" & sid, "cmdDelete", Tag & " 在用"))
                Assert.AreEqual("删除部门 '" & Tag & " 在用部' 被拒绝。 有计算机纪录属於这部门。", Act(s, "Departments/Search.aspx", "cmdDelete", Tag & " 在用部"))
                Assert.AreEqual("删除计算机类型 '" & Tag & " 在用型' 被拒绝。 有计算机纪录属於这计算机类型。", Act(s, "MachineTypes/Search.aspx", "cmdDelete", Tag & " 在用型"))
                Assert.AreEqual("删除软件群组 '" & Tag & " 在用组' 被拒绝。 有软件纪录属於这群组", Act(s, "oblevex/Software/GroupSearch.aspx", "cmdDelete", Tag & " 在用组"))
                Assert.AreEqual("删除品牌 '" & Tag & " 在用牌' 被拒绝。 有外设纪录属於这品牌。", Act(s, "Peripherals/brands.aspx", "cmdDelete", Tag & " 在用牌"))
                Assert.AreEqual("删除外设 '" & peripheral & "' 被拒绝。 有计算机纪录包含这外设.", Act(s, "Peripherals/Search.aspx?BrandID=" & brand, "cmdDelete", peripheral))
            Finally
                SiteDb.Query("DELETE FROM Computers WHERE ComputerID = @p0", cid)
            End Try
            ' The three machine types a scan reports are never offered for deleting.
            s.GetPage("MachineTypes/Search.aspx")
            For Each reserved As DataRow In SiteDb.Query("SELECT TypeName FROM MachineTypes WHERE TypeID < 4").Rows
                Assert.Throws(Of ArgumentException)(Sub() Box(s, CStr(reserved(0))), CStr(reserved(0)))
            Next
        End Sub

        <Test()> Public Sub WithoutItsRightAUserCanOnlyLook()
            Dim s As WebSession = UserWith()
            For Each list As String In {"Software/Search.aspx", "oblevex/Software/GroupSearch.aspx", "Departments/Search.aspx", "MachineTypes/Search.aspx",
                                        "Peripherals/Search.aspx", "Peripherals/brands.aspx", "Peripherals/cats.aspx", "Sites/IPRange.aspx?SiteID=1"}
                s.GetPage(list)
                Assert.AreEqual("", s.Text("divError"), list)
                For Each action As String In {"trNew", "trAddNew", "cmdDelete", "cmdAuthorized", "cmdDeauthorize", "trGroup", "cmdUngroup", "cmdShowOnComputer", "lnkAdd"}
                    Assert.IsFalse(s.Html.Contains("id=""" & action & """"), list & " offers " & action)
                Next
                Assert.IsNull(s.Doc.DocumentNode.SelectSingleNode("//table[@id='dgItems']//input[@type='checkbox']"), list)
            Next
            Dim refusals(,) As String = {
                {"Software/Edit.aspx?SoftwareID=1", "修改软件被拒绝"}, {"Software/Group.aspx", "新增软件群组被拒绝"},
                {"oblevex/Software/GroupIt.aspx?id=1", "修改软件群组被拒绝"}, {"Departments/Edit.aspx", "新增部门记录被拒绝"},
                {"MachineTypes/Edit.aspx?TypeID=1", "修改计算机类型被拒绝"}, {"Peripherals/Edit.aspx", "新增外设被拒绝"},
                {"Peripherals/EditBrand.aspx", "新增品牌被拒绝"}, {"Peripherals/EditCat.aspx?CatID=1", "修改外设种类被拒绝"},
                {"Sites/Edit.aspx?SiteID=1", "修改地点纪录被拒绝"}, {"Sites/IPRangeEdit.aspx?SiteID=1", "新增地点IP范围被拒绝"}}
            For i As Integer = 0 To refusals.GetLength(0) - 1
                s.GetPage(refusals(i, 0))
                Assert.AreEqual(refusals(i, 1), s.Text("divError"), refusals(i, 0))
                Assert.IsFalse(s.Html.Contains("id=""cmdSave"""), refusals(i, 0))
            Next
            ' The licence split is shown read-only.
            s.GetPage("Software/softwareDeptCAL.aspx?id=" & NewSoftware(" 只读", 2))
            Assert.IsFalse(s.Html.Contains("id=""cmdSave"""))
            Assert.IsNotNull(s.Doc.DocumentNode.SelectSingleNode("//table[@id='dgItems']//input[@readonly]"))
        End Sub

        <Test()> Public Sub ARightWithdrawnAfterThePageWasShownRefusesTheAction()
            Dim s As WebSession = UserWith(SoftwareEdit, SoftwareDelete, DepartmentAdd)
            NewSoftware(" 撤销")
            s.GetPage("Software/Search.aspx?name=" & Tag & " 撤销")
            Assert.IsTrue(s.Html.Contains("id=""cmdDelete"""))
            Assert.IsFalse(s.Html.Contains("id=""cmdAuthorized"""), "authorising asks for its own right")
            Dim dept As New WebSession
            dept.Cookies.Add(s.Cookies.GetCookies(New Uri(WebSession.BaseUrl)))
            dept.GetPage("Departments/Edit.aspx")
            dept.SetField("txtName", Tag & " 撤销部")
            SiteDb.Query("DELETE FROM Permissions WHERE RoleID IN (SELECT RoleID FROM Roles WHERE RoleName LIKE @p0)", Tag & "%")

            Assert.AreEqual("删除软件被拒绝", Act(s, "", "cmdDelete", Tag & " 撤销"))
            Assert.IsFalse(s.Html.Contains("id=""cmdDelete"""))
            dept.Click("cmdSave")
            Assert.AreEqual("新增部门记录被拒绝", dept.Text("divError"))
            Assert.AreEqual(0, CInt(SiteDb.Scalar("SELECT COUNT(*) FROM Depts WHERE DeptName = @p0", Tag & " 撤销部")))
        End Sub

#End Region

    End Class
End Namespace
