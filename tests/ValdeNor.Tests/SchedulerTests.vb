Imports Microsoft.Win32
Imports ValdeNor.Scheduler

''' <summary>
''' The schedule form driven as its user does: fields filled, buttons clicked, messages answered.
''' Settings live in HKLM\Software\IT Walker, named by the Config numbers.
''' </summary>
<TestFixture(), Apartment(Threading.ApartmentState.STA)> _
Public Class SchedulerTests
    Private frm As frmSchedule

    ''' <summary>
    ''' Each test starts from an empty key, so the form's first-start import of init.config (which
    ''' lies beside the program, not beside the test runner) is not attempted.
    ''' </summary>
    <SetUp()> Public Sub OpenForm()
        Dim soft As RegistryKey = Registry.LocalMachine.CreateSubKey("Software")
        soft.DeleteSubKeyTree("IT Walker", False)
        soft.CreateSubKey("IT Walker").Close()
        soft.Close()
        frm = New frmSchedule
        frm.Show()
        Application.DoEvents()
    End Sub

    <TearDown()> Public Sub CloseForm()
        If Not frm.IsDisposed Then frm.Close()
    End Sub

    Public Shared Function RegValue(ByVal Name As String) As String
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\IT Walker")
        RegValue = CStr(key.GetValue(Name, ""))
        key.Close()
    End Function

    Private Sub SetText(ByVal Name As String, ByVal Value As String)
        CType(Dialogs.Ctl(frm, Name), TextBox).Text = Value
    End Sub

    Private Sub Check(ByVal Name As String, ByVal Value As Boolean)
        Dim c As Object = Dialogs.Ctl(frm, Name)
        c.Checked = Value
    End Sub

    <Test()> Public Sub SaveStoresTheScheduleAndTheNextOpenShowsIt()
        Check("rdoWeekly", True)
        Check("chkMonday", False)
        Check("chkWednesday", True)
        CType(Dialogs.Ctl(frm, "dtTime1"), DateTimePicker).Value = Date.Today.AddHours(9).AddMinutes(45)
        Check("chkEnableTime2", False)
        SetText("txtServer", " inventory ")
        SetText("txtPort", "")
        SetText("txtAppName", "cam")

        Dim shown As Dialogs = Dialogs.Click(frm, "cmdOK")

        Assert.AreEqual("", shown.Last)
        Assert.IsTrue(frm.IsDisposed, "OK closes the form once saved")
        Assert.AreEqual("-2", RegValue("16"))
        Assert.AreEqual("True", RegValue("3"))
        Assert.AreEqual("09:45", RegValue("11"))
        Assert.AreEqual("False", RegValue("14"))
        Assert.AreEqual("inventory", RegValue("101"))
        Assert.AreEqual("80", RegValue("104"), "an empty port is saved as 80")
        Assert.AreEqual("-4", RegValue("103"))

        frm = New frmSchedule
        frm.Show()
        Application.DoEvents()
        Assert.IsTrue(CType(Dialogs.Ctl(frm, "rdoWeekly"), RadioButton).Checked)
        Assert.IsTrue(CType(Dialogs.Ctl(frm, "chkWednesday"), CheckBox).Checked)
        Assert.IsFalse(CType(Dialogs.Ctl(frm, "chkMonday"), CheckBox).Checked)
        Assert.IsFalse(CType(Dialogs.Ctl(frm, "dtTime2"), DateTimePicker).Enabled)
        Assert.AreEqual("09:45", CType(Dialogs.Ctl(frm, "dtTime1"), DateTimePicker).Value.ToString("HH:mm"))
        Assert.AreEqual("http://inventory/cam/scanner/process.aspx", CType(Dialogs.Ctl(frm, "txtTarget"), TextBox).Text)
    End Sub

    <Test()> Public Sub EachIncompleteScheduleIsRefusedWithItsMessageAndNothingSaved()
        SetText("txtServer", "inventory")
        SetText("txtAppName", "cam")

        Check("chkEnableTime1", False)
        Check("chkEnableTime2", False)
        Assert.AreEqual("沒有设定扫瞄时间表。", Dialogs.Click(frm, "cmdOK").Last)
        Check("chkEnableTime1", True)

        Check("rdoWeekly", True)
        For Each day As String In New String() {"chkMonday", "chkTuesday", "chkWednesday", "chkThursday", "chkFriday", "chkSaturday", "chkSunday"}
            Check(day, False)
        Next
        Assert.AreEqual("沒有设定星期天扫瞄时间表", Dialogs.Click(frm, "cmdOK").Last)
        Check("rdoDaily", True)

        SetText("txtServer", "  ")
        Assert.AreEqual("服务器名称未输入", Dialogs.Click(frm, "cmdOK").Last)
        SetText("txtServer", "inventory")

        SetText("txtAppName", "")
        Assert.AreEqual("应用程序名称未输入", Dialogs.Click(frm, "cmdOK").Last)

        Assert.IsFalse(frm.IsDisposed, "a refused form stays open")
        Assert.AreEqual("", RegValue("101"), "nothing is saved")
    End Sub

    <Test()> Public Sub TargetUrlFollowsServerTypeAndLeavesOutPort80()
        Dim target As TextBox = CType(Dialogs.Ctl(frm, "txtTarget"), TextBox)
        SetText("txtServer", "inventory")
        SetText("txtAppName", "cam")
        Check("rdoIIS", True)
        SetText("txtPort", "80")
        Assert.AreEqual("http://inventory/cam/scanner/process.aspx", target.Text)
        SetText("txtPort", "8080")
        Assert.AreEqual("http://inventory:8080/cam/scanner/process.aspx", target.Text)
        Check("rdoJava", True)
        Assert.AreEqual("http://inventory:8080/cam/ScanUpload", target.Text)
    End Sub
End Class
