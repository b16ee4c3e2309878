Imports System.Data.SqlClient

Namespace Web

    ''' <summary>
    ''' Mail and system settings, the IP filter, licences and the system log, used over HTTP
    ''' as the administrator does. Settings changed here are put back as they were.
    ''' </summary>
    <TestFixture()> _
    Public Class SettingsTests

        Private Shared Sub SaveMail(ByVal s As WebSession, ByVal Rcpt As String, ByVal IpAlert As String)
            s.GetPage("config/Config.aspx")
            s.SetField("txtRcpt", Rcpt)
            s.SetField("rbl19", IpAlert)
            s.PostBack("cmdSave")
            Assert.AreEqual("系统设定完成", s.Text("lblErrorMsg"))
        End Sub

        <Test()> Public Sub MailSettingsAreSavedAndShownAgain()
            Dim s As WebSession = WebSession.LogIn()
            s.GetPage("config/Config.aspx")
            Dim rcpt As String = s.Fields("txtRcpt")
            Dim ipAlert As String = s.Fields("rbl19")
            Dim mine As String = Unique("secc") & "@example.com"
            Try
                SaveMail(s, mine, If(ipAlert = "True", "False", "True"))
                s.GetPage("config/Config.aspx")
                Assert.AreEqual(mine, s.Fields("txtRcpt"))
                Assert.AreNotEqual(ipAlert, s.Fields("rbl19"))
            Finally
                SaveMail(s, rcpt, ipAlert)
            End Try
        End Sub

        <Test()> Public Sub SystemOptionsAreSavedWhenChanged()
            Dim s As WebSession = WebSession.LogIn()
            s.GetPage("config/default.aspx")
            Dim note As String = s.Fields("txtFootNote")
            Dim show As String = s.Fields("rdoShowComputerFootNote")
            Dim other As String = If(show = "True", "1", "0")
            Dim mine As String = Unique("脚注")
            Try
                s.SetField("txtFootNote", mine)
                s.PostBack("txtFootNote")
                s.Check("rdoShowComputerFootNote_" & other, True)
                s.PostBack("rdoShowComputerFootNote$" & other)
                StringAssert.EndsWith("/config/default.aspx", s.Url)
                s.GetPage("config/default.aspx")
                Assert.AreEqual(mine, s.Fields("txtFootNote"))
                Assert.AreNotEqual(show, s.Fields("rdoShowComputerFootNote"))
            Finally
                s.GetPage("config/default.aspx")
                s.SetField("txtFootNote", note)
                s.PostBack("txtFootNote")
                s.Check("rdoShowComputerFootNote_" & If(show = "True", "0", "1"), True)
                s.PostBack("rdoShowComputerFootNote$" & If(show = "True", "0", "1"))
            End Try
        End Sub

        <Test()> Public Sub AnIPRangeIsAddedEditedAndDeleted()
            Dim s As WebSession = WebSession.LogIn()
            Dim r As New Random
            Dim ip() As String = {"10", CStr(r.Next(100, 250)), CStr(r.Next(0, 250)), "0"}
            Dim first As String = String.Join(".", ip)
            ip(3) = "128"
            Dim moved As String = String.Join(".", ip)
            Try
                For Each take As Integer In New Integer() {1, 2}
                    s.GetPage("config/IPEdit.aspx")
                    For i As Integer = 1 To 4
                        s.SetField("txtIP" & i, first.Split("."c)(i - 1))
                    Next
                    s.SelectText("cboMask4", "0")
                    s.Click("cmdSave")
                Next
                Assert.AreEqual("IP过滤记录已经存在。", s.Text("lblErrorMsg"), "the second add of the same address")
                s.GetPage("config/default.aspx")
                Assert.AreEqual("255.255.255.0", s.Rows("dgIP").Find(Function(c) c(1) = first)(2))
                s.GetPage("config/IPEdit.aspx?ip=" & first)
                Assert.AreEqual("0", s.Fields("cboMask4"))
                s.SetField("txtIP4", "128")
                s.SelectText("cboMask4", "128")
                s.Click("cmdSave")
                Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
                s.GetPage("config/default.aspx")
                Assert.IsFalse(s.Rows("dgIP").Exists(Function(c) c(1) = first))
                Assert.AreEqual("255.255.255.128", s.Rows("dgIP").Find(Function(c) c(1) = moved)(2))
                Tick(s, "dgIP", moved)
                s.PostBack("cmdDelete")
                Assert.IsFalse(s.Rows("dgIP").Exists(Function(c) c(1) = moved))
                Assert.IsTrue(s.Rows("dgIP").Exists(Function(c) c(1) = "0.0.0.0"), "the allow-all range stays")
            Finally
                For Each a As String In New String() {first, moved}
                    s.GetPage("config/default.aspx")
                    If s.Rows("dgIP").Exists(Function(c) c(1) = a) Then
                        Tick(s, "dgIP", a)
                        s.PostBack("cmdDelete")
                    End If
                Next
            End Try
        End Sub

        <Test()> Public Sub LicencesAreListedWithTheirSeats()
            Dim s As WebSession = WebSession.LogIn()
            s.GetPage("config/Licenses.aspx")
            Assert.IsTrue(s.Rows("dgItems").Exists(Function(c) c(1) = "10"), "the trial licence gives 10 seats")
            s.GetPage("config/default.aspx")
            Assert.GreaterOrEqual(CInt(s.Text("lblAuthorized")), 10)
            Assert.GreaterOrEqual(CInt(s.Text("lblUsed")), 0)
        End Sub

        <Test()> Public Sub AKeyIsStoredOnlyWhenItGivesSeats()
            Dim s As WebSession = WebSession.LogIn()
            s.GetPage("config/Licenses.aspx")
            Dim trial As String = s.Rows("dgItems").Find(Function(c) c(1) = "10")(0)
            Dim madeUp As String = Guid.NewGuid().ToString("N").ToUpper
            s.GetPage("config/EditLicense.aspx")
            s.SetField("txtLicenseKey", madeUp)
            s.Click("cmdAdd")
            Assert.AreEqual("用戶证号码不正确", s.Text("lblErrorMsg"))
            Assert.IsFalse(s.Fields.ContainsKey("chkClose"))
            s.GetPage("config/EditLicense.aspx")
            s.SetField("txtLicenseKey", trial)
            s.Click("cmdAdd")
            StringAssert.StartsWith("License key has already registered", s.Text("lblErrorMsg"))
            s.GetPage("config/Licenses.aspx")
            Assert.IsFalse(s.Rows("dgItems").Exists(Function(c) c(0) = madeUp))
            Assert.AreEqual(1, s.Rows("dgItems").FindAll(Function(c) c(0) = trial).Count)
        End Sub

        <Test()> Public Sub TheLicenceRequestPageShowsThisServersName()
            Dim s As WebSession = WebSession.LogIn()
            s.GetPage("config/GetLicense.aspx")
            Assert.AreEqual(Environment.MachineName.ToUpper, s.Fields("v"))
        End Sub

        Private Shared Function Search(ByVal s As WebSession, ByVal Text As String, ByVal Cat As String, ByVal From As Date, ByVal Till As Date) As Integer
            s.GetPage("FendaVia/Log.aspx")
            s.SetField("txtKeyword", Text)
            s.SelectText("cboCats", Cat)
            s.SetField("txtFrom", From.ToString("yyyy-MM-dd"))
            s.SetField("txtTo", Till.ToString("yyyy-MM-dd"))
            s.Click("cmdFind")
            Assert.AreEqual("", s.Text("lblErrorMsg"))
            Return s.Rows("dgItems").FindAll(Function(c) c.Length = 5 AndAlso c(4).Contains(Text)).Count
        End Function

        <Test()> Public Sub TheSystemLogIsSearchedByCategoryDateAndText()
            Dim s As WebSession = WebSession.LogIn()
            ' A refused key is logged as an error naming the key.
            Dim key As String = Guid.NewGuid().ToString("N").ToUpper
            s.GetPage("config/EditLicense.aspx")
            s.SetField("txtLicenseKey", key)
            s.Click("cmdAdd")
            Assert.AreEqual(1, Search(s, key, "错误", Date.Today, Date.Today))
            Assert.AreEqual("错误", s.Rows("dgItems").Find(Function(c) c.Length = 5 AndAlso c(4).Contains(key))(3))
            Assert.AreEqual(1, Search(s, key, "< 全部 >", Date.Today.AddDays(-3), Date.Today))
            Assert.AreEqual(0, Search(s, key, "修改", Date.Today, Date.Today))
            Assert.AreEqual(0, Search(s, key, "错误", Date.Today.AddYears(-1), Date.Today.AddDays(-1)))
            Assert.AreEqual(0, Search(s, key & "X", "错误", Date.Today, Date.Today))
        End Sub

        <Test()> Public Sub ClearingTheSystemLogRemovesOnlyOldEntries()
            Dim old As String = Unique("secc-old-")
            ' An entry from two years ago, which no page can write.
            Using con As New SqlConnection(SiteDb.Dsn)
                con.Open()
                Dim cmd As New SqlCommand("INSERT INTO SysLog (LogID, LogDate, LogTime, UserName, CatID, Details) " &
                    "SELECT MAX(LogID) + 1, @d, @d, 'test', 4, @t FROM SysLog", con)
                cmd.Parameters.AddWithValue("@d", Date.Today.AddYears(-2))
                cmd.Parameters.AddWithValue("@t", old)
                cmd.ExecuteNonQuery()
            End Using
            Dim s As WebSession = WebSession.LogIn()
            Assert.AreEqual(1, Search(s, old, "< 全部 >", Date.Today.AddYears(-3), Date.Today))
            s.GetPage("FendaVia/ClearLog.aspx?type=1")
            s.Check("rdo0", True)
            s.Click("cmdSave")
            Assert.IsTrue(s.Fields.ContainsKey("chkClose"), s.Text("lblErrorMsg"))
            Assert.AreEqual(0, Search(s, old, "< 全部 >", Date.Today.AddYears(-3), Date.Today))
            Dim cut As String = Date.Today.AddMonths(-6).ToString("yyyy-MM-dd")
            Assert.GreaterOrEqual(Search(s, "於" & cut & "或以前的日志纪录已被删除", "修改", Date.Today, Date.Today), 1, "today's entries stay")
        End Sub
    End Class

End Namespace
