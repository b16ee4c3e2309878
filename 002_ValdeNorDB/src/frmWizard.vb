' Runs a one-shot setup wizard that builds a SQL Server database for the application and can grant
' a local Windows account access to it. Clicking OK first checks the chosen options against the
' master database. It then shows a result form whose text box becomes a running progress log.
' Depending on the check boxes, it creates the database, reconnects to it and runs a long fixed
' sequence of table, index and seed-data scripts from modGlobal and modInit, then reconnects to
' master to grant the login and roles. A single SqlConnection field is shared by every step: each
' phase reopens it through InitConnection on the database it needs and closes it afterwards.
Imports System.Data.SqlClient
Imports System.Net

Partial Public Class frmWizard
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent must run before any control is touched, and the Load handler relies on
    ''' the controls it creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Shared by every step. The Load handler creates it unopened, and InitConnection repoints and
    ''' opens it. Each caller closes it when its phase ends, so between phases it is normally
    ''' closed.
    ''' </summary>
    Dim con As SqlConnection
    ''' <summary>
    ''' Progress log form. It is created on the first OK click and reused after that, so text from a
    ''' later run is added to what is already in its text box.
    ''' </summary>
    Dim frm As frmResult

    ''' <summary>
    ''' Wraps a name in square brackets for use as a T-SQL identifier, doubling any closing bracket
    ''' so it cannot end the identifier early. For example, my]db becomes [my]]db] and Sales becomes
    ''' [Sales].
    ''' </summary>
    Private Function QuoteName(ByVal Name As String) As String
        Return "[" & Name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Creates the database named in txtDB. It connects to master, since the target database may
    ''' not exist yet, runs the statement and closes the connection, so the caller must reconnect
    ''' before using the new database.
    ''' </summary>
    Private Sub CreateDB()
        Dim SQL As String

        SQL = "CREATE DATABASE " & QuoteName(txtDB.Text)

        ' Appends the step to the log and moves the caret to the end; DoEvents lets the result
        ' form repaint before the blocking command runs.
        frm.txtSQL.Text &= "建立数据库 '" & txtDB.Text & "'" & vbCrLf
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        InitConnection("master")
        ExecSQL(SQL)
        con.Close()

    End Sub

    ''' <summary>
    ''' Reports whether a database with the name in txtDB is listed in sysdatabases, binding the
    ''' name as a parameter rather than splicing it into the SQL. It queries whatever database con
    ''' currently points to. If con is closed, Fill opens it and closes it again, so this can be
    ''' called between phases. Any error is shown and then treated as False, so callers go on as if
    ''' the database were absent.
    ''' </summary>
    Private Function DBExists() As Boolean
        Dim SQL As String
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        Try
            SQL = "SELECT name FROM sysdatabases WHERE name = @name"
            da = New SqlDataAdapter(SQL, con)
            ' 128 is the length of a SQL Server sysname, the type of the name column.
            da.SelectCommand.Parameters.Add("@name", SqlDbType.NVarChar, 128).Value = txtDB.Text
            ds = New DataSet()
            da.Fill(ds)

            DBExists = (ds.Tables(0).Rows.Count > 0)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            DBExists = False
        End Try
    End Function

    ''' <summary>
    ''' Runs one batch with no result set on con, which must already be open. Errors are shown with
    ''' their stack trace and then swallowed. As a result, the long sequences in InitAll and
    ''' InitLogin keep going after a failed step, and the caller never learns that it failed.
    ''' </summary>
    Private Sub ExecSQL(ByVal SQL As String)
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand(SQL, con)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + ex.StackTrace, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' The two grant options exclude each other: checking one clears the other, while both may be
    ''' left unchecked. InitLogin reads chkAddIUser to choose the account name.
    ''' </summary>
    Private Sub chkAddIUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAddIUser.CheckedChanged
        If chkAddIUser.Checked Then
            chkAddLogin.Checked = False
        End If
    End Sub

    Private Sub chkAddLogin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAddLogin.CheckedChanged
        If chkAddLogin.Checked Then
            chkAddIUser.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Disabling these controls keeps their text, and the later steps read txtServer and txtDB
    ''' whatever their enabled state.
    ''' </summary>
    Private Sub chkInitSchema_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInitSchema.CheckedChanged
        chkCreateDB.Enabled = chkInitSchema.Checked
        txtServer.Enabled = chkInitSchema.Checked
        txtDB.Enabled = chkInitSchema.Checked
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Drives the whole run. Settings are checked first, and only then is the wizard hidden and the
    ''' result form shown, so a rejected setting leaves the user on the wizard. Schema setup and
    ''' login grants are independent phases, each opening con on the database it needs and closing
    ''' it afterwards. Exceptions not caught inside the steps reach the outer handler, which shows
    ''' them.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Try
            If Not ValidateSettings() Then
                Exit Sub
            End If

            If frm Is Nothing Then
                frm = New frmResult
            End If

            frm.Show()
            Me.Hide()
            frm.Cursor = Cursors.WaitCursor

            ' Nothing is run for schema setup until the user confirms; Cancel skips straight to
            ' the login phase.
            If chkInitSchema.Checked Then
                Dim msg As String

                msg = "IT Walker 已作好准备建立数据库。"
                msg &= vbCr & vbCr
                msg &= "要继续?"
                If MsgBox(msg, MsgBoxStyle.OKCancel Or MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                    frm.txtSQL.Select()

                    ' With create-database checked, ValidateSettings has already rejected an
                    ' existing database, so the database is created outright. Otherwise it is
                    ' created only if missing, which the user agreed to during validation. Here
                    ' DBExists runs with con closed but still set to master by ValidateSettings.
                    If chkCreateDB.Checked Then
                        CreateDB()
                    Else
                        If Not DBExists() Then
                            CreateDB()
                        End If
                    End If

                    ' Reconnects to the target database so every script in InitAll runs inside it.
                    InitConnection(txtDB.Text)
                    InitAll()
                    con.Close()
                End If
            End If

            ' Grants run on a connection to master; InitLogin switches to the target database
            ' inside each later batch with a use statement.
            If chkAddLogin.Checked Or chkAddIUser.Checked Then
                InitConnection("master")
                InitLogin()
                con.Close()
            End If

            frm.Cursor = Cursors.Default
            ' Puts the caret just before the last character, clamped so that an empty log gives 0
            ' rather than -1.
            frm.txtSQL.SelectionStart = Math.Max(frm.txtSQL.Text.Length - 1, 0)
            frm.txtSQL.Select()

            MsgBox("建立数据库完成", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' The labels show the actual account names built from the upper-cased host name. InitLogin and
    ''' ValidateSettings rebuild the same names the same way, so all three must stay in step. For
    ''' host pc1, the second label names PC1\IUSR_PC1.
    ''' </summary>
    Private Sub frmWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        chkAddLogin.Text = "授与 """ & Dns.GetHostName.ToUpper & "\ASPNET"" 登入本机 SQL Server or MSDE (Windows 2000 or Windows XP)"
        chkAddIUser.Text = "授与 """ & Dns.GetHostName.ToUpper & "\IUSR_" & Dns.GetHostName.ToUpper & """ 登入本机 SQL Server or MSDE"
        Me.Text = Me.Text & " " & Application.ProductVersion
        ' Created unopened; InitConnection gives it a connection string before each use.
        con = New SqlConnection
    End Sub

    ''' <summary>
    ''' Runs the fixed script sequence on the connection already open to the target database. Each
    ''' step gets its SQL text from modGlobal or modInit, logs a label, lets the result form repaint
    ''' and executes the text. The modGlobal table scripts come first, then BuildDefaultValues and
    ''' BuildIndex, and the modInit seed-data scripts come last, so inserts only run after every
    ''' table script. Because ExecSQL swallows errors, a failed step is only reported and the later
    ''' steps still run.
    ''' </summary>
    Private Sub InitAll()
        Dim lf As String
        Dim sql As String

        lf = vbCrLf
        sql = modGlobal.InitJobStatuses()
        ' Table-step labels are put in front of the existing log text rather than appended, so
        ' these lines show newest first above any earlier text. The caret is still moved to the
        ' very end.
        frm.txtSQL.Text = "建立数据库表 'JobStatuses'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ' Each step fetches its SQL before logging and runs it only after the repaint; a new table
        ' needs the same four lines, placed before the steps that insert into it.
        ExecSQL(sql)

        sql = modGlobal.InitProblemCats()
        frm.txtSQL.Text = "建立数据库表 'ProblemCats'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitProblemSubCats()
        frm.txtSQL.Text = "建立数据库表 'ProblemSubCats'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSolutionCats()
        frm.txtSQL.Text = "建立数据库表 'SolutionCats'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSolutionSubCats()
        frm.txtSQL.Text = "建立数据库表 'SolutionSubCats'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSI()
        frm.txtSQL.Text = "建立数据库表 'SI'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitJobs()
        frm.txtSQL.Text = "建立数据库表 'Jobs'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitJobSolutions()
        frm.txtSQL.Text = "建立数据库表 'JobSolutions'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitJobLog()
        frm.txtSQL.Text = "建立数据库表 'JobLog'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitBrands()
        frm.txtSQL.Text = "建立数据库表 'Brands'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitCats()
        frm.txtSQL.Text = "建立数据库表 'Categories'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitPeripherals()
        frm.txtSQL.Text = "建立数据库表 'Peripherals'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitDepts()
        frm.txtSQL.Text = "建立数据库表 'Departments'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSites()
        frm.txtSQL.Text = "建立数据库表 'Sites'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSiteIPRanges()
        frm.txtSQL.Text = "建立数据库表 'Site IP Ranges'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitComputerStatuses()
        frm.txtSQL.Text = "建立数据库表 'Computer Statuses'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitMachineTypes()
        frm.txtSQL.Text = "建立数据库表 'Machine Types'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSoftwareGroups()
        frm.txtSQL.Text = "建立数据库表 'Software Groups'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSoftware()
        frm.txtSQL.Text = "建立数据库表 'Software'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitDeptCal()
        frm.txtSQL.Text = "建立数据库表 'DeptCal'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitDeptSoftwareGroupCAL()
        frm.txtSQL.Text = "建立数据库表 'DeptSoftwareGroupCal'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitComputers()
        frm.txtSQL.Text = "建立数据库表 'Computers'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitComputerPeripherals()
        frm.txtSQL.Text = "建立数据库表 'Computer Peripherals'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitComputerSoftware()
        frm.txtSQL.Text = "建立数据库表 'Computer Software'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitCPUs()
        frm.txtSQL.Text = "建立数据库表 'CPUs'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitDrives()
        frm.txtSQL.Text = "建立数据库表 'Drives'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitNIC()
        frm.txtSQL.Text = "建立数据库表 'NIC'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitDisks()
        frm.txtSQL.Text = "建立数据库表 'Disks'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitPartitions()
        frm.txtSQL.Text = "建立数据库表 'Partitions'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitDefaults()
        frm.txtSQL.Text = "建立数据库表 'Defaults'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitIPRanges()
        frm.txtSQL.Text = "建立数据库表 'IP Ranges'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitLicenses()
        frm.txtSQL.Text = "建立数据库表 'Lic'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitTaskGroups()
        frm.txtSQL.Text = "建立数据库表 'Task Groups'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitTasks()
        frm.txtSQL.Text = "建立数据库表 'Tasks'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitRoles()
        frm.txtSQL.Text = "建立数据库表 'Roles'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitUsers()
        frm.txtSQL.Text = "建立数据库表 'Users'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitRoleMembers()
        frm.txtSQL.Text = "建立数据库表 'Role Members'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitPermissions()
        frm.txtSQL.Text = "建立数据库表 'Permissions'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitScanLog()
        frm.txtSQL.Text = "建立数据库表 'Scan Log'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitScanLogItems()
        frm.txtSQL.Text = "建立数据库表 'Scan Log Items'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSysLogCats()
        frm.txtSQL.Text = "建立数据库表 'Sys Log Categories'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = modGlobal.InitSysLog()
        frm.txtSQL.Text = "建立数据库表 'Sys Log'" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' These two steps run only after every table script above has been executed.
        sql = modGlobal.BuildDefaultValues()
        frm.txtSQL.Text = "新增起始设定值" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Indexes are built after all table steps and before any modInit rows are inserted.
        sql = modGlobal.BuildIndex()
        frm.txtSQL.Text = "建立索引" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert defaults
        sql = modInit.InitDefaults()
        ' From here on the steps are modInit scripts whose comments say they insert starting rows,
        ' each running on the same connection after the tables above.
        frm.txtSQL.Text = "新增起始設定值" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert computer status
        sql = modInit.InitComputerStatus()
        frm.txtSQL.Text = "新增计算机状态预设值" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert department
        sql = modInit.InitDepts()
        frm.txtSQL.Text = "新增预设部门" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert machine type
        sql = modInit.InitMachineTypes()
        frm.txtSQL.Text = "新增预设计算机类型" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert IP filter
        sql = modInit.InitIPFilter()
        frm.txtSQL.Text = "新增预设IP过滤" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert sites
        sql = modInit.InitSites()
        frm.txtSQL.Text = "新增预设地点" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert site IP ranges
        sql = modInit.InitSiteIPRanges()
        frm.txtSQL.Text = "新增预设地点IP范围" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert task
        sql = modInit.InitTasks()
        ' The label and the method name differ here; the label is only shown in the log, and the
        ' SQL comes from InitTasks.
        frm.txtSQL.Text = "新增预设权限" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert user role
        sql = modInit.InitUserRole()
        frm.txtSQL.Text = "新增预设管理人" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert sys log categories
        sql = modInit.InitSysLogCats()
        frm.txtSQL.Text = "新增系统日志种类" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert job status
        sql = modInit.InitJobStatus()
        frm.txtSQL.Text = "新增服务记录状态" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert problem
        sql = modInit.InitProblems()
        frm.txtSQL.Text = "新增服务中心疑难问题" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert solution
        sql = modInit.InitSolutions()
        frm.txtSQL.Text = "新增服务中心解决方案" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert SI
        sql = modInit.InitSI()
        frm.txtSQL.Text = "新增服务供货商" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert peripheral brand
        sql = modInit.InitBrands()
        frm.txtSQL.Text = "新增外设品牌" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert peripheral category
        sql = modInit.InitCats()
        frm.txtSQL.Text = "新增外设种类" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Insert Lic key
        sql = modInit.InitLicKey()
        ' Last step of the sequence; after it returns, cmdOK closes the connection.
        frm.txtSQL.Text = "新增试用版本用戶证" & lf & frm.txtSQL.Text
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

    End Sub

    ''' <summary>
    ''' Points the shared connection at the given database on the server named in txtServer, using
    ''' Windows integrated authentication, and opens it. For server SRV and database master the
    ''' string becomes Data Source=SRV;Initial Catalog=master;Integrated Security=SSPI;. An open
    ''' connection is closed first because its ConnectionString can only be changed while it is
    ''' closed. A failure to open throws to the caller.
    ''' </summary>
    Private Sub InitConnection(ByVal Database As String)
        Dim connstr As String

        connstr = "Data Source=" & txtServer.Text & ";"
        connstr &= "Initial Catalog=" & Database & ";"
        connstr &= "Integrated Security=SSPI;"

        If con.State = ConnectionState.Open Then
            con.Close()
        End If
        con.ConnectionString = connstr
        con.Open()

    End Sub

    ''' <summary>
    ''' Grants the chosen Windows account a server login, access to the target database, and the
    ''' db_datareader and db_datawriter roles, in that order. con must already be open on master.
    ''' The ASPNET account is the default, and the IUSR account replaces it when that box is
    ''' checked.
    ''' </summary>
    Private Sub InitLogin()
        Dim lf As String
        Dim sql As String
        Dim LoginName As String

        lf = vbCrLf

        LoginName = Dns.GetHostName.ToUpper & "\ASPNET"
        If chkAddIUser.Checked Then
            LoginName = Dns.GetHostName.ToUpper & "\IUSR_" & Dns.GetHostName.ToUpper
        End If
        ' The login is created at server level first, since database access below is granted to an
        ' existing login.
        sql = "exec sp_grantlogin @loginame = [" & LoginName & "]"
        frm.txtSQL.Text &= "建立登入用戶予 '" & LoginName & "'" & lf
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Because con stays on master, each batch starts with use on the quoted target database
        ' name, so the stored procedure acts in that database.
        sql = "use " & QuoteName(txtDB.Text) & " exec sp_grantdbaccess @loginame = [" & LoginName & "]"
        frm.txtSQL.Text &= "授权用戶 '" & LoginName & "' 登入数据库" & lf
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        ' Role membership is added for the database user created by the previous batch.
        sql = "use " & QuoteName(txtDB.Text) & " exec sp_addrolemember @rolename = [db_datareader], @membername = [" & LoginName & "]"
        frm.txtSQL.Text &= "授权用戶 '" & LoginName & "' 读取数据库资料" & lf
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

        sql = "use " & QuoteName(txtDB.Text) & " exec sp_addrolemember @rolename = [db_datawriter], @membername = [" & LoginName & "]"
        frm.txtSQL.Text &= "授权用戶 '" & LoginName & "' 修改数据库资料" & lf
        frm.txtSQL.SelectionStart = frm.txtSQL.Text.Length
        Application.DoEvents()

        ExecSQL(sql)

    End Sub

    ''' <summary>
    ''' Checks the options against the server before anything runs, and returns False to stop cmdOK.
    ''' It opens con on master so DBExists looks in the server's database list, and it closes con on
    ''' every return path. With create-database checked, an existing database is an error. Without
    ''' it, a missing database needs the user's consent, and the database itself is created later by
    ''' cmdOK.
    ''' </summary>
    Private Function ValidateSettings() As Boolean
        Dim msg As String

        ' If the server cannot be reached, the exception goes up to cmdOK's handler before the
        ' result form is shown.
        InitConnection("master")
        If chkInitSchema.Checked Then
            If chkCreateDB.Checked Then
                ' DBExists returns False on a query error, so a failed check lets this branch
                ' pass.
                If DBExists() Then
                    msg = "未能建立数据库 '" & txtDB.Text & "'。"
                    msg &= "数据库已经存在。"
                    MsgBox(msg, MsgBoxStyle.Exclamation)
                    con.Close()
                    Return False
                End If
            Else
                If Not DBExists() Then
                    msg = "数据库 '" & txtDB.Text & "' 不存在。建立数据库?"
                    ' Choosing OK just continues; cmdOK will see the database is missing and
                    ' create it.
                    If MsgBox(msg, MsgBoxStyle.OKCancel Or MsgBoxStyle.Question) = MsgBoxResult.Cancel Then
                        con.Close()
                        Return False
                    End If
                End If
            End If
        End If

        ' Without schema setup nothing would create the database, so either grant needs one
        ' that already exists.
        If chkAddLogin.Checked Or chkAddIUser.Checked Then
            ' When schema setup is checked, cmdOK creates a missing database before the grants
            ' run, so only the grant-only case is rejected.
            If Not DBExists() Then
                If Not chkInitSchema.Checked Then
                    ' The account name is rebuilt here the same way as in InitLogin and the Load
                    ' labels.
                    msg = "未能建立登入用戶予 " & Dns.GetHostName.ToUpper & IIf(chkAddIUser.Checked, "\IUSR_" & Dns.GetHostName.ToUpper, "\ASPNET")
                    msg &= "数据库 '" & txtDB.Text & "' 不存在。"
                    MsgBox(msg, MsgBoxStyle.Exclamation)
                    con.Close()
                    Return False
                End If
            End If
        End If

        ' Every check passed; the connection is closed so cmdOK starts each phase with a fresh
        ' InitConnection.
        con.Close()
        Return True

    End Function

End Class
