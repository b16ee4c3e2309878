Imports System.Web.UI.WebControls
Imports SysLogCategory = cam.Logs.SysLogCategory


Namespace Sites
''' <summary>
''' Page listing the IP ranges of one site in a grid and letting permitted users delete the checked
''' rows. Each successful or failed delete is recorded in the system log. Rows are identified by
''' their dotted IP text, which BindGrid and Delete build with the same SQL expression.
''' </summary>
Public Class IPRange
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Variables"
    ''' <summary>
    ''' Created in Page_Load on every request before any other method uses it.
    ''' </summary>
    Private objHelp As Helper
    Private UserName As String
#End Region

#Region "Method"

    ''' <summary>
    ''' Each octet column is converted to text and joined with dots, so IP1..IP4 of 10, 0, 0, 1 show
    ''' as 10.0.0.1. The mask is formatted the same way.
    ''' </summary>
    Private Sub BindGrid()
        Try

            Dim SQL As String = "SELECT SiteID, "
            SQL &= "CONVERT(VARCHAR(3), IP1) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), IP2) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), IP3) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), IP4) AS IP, "
            SQL &= "CONVERT(VARCHAR(3), Mask1) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), Mask2) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), Mask3) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), Mask4) AS Mask "
            SQL &= "FROM SiteIPRanges WHERE SiteID = " & _
                    lblSiteID.Text
            dgItems.DataSource = objHelp.GetDataSet(SQL)
            dgItems.DataBind()

        Catch ex As Exception
            Dim ErrMsg As String = "读取地点IP范围纪录失败。"
            ErrMsg += vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Permission is checked again at click time, not only when the page first loaded. A denial
    ''' hides the delete button, its separator and the checkbox column, and logs the attempt.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim objSec As New Security

        ' Check if users has permissions to delete site's IP:
        If objSec.GetPermission(Task.SiteIPDelete) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "Delete 地点IP范围纪录被拒绝"
            divError.Visible = True
            cmdDelete.Visible = False
            lblSepDel.Visible = False
            dgItems.Columns(0).Visible = cmdDelete.Visible

            Dim LogMsg As String = "删除地点IP范围纪录被拒绝。"
            objHelp.AddSysLog(LogMsg, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' IP is a comma-separated list of quoted dotted addresses placed inside IN. Rows are matched
    ''' by rebuilding the same dotted text and are limited to the current site. An exception is
    ''' appended to ErrMsg and the default False is returned.
    ''' </summary>
    Private Function Delete(ByVal IP As String, ByRef ErrMsg As String) As Boolean

        Try
            Dim SQL As String = "DELETE FROM SiteIPRanges WHERE "
            SQL &= "CONVERT(VARCHAR(3), IP1) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), IP2) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), IP3) + '.' + "
            SQL &= "CONVERT(VARCHAR(3), IP4) IN (" & IP & ") "
            SQL &= "AND SiteID = " & lblSiteID.Text
            Return objHelp.Execute(SQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Function

    Private Sub DeleteClick()
        Dim cbSelect As CheckBox
        Dim SiteID As Integer
        Dim IPIDDelete As String = ""
        Dim IPForDelete As String = ""
        Dim ErrMsg As String = ""

        ' Reset error messages.
        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each dgRow As DataGridItem In dgItems.Items
            'Get the checkbox
            cbSelect = CType(CType(dgRow.Cells(0), TableCell).Controls(1), CheckBox)
            SiteID = CType(dgItems.DataKeys(dgRow.ItemIndex), Integer)
            If cbSelect.Checked Then
                IPIDDelete &= _
                    "'" & dgRow.Cells(1).Text & "'" & ","
                ' Each deleted range is listed in the log as IP and mask.
                IPForDelete &= """" & dgRow.Cells(1).Text & " (" & _
                                dgRow.Cells(2).Text & """)" & vbCrLf
            End If
        Next
        ' With nothing checked, no delete runs and nothing is logged.
        If Not IPIDDelete = "" Then

            IPIDDelete = _
                IPIDDelete.Substring(0, IPIDDelete.Length - 1)

            Dim LogMsg As String = "删除以下地点IP范围纪录"
            Dim LogCategory As SysLogCategory
            If Delete(IPIDDelete, ErrMsg) Then
                LogMsg &= "成功。"
                LogCategory = SysLogCategory.Modification
                ' The grid is rebound only after a successful delete.
                BindGrid()

            Else
                LogMsg &= "失败。"
                LogCategory = SysLogCategory.Error
            End If
            LogMsg &= vbCrLf & vbCrLf
            LogMsg &= IPForDelete
            LogMsg &= vbCrLf & vbCrLf
            If Not ErrMsg = "" Then LogMsg &= ErrMsg

            objHelp.AddSysLog(LogMsg, LogCategory, UserName)
        End If

    End Sub

    ''' <summary>
    ''' ItemIndex is -1 for header and footer rows, which have no checkbox.
    ''' </summary>
    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        If e.Item.ItemIndex >= 0 Then
            Dim cbSelect As CheckBox = CType(CType(e.Item.Cells(0), TableCell).Controls(1), CheckBox)
            ' Calls the setTDColor client script whenever the row's checkbox is clicked.
            cbSelect.Attributes.Add("onclick", "setTDColor(this)")
        End If
    End Sub

    ''' <summary>
    ''' Shows the site's name above the grid; if no row matches, the label is left as it is.
    ''' </summary>
    Private Sub GetSite()
        Try
            Dim SQL As String = "SELECT SiteName FROM Sites WHERE SiteID = " & lblSiteID.Text
            Dim dr As DataRowCollection = objHelp.GetDataSet(SQL).Tables(0).Rows
            If dr.Count > 0 Then
                lblSite.Text = CType(dr(0)(0), String)
            End If
        Catch ex As Exception
            Dim ErrMsg As String = "读取地点名称失败。"
            ErrMsg += vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Page.IsPostBack Then
            ' When chkReload arrives checked on a postback, errors are cleared and the grid is
            ' rebound once. The box is unchecked so later postbacks do not repeat this.
            If chkReload.Checked Then
                chkReload.Checked = False
                lblErrorMsg.Text = ""
                divError.Visible = False
                BindGrid()
            End If
        Else
            ' The checkDelete client script runs first; returning false from it cancels the
            ' postback.
            cmdDelete.Attributes.Add("onclick", "return checkDelete();")

            ' Secure page.
            Secure()

            ' Secure has already run, so an expired session redirects before any site data is
            ' read.
            If Not Request.QueryString("SiteID") Is Nothing Then
                If IsNumeric(Request.QueryString("SiteID")) Then
                    lblSiteID.Text = Request.QueryString("SiteID")
                    GetSite()
                    BindGrid()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Redirects expired sessions and sets the visibility of the add link, delete button and
    ''' checkbox column from the user's permissions.
    ''' </summary>
    Private Sub Secure()
        Try
            Dim objSec As New Security
            If objSec.IsExpired Then
                Response.Redirect("../expired.aspx")
                Return
            End If

            ' Hide/Display first options.
            lnkAdd.Visible = objSec.GetPermission(Task.SiteIPAdd)
            ' Each separator follows the visibility of the control it belongs to.
            lblSepAdd.Visible = lnkAdd.Visible
            cmdDelete.Visible = _
                    objSec.GetPermission(Task.SiteIPDelete)
            lblSepDel.Visible = cmdDelete.Visible
            dgItems.Columns(0).Visible = cmdDelete.Visible

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
            Response.Redirect("../default.aspx")
        End Try
    End Sub

#End Region

End Class
End Namespace
