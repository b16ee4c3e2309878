Namespace Computer

    Public Class AdvanceSearch
        Inherits System.Web.UI.Page

        Protected WithEvents cboDeptID As System.Web.UI.WebControls.DropDownList
        Protected WithEvents cboTypeID As System.Web.UI.WebControls.DropDownList

        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

        Protected WithEvents txtComputerName As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtIP As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtModel As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtOS As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtSerialNo As System.Web.UI.WebControls.TextBox
        Protected WithEvents cboStatus As System.Web.UI.WebControls.DropDownList
        Protected WithEvents txtAssetNo As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtVendor As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtPODate As System.Web.UI.WebControls.TextBox
        Protected WithEvents lnkCal As System.Web.UI.WebControls.HyperLink
        Protected WithEvents txtInvoiceNo As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtPO As System.Web.UI.WebControls.TextBox
        Protected WithEvents cboSI As System.Web.UI.WebControls.DropDownList
        Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
        Protected WithEvents txtMAExpiryDate As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMANo As System.Web.UI.WebControls.TextBox

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

        Protected WithEvents cboSiteID As System.Web.UI.WebControls.DropDownList
        Private objHelp As Helper

        Private Sub BindDept()

            Dim objErr As New [Error]("Bind Department")

            Try
                ' SELECT * must still return DeptID and DeptName. If either is missing, setting
                ' the row throws, the catch runs and the list stays unbound.
                Dim strSQL As String = "SELECT * FROM Depts ORDER BY DeptName"
                Dim ds As DataSet = objHelp.GetDataSet(strSQL)

                ' Zero stands for "all" in this list, so no real department may use ID 0, or the
                ' two entries could not be told apart.
                Dim dr As DataRow = ds.Tables(0).NewRow
                dr("DeptID") = 0
                dr("DeptName") = "-- 全部 --"
                ' The added row goes to the end of the table, so the ORDER BY alone would leave
                ' "all" last. The view sort below places it by name among the others.
                ds.Tables(0).Rows.Add(dr)

                Dim dv As DataView = ds.Tables(0).DefaultView
                dv.Sort = "DeptName"

                cboDeptID.DataSource = dv
                cboDeptID.DataBind()

            Catch ex As Exception
                objErr.SysEx = ex
                ' The message is appended rather than replaced, so several failing lists on one
                ' load all show their errors together.
                lblErrorMsg.Text &= objErr.ErrMsg
                divError.Visible = True
            End Try
        End Sub

        Private Sub BindSI()

            Dim objErr As New [Error]("Bind SI")

            Try
                Dim strSQL As String = "select SID, SIName FROM SI ORDER BY SIName"
                Dim ds As DataSet = objHelp.GetDataSet(strSQL)

                Dim dr As DataRow = ds.Tables(0).NewRow
                dr("SID") = 0
                dr("SIName") = "-- 全部 --"
                ds.Tables(0).Rows.Add(dr)

                Dim dv As DataView = ds.Tables(0).DefaultView
                dv.Sort = "SIName"

                cboSI.DataSource = dv
                cboSI.DataBind()

            Catch ex As Exception
                objErr.SysEx = ex
                lblErrorMsg.Text &= objErr.ErrMsg
                divError.Visible = True
            End Try
        End Sub


        Private Sub BindSite()

            Dim objErr As New [Error]("Bind Site")

            Try
                ' This query has no ORDER BY, so the view sort further down is the only ordering
                ' of this list.
                Dim strSQL As String = "select SiteID, SiteName from Sites "
                Dim ds As DataSet = objHelp.GetDataSet(strSQL)

                Dim dr As DataRow = ds.Tables(0).NewRow
                dr("SiteID") = 0
                dr("SiteName") = "-- 全部 --"
                ds.Tables(0).Rows.Add(dr)

                Dim dv As DataView = ds.Tables(0).DefaultView
                dv.Sort = "SiteName"

                cboSiteID.DataSource = dv
                cboSiteID.DataBind()

            Catch ex As Exception
                objErr.SysEx = ex
                lblErrorMsg.Text &= objErr.ErrMsg
                divError.Visible = True
            End Try
        End Sub

        Private Sub BindStatus()

            Dim objErr As New [Error]("Bind Site")

            Try
                ' This query has no ORDER BY either, so the view's sort on Status decides the
                ' order.
                Dim strSQL As String = "select StatusID, Status from ComputerStatuses "
                Dim ds As DataSet = objHelp.GetDataSet(strSQL)

                Dim dr As DataRow = ds.Tables(0).NewRow
                dr("StatusID") = 0
                dr("Status") = "-- 全部 --"
                ds.Tables(0).Rows.Add(dr)

                Dim dv As DataView = ds.Tables(0).DefaultView
                dv.Sort = "Status"

                cboStatus.DataSource = dv
                cboStatus.DataBind()

            Catch ex As Exception
                objErr.SysEx = ex
                lblErrorMsg.Text &= objErr.ErrMsg
                divError.Visible = True
            End Try
        End Sub


        Private Sub BindType()

            Dim objErr As New [Error]("Bind Type")

            Try
                Dim strSQL As String = "select * from MachineTypes order by TypeName"
                Dim ds As DataSet = objHelp.GetDataSet(strSQL)

                Dim dr As DataRow = ds.Tables(0).NewRow
                dr("TypeID") = 0
                dr("TypeName") = "-- 全部 --"
                ds.Tables(0).Rows.Add(dr)

                Dim dv As DataView = ds.Tables(0).DefaultView
                dv.Sort = "TypeName"

                cboTypeID.DataSource = dv
                cboTypeID.DataBind()

            Catch ex As Exception
                objErr.SysEx = ex
                lblErrorMsg.Text &= objErr.ErrMsg
                divError.Visible = True
            End Try
        End Sub

        Private Sub InitAttributes(ByVal Parent As System.Web.UI.Control)
            ' Loops through the Controls in the specified Parent and sets
            ' their width style
            Dim ctrl As System.Web.UI.Control
            ' Every TextBox and DropDownList found is stretched, including those inside nested
            ' containers such as panels.
            For Each ctrl In Parent.Controls
                If TypeOf ctrl Is System.Web.UI.WebControls.TextBox Then
                    With CType(ctrl, System.Web.UI.WebControls.TextBox)
                        .Style.Add("width", "100%")
                    End With
                ElseIf TypeOf ctrl Is System.Web.UI.WebControls.DropDownList Then
                    With CType(ctrl, System.Web.UI.WebControls.DropDownList)
                        .Style.Add("width", "100%")
                    End With
                ElseIf ctrl.HasControls Then
                    InitAttributes(ctrl)
                End If
            Next
        End Sub
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' Lists are filled only on the first request and keep their items through ViewState on
            ' postbacks, so objHelp is created only here and stays Nothing on postbacks.
            If Not Page.IsPostBack Then
                InitAttributes(Me)
                objHelp = New Helper

                ' Each Bind call needs objHelp already set. A failing list only adds its own
                ' message, so the rest still load.
                BindDept()
                BindSite()
                BindType()
                BindStatus()
                BindSI()

            End If

        End Sub

    End Class

End Namespace
