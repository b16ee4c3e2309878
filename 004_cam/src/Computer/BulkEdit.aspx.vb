' A form for editing several kinds of computer data, where the user picks one group of fields and
' only that group's input table is shown. On the first request, Page_Load creates the helper,
' reads the user name, widens the inputs and wires the save button's script, then fills the
' drop-down lists from the database. It finishes with ToggleTables, so the visible table matches
' the initial choice in cboUpdateWhat. Each later change of that choice reruns ToggleTables on the
' postback. A failure while filling a list is logged through the helper and shown in the error
' area, and the rest of the page still loads.
Namespace Computer
Public Class BulkEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Created fresh in Page_Load on every request, so it holds no state between postbacks.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' The REMOTE_USER server variable, passed with every log entry so errors record who loaded the
    ''' page.
    ''' </summary>
    Private UserName As String
    ''' <summary>
    ''' ToggleTables converts cboUpdateWhat's selected value to a number and compares it with these
    ''' members. A list option shows a table only if its value equals that table's member here.
    ''' Declaration order does not matter.
    ''' </summary>
    Private Enum UpdateWhat
        AssetInfo = 0
        MAInfo = 3
        Department = 1
        Site = 5
        MachineType = 6
        Email = 2
        Status = 4
    End Enum

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cboDepartment As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtVendor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPODate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtInvoiceNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdClose As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cboUpdateWhat As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtCc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents tblEmail As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tblAssetInfo As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tblDept As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tblMA As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents txtMANo As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboSI As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtMAExpiryDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tblStatus As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents txtMAStartDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPO As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboSite As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tblSite As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents cboType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tblType As System.Web.UI.HtmlControls.HtmlTable

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub AddAttributes()
        cboDepartment.Style.Add("width", "100%")
        cboSite.Style.Add("width", "100%")
        cboType.Style.Add("width", "100%")
        cboStatus.Style.Add("width", "100%")
        txtInvoiceNo.Style.Add("width", "100%")
        txtPODate.Style.Add("width", "100%")
        txtPO.Style.Add("width", "100%")
        txtVendor.Style.Add("width", "100%")
        txtEmail.Style.Add("width", "100%")
        txtCc.Style.Add("width", "100%")
        txtMAStartDate.Style.Add("width", "100%")
        txtMAExpiryDate.Style.Add("width", "100%")
        txtMANo.Style.Add("width", "100%")
        cboSI.Style.Add("width", "100%")
        ' The browser submits the save button only when the client script function postBack
        ' returns something other than false, since returning false from onclick cancels the
        ' click.
        cmdSave.Attributes.Add("onclick", "return postBack();")
    End Sub

    Private Sub BindDept()
        Try
            Dim sSQL As String
            ' The extra row with id 0 and a null name gives the list an empty first entry, so no
            ' department is chosen by default. The trailing ORDER BY sorts the whole union.
            ' Because the second part uses select *, the Depts table must supply exactly two
            ' columns that line up with DeptID and DeptName.
            sSQL = "SELECT 0 AS DeptID, NULL AS DeptName UNION ALL "
            sSQL &= "select * from Depts order by DeptName"
            cboDepartment.DataSource = objHelp.GetDataSet(sSQL)
            cboDepartment.DataBind()

        Catch ex As Exception
            Dim errMsg As String = "读取部门列表失败。"
            errMsg = errMsg & vbCrLf & vbCrLf
            errMsg = errMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            ' Logs the message, exception text and stack trace under the current user before the
            ' error is shown on the page.
            objHelp.AddSysLog(errMsg, SysLogCategory.Error, UserName)

            ' Appends rather than replaces, so if several lists fail in one load, all their
            ' messages appear together in the error area.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindSI()
        Try
            Dim sSQL As String
            ' Same blank-first-row pattern as BindDept, here with explicit columns, so the SI
            ' table may have other columns.
            sSQL = "SELECT 0 AS SID, NULL AS SIName UNION ALL "
            sSQL &= "select SID, SIName from SI order by SIName"
            cboSI.DataSource = objHelp.GetDataSet(sSQL)
            cboSI.DataBind()

        Catch ex As Exception
            Dim errMsg As String = "读取部门列表失败。"
            errMsg = errMsg & vbCrLf & vbCrLf
            errMsg = errMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(errMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindSite()
        Try
            Dim sSQL As String
            sSQL = "SELECT 0 AS SiteID, NULL AS SiteName UNION ALL "
            sSQL &= "select SiteID, SiteName from Sites order by SiteName"
            cboSite.DataSource = objHelp.GetDataSet(sSQL)
            cboSite.DataBind()

        Catch ex As Exception
            Dim errMsg As String = "读取地点列表失败。"
            errMsg = errMsg & vbCrLf & vbCrLf
            errMsg = errMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(errMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindStatus()
        Try
            Dim sSQL As String
            ' Unlike the other lists, this one gets no blank row, so the status list starts on the
            ' first status returned.
            sSQL = "SELECT * FROM ComputerStatuses ORDER BY Status"
            cboStatus.DataSource = objHelp.GetDataSet(sSQL)
            cboStatus.DataBind()

        Catch ex As Exception
            Dim errMsg As String = "读取计算机状态列表失败。"
            errMsg = errMsg & vbCrLf & vbCrLf
            errMsg = errMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(errMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindType()
        Try
            Dim sSQL As String
            sSQL = "SELECT 0 AS TypeID, NULL AS TypeName UNION ALL "
            sSQL &= "select TypeID, TypeName from MachineTypes order by TypeName"
            cboType.DataSource = objHelp.GetDataSet(sSQL)
            cboType.DataBind()

        Catch ex As Exception
            Dim errMsg As String = "读取计算机类型列表失败。"
            errMsg = errMsg & vbCrLf & vbCrLf
            errMsg = errMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(errMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub ToggleTables()
        ' Each table is visible only when the numeric selection equals its member. For example, a
        ' value of "5" shows tblSite and hides the other six. A value matching no member hides all
        ' seven. CDbl throws if the selected value is empty or not numeric.
        tblAssetInfo.Visible = CDbl(cboUpdateWhat.SelectedValue) = UpdateWhat.AssetInfo
        tblDept.Visible = CDbl(cboUpdateWhat.SelectedValue) = UpdateWhat.Department
        tblSite.Visible = CDbl(cboUpdateWhat.SelectedValue) = UpdateWhat.Site
        tblType.Visible = CDbl(cboUpdateWhat.SelectedValue) = UpdateWhat.MachineType
        tblEmail.Visible = CDbl(cboUpdateWhat.SelectedValue) = UpdateWhat.Email
        tblMA.Visible = CDbl(cboUpdateWhat.SelectedValue) = UpdateWhat.MAInfo
        tblStatus.Visible = CDbl(cboUpdateWhat.SelectedValue) = UpdateWhat.Status
    End Sub

    Private Sub cboUpdateWhat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboUpdateWhat.SelectedIndexChanged
        ' Runs on the postback that follows a change of choice, so the visible table follows the
        ' new selection.
        ToggleTables()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        ' List filling and styling happen only on the first request. Postbacks skip them, so
        ' rebinding never resets what the user picked in the lists.
        If Not Page.IsPostBack Then
            AddAttributes()

            BindDept()
            BindSI()
            BindStatus()
            BindSite()
            BindType()

            ' Called after the lists are bound so the table for cboUpdateWhat's initial selection
            ' is visible when the page first appears.
            ToggleTables()
        End If
    End Sub

End Class
End Namespace
