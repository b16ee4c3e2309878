' Builds a navigation tree of computers grouped by site, then by department, from the Computers,
' Sites and Depts tables. Page_Load creates the shared Helper and reads the user name, and only on
' the first request binds the site list. BindDepts and BindGrid are public, so other code can call
' them to fetch the departments of a site and the computers of a site and department. All three
' queries use -1 for a missing site or department and match it to NULL columns. On any failure the
' error is logged with the user name and nothing is bound or returned.
Namespace Computer
Public Class ConsoleLeft
    Inherits System.Web.UI.Page

    '声明控件
    Protected WithEvents dlSites As System.Web.UI.WebControls.DataList
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '将用户代码置于下面，以便初始化页面。
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Created anew in Page_Load on each request; every query and log call goes through it, so the
    ''' binding methods need Page_Load to have run first.
    ''' </summary>
    Dim objHelp As Helper
    ''' <summary>
    ''' Read from REMOTE_USER and stored with each error log entry; it may be empty if the request
    ''' is not authenticated.
    ''' </summary>
    Dim UserName As String

    Public Function BindDepts(ByVal SiteID As Integer) As DataSet
        Try
            Dim strSQL As String
            strSQL = "SELECT DISTINCT "
            ' DISTINCT collapses this branch to at most one row, a DeptID -1 pseudo-department,
            ' present only when some computer at the site has no department; ISNULL(SiteID, -1)
            ' lets SiteID -1 match computers with no site.
            strSQL &= SiteID & " AS SiteID, -1 AS DeptID, N'-- 沒有部门 --' AS DeptName "
            strSQL &= "FROM Computers "
            strSQL &= "WHERE (ISNULL(SiteID, -1) = " & SiteID & ") AND "
            strSQL &= "(DeptID IS NULL) "
            strSQL &= "UNION ALL "
            strSQL &= "SELECT " & SiteID & ", Depts.DeptID, DeptName "
            strSQL &= "FROM Depts "
            strSQL &= "WHERE DeptID IN ("
            strSQL &= "SELECT DeptID FROM Computers "
            strSQL &= "WHERE DeptID IS NOT NULL AND "
            ' The second branch lists only departments that own at least one computer at this
            ' site, and any negative SiteID maps to SiteID IS NULL.
            If SiteID < 0 Then
                strSQL &= "SiteID IS NULL"
            Else
                strSQL &= "SiteID = " & SiteID
            End If
            strSQL &= ")"
            ' ORDER BY sorts the whole union, so the pseudo-department is placed among the real
            ' names by its text.
            strSQL &= " ORDER BY DeptName"

            Return objHelp.GetDataSet(strSQL)
        Catch ex As Exception
            Dim strErr As String = "读取部门列表失败。"
            strErr &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strErr, SysLogCategory.Error, UserName)
        End Try
    End Function

    Public Function BindGrid(ByVal SiteID As Integer, ByVal DeptID As Integer) As DataSet
        Try
            Dim strSQL As String
            strSQL = "SELECT ComputerID, ComputerName "
            strSQL &= "FROM Computers WHERE "
            ' A negative ID selects NULL columns, matching the -1 pseudo-rows; e.g. SiteID 2,
            ' DeptID -1 lists computers at site 2 with no department.
            If SiteID < 0 Then
                strSQL &= "(SiteID IS NULL) AND "
            Else
                strSQL &= "(SiteID = " & SiteID & ") AND "
            End If
            If DeptID < 0 Then
                strSQL &= "(DeptID IS NULL) "
            Else
                strSQL &= "(DeptID = " & DeptID & ") "
            End If
            strSQL &= "ORDER BY ComputerName"

            Return objHelp.GetDataSet(strSQL)
        Catch ex As Exception
            Dim strErr As String = "读取计算机列表失败。"
            strErr &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strErr, SysLogCategory.Error, UserName)
        End Try
    End Function

    '绑定地点
    Private Sub BindSites()
        Try
            Dim strSQL As String
            strSQL = "SELECT DISTINCT "
            ' This row appears only when some computer has no site, and its -1 is the value the
            ' other methods treat as NULL.
            strSQL &= "-1 AS SiteID, N'-- 沒有地点 --' AS Site "
            strSQL &= "FROM Computers "
            strSQL &= "WHERE (SiteID Is NULL) "
            strSQL &= "UNION ALL "
            strSQL &= "SELECT Sites.SiteID, SiteName "
            strSQL &= "FROM Sites "
            ' Only sites that at least one computer refers to are listed.
            strSQL &= "WHERE SiteID IN (SELECT SiteID FROM Computers) "

            strSQL &= "ORDER BY Site"

            Dim ds As DataSet = objHelp.GetDataSet(strSQL)

            dlSites.DataSource = ds
            dlSites.DataBind()
        Catch ex As Exception
            Dim strErr As String = "读取地点列表失败。"
            strErr &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strErr, SysLogCategory.Error, UserName)
        End Try
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页面的用户代码
        objHelp = New Helper

        UserName = Request.ServerVariables("REMOTE_USER")
        ' Binding only on the first request leaves the list to view state on postbacks.
        If Not Page.IsPostBack Then
            BindSites()
        End If
    End Sub

End Class
End Namespace
