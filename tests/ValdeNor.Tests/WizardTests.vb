Imports System.Data
Imports System.Net
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The database wizard (002) driven through its form against the SQL Server stand-in, on a
''' database of the tests' own; the result is checked through SqlClient.
''' </summary>
<TestFixture(), Apartment(Threading.ApartmentState.STA)> _
Public Class WizardTests
    Private Const DB As String = "ValdeNorWizardTest"

    <SetUp(), TearDown()> Public Sub DropTestDatabase()
        Database.Drop(DB)
    End Sub

    ''' <summary>The T-SQL one of the wizard's script functions returns.</summary>
    Private Shared Function Script(ByVal ModuleName As String, ByVal Name As String) As String
        Dim m As Type = GetType(ValdeNor.DB.frmWizard).Assembly.GetType("ValdeNor.DB." & ModuleName)
        Return CStr(m.GetMethod(Name, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(Nothing, Nothing))
    End Function

    Private Shared Function Scalar(ByVal Sql As String) As Object
        Return Database.Query(DB, Sql).Rows(0)(0)
    End Function

    <Test()> Public Sub CreateMakesEveryTableDefaultIndexAndSeedRow()
        Dim log As String = ""
        Dim shown As Dialogs = Database.RunWizard(DB, True, True, False, log, DialogResult.OK, DialogResult.OK)

        Assert.AreEqual(2, shown.Texts.Count, "no box but the question and the end: " & String.Join(" / ", shown.Texts))
        Assert.AreEqual("建立数据库完成", shown.Last)
        StringAssert.Contains("建立数据库 '" & DB & "'", log)
        Assert.AreEqual(42, Regex.Matches(log, "建立数据库表 '").Count, log)
        For Each stepName As String In New String() {"新增起始设定值", "建立索引", "新增预设管理人", "新增试用版本用戶证"}
            StringAssert.Contains(stepName, log)
        Next

        Assert.AreEqual(42, Scalar("SELECT COUNT(*) FROM sysobjects WHERE xtype = 'U'"))
        Dim indexes As DataTable = Database.Query(DB, "SELECT indexname FROM pg_indexes WHERE schemaname = 'public'")
        Dim made As New List(Of String)
        For Each r As DataRow In indexes.Rows
            made.Add(CStr(r(0)).ToLowerInvariant())
        Next
        For Each m As Match In Regex.Matches(Script("modGlobal", "BuildIndex"), "INDEX \[(\w+)\]")
            CollectionAssert.Contains(made, m.Groups(1).Value.ToLowerInvariant())
        Next

        ' Every INSERT of modInit made its row; [Permissions] gets one row per task for role 0.
        Dim expected As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each f As MethodInfo In GetType(ValdeNor.DB.frmWizard).Assembly.GetType("ValdeNor.DB.modInit").GetMethods(BindingFlags.Static Or BindingFlags.Public)
            For Each m As Match In Regex.Matches(CStr(f.Invoke(Nothing, Nothing)), "INSERT INTO \[?(\w+)\]?")
                expected(m.Groups(1).Value) = If(expected.ContainsKey(m.Groups(1).Value), expected(m.Groups(1).Value), 0) + 1
            Next
        Next
        expected("Permissions") = expected("Tasks")
        Assert.AreEqual(23, expected.Count, "tables seeded")
        For Each kv As KeyValuePair(Of String, Integer) In expected
            Assert.AreEqual(kv.Value, Scalar("SELECT COUNT(*) FROM " & kv.Key), kv.Key)
        Next
        Dim admin As DataRow = Database.Query(DB, "SELECT UserName, Pwd, Expired FROM Users WHERE UserID = 0").Rows(0)
        Assert.AreEqual("admin", admin("UserName"))
        Assert.AreEqual("D033E22AE348AEB5660FC2140AEC35850C4DA997", admin("Pwd"))
        Assert.AreEqual(False, admin("Expired"))
        Assert.AreEqual(0, Scalar("SELECT COUNT(*) FROM Tasks WHERE TaskID NOT IN (SELECT TaskID FROM Permissions WHERE RoleID = 0)"))
        Assert.AreEqual(1, Scalar("SELECT COUNT(*) FROM RoleMembers WHERE RoleID = 0 AND MemberID = 0"))
        Assert.AreEqual("BB97B91FEA51165C5392896C478DAE33", Scalar("SELECT License FROM Lic"))
        Assert.AreEqual("Classic", Scalar("SELECT DefaultValue FROM Defaults WHERE ID = 62"))

        ' The defaults of BuildDefaultValues and of the CREATE TABLE scripts fill what an INSERT leaves out.
        Database.Execute(DB, "INSERT INTO Software (SoftwareID, Description) VALUES (1, N'Editor')" & vbCrLf &
                             "INSERT INTO Computers (ComputerID, ComputerName, StatusID) VALUES (1, N'PC1', 1)" & vbCrLf &
                             "INSERT INTO Disks (DiskID, ComputerID, DeviceID) VALUES (1, 1, 'D0')")
        Dim sw As DataRow = Database.Query(DB, "SELECT Approved, CAL, ShowOnComputer FROM Software").Rows(0)
        Assert.AreEqual(New Object() {False, CShort(0), True}, sw.ItemArray)
        Assert.AreEqual(CByte(1), Scalar("SELECT TypeID FROM Computers"))
        Assert.AreEqual(0.0, Scalar("SELECT Capacity FROM Disks"))
    End Sub

    <Test()> Public Sub AnExistingDatabaseIsRefusedAndAMissingOneIsOffered()
        Dim log As String = ""
        Database.Execute("master", "CREATE DATABASE [" & DB & "]")
        Dim shown As Dialogs = Database.RunWizard(DB, True, True, False, log)
        Assert.AreEqual(New String() {"未能建立数据库 '" & DB & "'。数据库已经存在。"}, shown.Texts.ToArray())
        Assert.AreEqual(0, Scalar("SELECT COUNT(*) FROM sysobjects WHERE xtype = 'U'"), "nothing is made")

        Database.Drop(DB)
        shown = Database.RunWizard(DB, True, False, False, log, DialogResult.Cancel)
        Assert.AreEqual(New String() {"数据库 '" & DB & "' 不存在。建立数据库?"}, shown.Texts.ToArray())
        Assert.IsFalse(Database.Exists(DB), "declined, so not made")

        shown = Database.RunWizard(DB, True, False, False, log, DialogResult.OK, DialogResult.OK, DialogResult.OK)
        Assert.AreEqual(3, shown.Texts.Count, String.Join(" / ", shown.Texts))
        Assert.AreEqual("建立数据库完成", shown.Last)
        Assert.AreEqual(42, Scalar("SELECT COUNT(*) FROM sysobjects WHERE xtype = 'U'"))
    End Sub

    <Test()> Public Sub GrantLetsTheWebLoginReadAndWriteEveryTable()
        Dim login As String = Dns.GetHostName.ToUpper & "\IUSR_" & Dns.GetHostName.ToUpper
        Database.Execute("master", "CREATE DATABASE [" & DB & "]")
        Database.Execute(DB, Script("modGlobal", "InitBrands"))
        Dim log As String = ""
        Dim shown As Dialogs = Database.RunWizard(DB, False, False, True, log, DialogResult.OK)
        Assert.AreEqual(New String() {"建立数据库完成"}, shown.Texts.ToArray())
        StringAssert.Contains("建立登入用戶予 '" & login & "'", log)
        StringAssert.Contains("授权用戶 '" & login & "' 修改数据库资料", log)

        ' A table made after the grant is covered too, as db_datareader/db_datawriter cover it.
        Database.Execute(DB, Script("modGlobal", "InitCats"))
        For Each table As String In New String() {"brands", "cats"}
            Assert.AreEqual(True, Scalar("SELECT has_table_privilege('" & login.Replace("'", "''") & "', '" & table & "', 'SELECT, INSERT, UPDATE, DELETE')"), table)
        Next
        Assert.AreEqual(True, Scalar("SELECT rolcanlogin FROM pg_roles WHERE rolname = '" & login.Replace("'", "''") & "'"))
    End Sub
End Class
