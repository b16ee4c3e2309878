Imports System.Web
Imports HtmlAgilityPack

Namespace Web

    ''' <summary>
    ''' Steps the security and settings tests share: rows of a grid found by their text, and users and
    ''' roles made and removed through the pages, each with a name no other test uses.
    ''' </summary>
    Friend Module SecuritySteps
        Public Function Unique(ByVal Prefix As String) As String
            Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
        End Function

        ''' <summary>The row of a grid whose text holds Text, Nothing when there is none.</summary>
        Public Function Row(ByVal s As WebSession, ByVal GridId As String, ByVal Text As String) As HtmlNode
            Dim rows As HtmlNodeCollection = s.Doc.DocumentNode.SelectNodes("//table[@id='" & GridId & "']/tr|//table[@id='" & GridId & "']/tbody/tr")
            If rows Is Nothing Then Return Nothing
            For Each tr As HtmlNode In rows
                If HttpUtility.HtmlDecode(tr.InnerText).Contains(Text) Then Return tr
            Next
            Return Nothing
        End Function

        ''' <summary>Ticks the check box of the grid row that holds Text.</summary>
        Public Sub Tick(ByVal s As WebSession, ByVal GridId As String, ByVal Text As String)
            Dim tr As HtmlNode = Row(s, GridId, Text)
            Assert.IsNotNull(tr, Text & " is not in " & GridId)
            s.Check(tr.SelectSingleNode(".//input[@type='checkbox']").GetAttributeValue("name", ""), True)
        End Sub

        ''' <summary>Clicks the post-back link (a ButtonColumn) whose text is Text in a grid.</summary>
        Public Sub ClickRow(ByVal s As WebSession, ByVal GridId As String, ByVal Text As String)
            For Each a As HtmlNode In Row(s, GridId, Text).SelectNodes(".//a")
                Dim href As String = HttpUtility.HtmlDecode(a.GetAttributeValue("href", ""))
                If HttpUtility.HtmlDecode(a.InnerText).Trim = Text AndAlso href.Contains("__doPostBack") Then
                    s.PostBack(href.Split("'"c)(1))
                    Exit Sub
                End If
            Next
            Assert.Fail("no link " & Text & " in " & GridId)
        End Sub

        ''' <summary>The number at the end of the link in the grid row that holds Text, e.g. "UserID=" 5.</summary>
        Public Function RowId(ByVal s As WebSession, ByVal GridId As String, ByVal Text As String, ByVal Key As String) As Integer
            Dim tr As HtmlNode = Row(s, GridId, Text)
            Assert.IsNotNull(tr, Text & " is not listed: " & s.Text("lblErrorMsg"))
            Dim a As HtmlNode = tr.SelectSingleNode(".//a[contains(@href,'" & Key & "')]")
            Dim href As String = a.GetAttributeValue("href", "")
            Return CInt(href.Substring(href.IndexOf(Key) + Key.Length))
        End Function

        ''' <summary>Adds a user (display name 测试 + login) in the UserEdit popup; returns its UserID.</summary>
        Public Function AddUser(ByVal Admin As WebSession, ByVal Login As String, ByVal Password As String) As Integer
            Admin.GetPage("security/UserEdit.aspx")
            Admin.SetField("txtName", "测试" & Login)
            Admin.SetField("txtLoginName", Login)
            Admin.SetField("txtEmail", Login & "@example.com")
            Admin.SetField("txtPassword", Password)
            Admin.SetField("txtPassword2", Password)
            Assert.IsTrue(Admin.Html.Contains("id=""cmdSave"""), "UserEdit offers no save: " & Admin.Text("lblErrorMsg"))
            Admin.Click("cmdSave")
            Assert.IsTrue(Admin.Fields.ContainsKey("chkClose"), "the popup closes once saved: " & Admin.Text("lblErrorMsg"))
            Admin.GetPage("security/Users.aspx")
            Return RowId(Admin, "dgItems", Login, "UserEdit.aspx?UserID=")
        End Function

        ''' <summary>Adds a role in the RoleEdit popup; returns its RoleID.</summary>
        Public Function AddRole(ByVal Admin As WebSession, ByVal Name As String) As Integer
            Admin.GetPage("security/RoleEdit.aspx")
            Admin.SetField("txtName", Name)
            Admin.Click("cmdSave")
            Assert.IsTrue(Admin.Fields.ContainsKey("chkClose"), "the popup closes once saved: " & Admin.Text("lblErrorMsg"))
            Admin.GetPage("security/roles.aspx")
            Return RowId(Admin, "dgItems", Name, "role-members.aspx?id=")
        End Function

        ''' <summary>Deletes the ticked row of Text from a list page (Users or roles), if it is there.</summary>
        Public Sub Remove(ByVal Page As String, ByVal Text As String)
            Dim s As WebSession = WebSession.LogIn()
            s.GetPage(Page)
            If Row(s, "dgItems", Text) Is Nothing Then Exit Sub
            Tick(s, "dgItems", Text)
            s.PostBack("cmdDelete")
        End Sub

        Public Function LoggedIn(ByVal s As WebSession) As Boolean
            ' The start page shows its menu panel only to a logged-in user.
            Return Not s.Doc.DocumentNode.SelectSingleNode("//*[@id='pnlMenu']") Is Nothing
        End Function
    End Module

    ''' <summary>
    ''' Log-in, users, roles and tasks, used over HTTP as their users do: the list pages, then
    ''' the popups they open (the popup's save and the list's reload are separate requests here).
    ''' </summary>
    <TestFixture()> _
    Public Class SecurityTests

        <Test()> Public Sub LogInShowsTheMenuAndLogOutShowsTheLogInFormAgain()
            Dim s As WebSession = WebSession.LogIn()
            Assert.IsTrue(LoggedIn(s))
            Assert.AreEqual("管理員", s.Text("lblUser"))
            s.GetPage("default.aspx?logout=1")
            Assert.IsTrue(s.Fields.ContainsKey("txtUserName"))
            Assert.IsFalse(LoggedIn(s))
        End Sub

        <Test()> Public Sub AWrongPasswordIsRefused()
            Dim s As WebSession = WebSession.LogIn("admin", "not-the-password")
            Assert.IsFalse(LoggedIn(s))
            Assert.AreEqual("用户名称或密码错误", s.Text("lblErrorMsg"))
        End Sub

        <Test()> Public Sub AnAddedUserIsListedAndLogsIn()
            Dim admin As WebSession = WebSession.LogIn()
            Dim login As String = Unique("secc")
            Try
                AddUser(admin, login, "pw-1")
                Dim cells() As String = admin.Rows("dgItems").Find(Function(r) r(3) = login)
                Assert.AreEqual("测试" & login, cells(2))
                Assert.AreEqual(login & "@example.com", cells(4))
                Assert.IsTrue(LoggedIn(WebSession.LogIn(login, "pw-1")))
            Finally
                Remove("security/Users.aspx", login)
            End Try
        End Sub

        <Test()> Public Sub AnEditedUserShowsItsNewDetails()
            Dim admin As WebSession = WebSession.LogIn()
            Dim login As String = Unique("secc")
            Try
                Dim id As Integer = AddUser(admin, login, "pw-1")
                admin.GetPage("security/UserEdit.aspx?UserID=" & id)
                Assert.AreEqual(login, admin.Fields("txtLoginName"))
                Assert.IsFalse(admin.Fields.ContainsKey("txtPassword"), "no password when editing")
                admin.SetField("txtName", "改名" & login)
                admin.SetField("txtEmail", "new@example.com")
                admin.Click("cmdSave")
                Assert.IsTrue(admin.Fields.ContainsKey("chkClose"), admin.Text("lblErrorMsg"))
                admin.GetPage("security/Users.aspx")
                Dim cells() As String = admin.Rows("dgItems").Find(Function(r) r(3) = login)
                Assert.AreEqual("改名" & login, cells(2))
                Assert.AreEqual("new@example.com", cells(4))
            Finally
                Remove("security/Users.aspx", login)
            End Try
        End Sub

        <Test()> Public Sub AnExpiredUserIsSentToTheExpiredPage()
            Dim admin As WebSession = WebSession.LogIn()
            Dim login As String = Unique("secc")
            Try
                Dim id As Integer = AddUser(admin, login, "pw-1")
                admin.GetPage("security/UserEdit.aspx?UserID=" & id)
                admin.Check("chkExpired", True)
                admin.Click("cmdSave")
                admin.GetPage("security/Users.aspx")
                Assert.AreEqual("expired", admin.Rows("dgItems").Find(Function(r) r(3) = login)(6))
                Dim s As WebSession = WebSession.LogIn(login, "pw-1")
                StringAssert.EndsWith("/expired.aspx", s.Url)
                StringAssert.Contains("User account expired", s.PageText())
                s.GetPage("default.aspx")
                Assert.IsFalse(LoggedIn(s))
            Finally
                Remove("security/Users.aspx", login)
            End Try
        End Sub

        <Test()> Public Sub ADeletedUserLeavesTheListAndCannotLogIn()
            Dim admin As WebSession = WebSession.LogIn()
            Dim login As String = Unique("secc")
            AddUser(admin, login, "pw-1")
            Tick(admin, "dgItems", login)
            admin.PostBack("cmdDelete")
            Assert.IsNull(Row(admin, "dgItems", login))
            Assert.IsNotNull(Row(admin, "dgItems", "admin"))
            Assert.IsFalse(LoggedIn(WebSession.LogIn(login, "pw-1")))
        End Sub

        <Test()> Public Sub AdminSetsAnotherUsersPassword()
            Dim admin As WebSession = WebSession.LogIn()
            Dim login As String = Unique("secc")
            Try
                Dim id As Integer = AddUser(admin, login, "old-1")
                ' The Users list links each row to the setpass popup through setPass().
                StringAssert.Contains("setPass('/cam/security/setpass.aspx?id=" & id & "')", HttpUtility.HtmlDecode(Row(admin, "dgItems", login).InnerHtml))
                admin.GetPage("security/setpass.aspx?id=" & id)
                Assert.AreEqual("测试" & login, admin.Text("lblUserName"))
                Assert.IsFalse(admin.Fields.ContainsKey("txtOld"), "no old password for another user")
                admin.SetField("txtNew", "new-1")
                admin.SetField("txtConfirm", "new-1")
                admin.Click("cmdOK")
                Assert.IsTrue(admin.Fields.ContainsKey("chkClose"), admin.Text("lblErrorMsg"))
                Assert.IsTrue(LoggedIn(WebSession.LogIn(login, "new-1")))
                Assert.IsFalse(LoggedIn(WebSession.LogIn(login, "old-1")))
            Finally
                Remove("security/Users.aspx", login)
            End Try
        End Sub

        ''' <summary>Password boxes come back empty after a post, so each try fills all three.</summary>
        Private Shared Sub ChangeOwn(ByVal s As WebSession, ByVal Old As String, ByVal NewPassword As String, ByVal Confirm As String)
            s.SetField("txtOld", Old)
            s.SetField("txtNew", NewPassword)
            s.SetField("txtConfirm", Confirm)
            s.Click("cmdOK")
        End Sub

        <Test()> Public Sub AUserChangesOwnPasswordGivingTheOldOneAndMatchingConfirmation()
            Dim login As String = Unique("secc")
            Try
                AddUser(WebSession.LogIn(), login, "old-1")
                Dim s As WebSession = WebSession.LogIn(login, "old-1")
                s.GetPage("security/setpass.aspx")
                ChangeOwn(s, "wrong", "new-1", "new-1")
                Assert.AreEqual("Old password mismatch.", s.Text("lblErrorMsg"))
                ChangeOwn(s, "old-1", "new-1", "new-2")
                Assert.AreEqual("确认密码不符", s.Text("lblErrorMsg"))
                Assert.IsFalse(LoggedIn(WebSession.LogIn(login, "new-1")), "nothing changed yet")
                ChangeOwn(s, "old-1", "new-1", "new-1")
                Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
                Assert.IsTrue(LoggedIn(WebSession.LogIn(login, "new-1")))
            Finally
                Remove("security/Users.aspx", login)
            End Try
        End Sub

        <Test()> Public Sub AUsersRolesAreAddedAndRemoved()
            Dim admin As WebSession = WebSession.LogIn()
            Dim login As String = Unique("secc")
            Dim role As String = Unique("seccrole")
            Try
                Dim id As Integer = AddUser(admin, login, "pw-1")
                AddRole(admin, role)
                admin.GetPage("security/user-roles.aspx?id=" & id)
                Assert.AreEqual("测试" & login, admin.Text("lblUserName"))
                admin.Click("cmdAddRoles")
                Tick(admin, "dgItems", role)
                admin.Click("cmdSave")
                Assert.IsNotNull(Row(admin, "dgItems", role))
                admin.GetPage("security/Users.aspx")
                StringAssert.Contains(role, admin.Rows("dgItems").Find(Function(r) r(3) = login)(5))
                admin.GetPage("security/user-roles.aspx?id=" & id)
                Tick(admin, "dgItems", role)
                admin.Click("cmdDelete")
                Assert.IsNull(Row(admin, "dgItems", role))
            Finally
                Remove("security/Users.aspx", login)
                Remove("security/roles.aspx", role)
            End Try
        End Sub

        <Test()> Public Sub ARoleIsAddedListedAndDeleted()
            Dim admin As WebSession = WebSession.LogIn()
            Dim role As String = Unique("seccrole")
            Try
                AddRole(admin, role)
                Assert.IsNotNull(Row(admin, "dgItems", role))
                Tick(admin, "dgItems", role)
                admin.PostBack("cmdDelete")
                Assert.IsNull(Row(admin, "dgItems", role))
                Assert.IsNotNull(Row(admin, "dgItems", "系統管理員"))
            Finally
                Remove("security/roles.aspx", role)
            End Try
        End Sub

        <Test()> Public Sub TakenNamesAreRefused()
            ' (Not the seed admin's: UserID and RoleID 0 mean "new" to the edit pages, whose name
            ' checks leave out ID 0; the database's unique keys refuse those.)
            Dim admin As WebSession = WebSession.LogIn()
            Dim login As String = Unique("secc")
            Dim role As String = Unique("seccrole")
            Try
                AddUser(admin, login, "pw-1")
                admin.GetPage("security/UserEdit.aspx")
                admin.SetField("txtName", "someone")
                admin.SetField("txtLoginName", login)
                admin.SetField("txtPassword", "x")
                admin.SetField("txtPassword2", "x")
                admin.Click("cmdSave")
                Assert.AreEqual("用戶姓名已经存在", admin.Text("lblErrorMsg"))
                Assert.IsFalse(admin.Fields.ContainsKey("chkClose"))
                AddRole(admin, role)
                admin.GetPage("security/RoleEdit.aspx")
                admin.SetField("txtName", role)
                admin.Click("cmdSave")
                Assert.AreEqual("职务名称已经存在", admin.Text("lblErrorMsg"))
                Assert.IsFalse(admin.Fields.ContainsKey("chkClose"))
            Finally
                Remove("security/Users.aspx", login)
                Remove("security/roles.aspx", role)
            End Try
        End Sub

        <Test()> Public Sub ARolesMembersAreAddedAndRemoved()
            Dim admin As WebSession = WebSession.LogIn()
            Dim login As String = Unique("secc")
            Dim role As String = Unique("seccrole")
            Try
                AddUser(admin, login, "pw-1")
                Dim id As Integer = AddRole(admin, role)
                admin.GetPage("security/role-members.aspx?id=" & id)
                Assert.AreEqual(role, admin.Text("lblRoleName"))
                Assert.IsNull(Row(admin, "dgItems", login))
                admin.Click("cmdAddUsers")
                Tick(admin, "dgItems", login)
                admin.Click("cmdSave")
                Assert.IsNotNull(Row(admin, "dgItems", login), "the members list shows the user")
                Tick(admin, "dgItems", login)
                admin.Click("cmdDelete")
                Assert.IsNull(Row(admin, "dgItems", login))
            Finally
                Remove("security/Users.aspx", login)
                Remove("security/roles.aspx", role)
            End Try
        End Sub

        <Test()> Public Sub ARolesTasksAreGrantedAndRevoked()
            Dim admin As WebSession = WebSession.LogIn()
            Dim role As String = Unique("seccrole")
            Try
                Dim id As Integer = AddRole(admin, role)
                admin.GetPage("security/RoleAddTasks.aspx?RoleID=" & id)
                Assert.AreEqual(role, admin.Text("lblRole"))
                Tick(admin, "dgItems", "清除日志")
                admin.Click("cmdSave")
                Assert.IsTrue(admin.Fields.ContainsKey("chkClose"), admin.Text("lblErrorMsg"))
                admin.GetPage("security/roles.aspx")
                ClickRow(admin, "dgItems", role)
                Assert.AreEqual(CStr(id), admin.Text("lblRoleID"))
                Assert.AreEqual(1, admin.Rows("dgPermissions").Count - 1, "one task granted")
                Tick(admin, "dgPermissions", "清除日志")
                admin.PostBack("cmdRevoke")
                Assert.IsNull(Row(admin, "dgPermissions", "清除日志"))
            Finally
                Remove("security/roles.aspx", role)
            End Try
        End Sub

        <Test()> Public Sub ATasksRolesAreListedGrantedAndRevoked()
            Dim admin As WebSession = WebSession.LogIn()
            Dim role As String = Unique("seccrole")
            Try
                AddRole(admin, role)
                admin.GetPage("security/Tasks.aspx")
                ClickRow(admin, "dgTasks", "清除日志")
                Assert.AreEqual("101", admin.Text("lblTaskID"))
                Assert.IsNotNull(Row(admin, "dgItems", "系統管理員"))
                Assert.IsNull(Row(admin, "dgItems", role))
                admin.GetPage("security/TaskAddRoles.aspx?TaskID=101")
                Tick(admin, "dgItems", role)
                admin.Click("cmdSave")
                Assert.IsTrue(admin.Fields.ContainsKey("chkClose"), admin.Text("lblErrorMsg"))
                admin.GetPage("security/Tasks.aspx")
                ClickRow(admin, "dgTasks", "清除日志")
                Tick(admin, "dgItems", role)
                admin.PostBack("cmdDelete")
                Assert.IsNull(Row(admin, "dgItems", role))
                Assert.IsNotNull(Row(admin, "dgItems", "系統管理員"))
            Finally
                Remove("security/roles.aspx", role)
            End Try
        End Sub

        <Test()> Public Sub AUserWithoutThePermissionsIsRefusedAsEachPageSays()
            Dim login As String = Unique("secc")
            Try
                AddUser(WebSession.LogIn(), login, "pw-1")
                Dim s As WebSession = WebSession.LogIn(login, "pw-1")
                ' The list pages need ConfigEdit and send others back to the menu.
                For Each page As String In New String() {"security/Users.aspx", "security/roles.aspx", "security/Tasks.aspx", "config/Config.aspx"}
                    s.GetPage(page)
                    Assert.AreEqual(WebSession.BaseUrl & "default.aspx", s.Url, page)
                    ' So is a visitor who has not logged in.
                    Dim visitor As New WebSession
                    visitor.GetPage(page)
                    Assert.AreEqual(WebSession.BaseUrl & "default.aspx", visitor.Url, "not logged in: " & page)
                Next
                s.GetPage("security/UserEdit.aspx")
                Assert.AreEqual("新增用戶被拒绝", s.Text("lblErrorMsg"))
                Assert.IsFalse(s.Html.Contains("id=""cmdSave"""))
                s.GetPage("security/RoleEdit.aspx")
                Assert.AreEqual("新增职务被拒绝", s.Text("lblErrorMsg"))
                Assert.IsFalse(s.Html.Contains("id=""cmdSave"""))
                s.GetPage("security/setpass.aspx?id=0")
                Assert.AreEqual("更改別人密码被拒绝.", s.Text("lblErrorMsg"))
                Assert.IsFalse(s.Fields.ContainsKey("txtNew"))
                s.GetPage("security/role-members.aspx?id=0")
                Assert.IsFalse(s.Html.Contains("id=""cmdAddUsers"""))
                s.GetPage("security/RoleAddTasks.aspx?RoleID=0")
                Assert.AreEqual("授权被拒绝", s.Text("lblErrorMsg"))
                s.GetPage("FendaVia/ClearLog.aspx?type=1")
                Assert.AreEqual("你沒有授权执行此任务", s.Text("lblErrorMsg"))
                s.GetPage("config/EditLicense.aspx")
                Assert.IsFalse(s.Html.Contains("id=""cmdAdd"""))
            Finally
                Remove("security/Users.aspx", login)
            End Try
        End Sub
    End Class

End Namespace
