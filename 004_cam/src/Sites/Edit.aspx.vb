Imports SysLogCategory = cam.Logs.SysLogCategory


Namespace Sites
''' <summary>
''' Page for adding or editing one site: on first load it fills the boxes from the Sites row named
''' by the SiteID query value. On save it checks permission, then that the name is not already used
''' by another site, then inserts or updates. It writes one system log entry per save attempt,
''' recording the outcome.
''' </summary>
Public Class Edit
    Inherits System.Web.UI.Page

#Region " Variables "
    ''' <summary>
    ''' Created fresh in Page_Load on every request; every method here depends on it being set
    ''' first.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from the REMOTE_USER server variable and passed with each system log entry.
    ''' </summary>
    Private UserName As String
#End Region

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

#Region "Methods"

    ''' <summary>
    ''' Loads the site whose ID Page_Load placed in lblSiteID. The stored name is also copied to
    ''' lblName, which cmdSave_Click later reads as the old name when logging an edit.
    ''' </summary>
    Private Sub BindSite()
        Try
            Dim ds As DataSet
            Dim SQL As String = "SELECT SiteName, Address " & _
                                "FROM Sites " & _
                                "WHERE SiteID = " & _
                                lblSiteID.Text

            ds = New Helper().GetDataSet(SQL)
            With ds.Tables(0)
                If .Rows.Count > 0 Then
                    txtName.Text = CType(.Rows(0).Item("SiteName"), String)
                    lblName.Text = txtName.Text
                    ' A NULL address leaves the address box unchanged.
                    If Not .Rows(0).IsNull("Address") Then txtAddress.Text = CType(.Rows(0).Item("Address"), String)
                End If
            End With
        Catch ex As Exception
            ' The log gets the site ID, message and stack trace, while the page shows only the
            ' message.
            Dim ErrMsg As String = "读取地点纪录 (编号 " & lblSiteID.Text & ") 失败。"
            ErrMsg += vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: permission first, then a silent return on a blank name (no log),
    ''' then the log text is started before the outcome is known and completed in one of three
    ''' branches.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        lblErrorMsg.Text = ""
        divError.Visible = False

        Dim ErrMsg As String

        ' Secure has already shown and logged the denial, so only the button is hidden here.
        If Not Secure() Then
            cmdSave.Visible = False
            Return
        End If

        If txtName.Text.Trim = "" Then Return

        Dim LogMsg As String
        ' A SiteID of 0 selects the add path and any other value the edit path; GetSQL and Secure
        ' branch on the same test.
        If CDbl(lblSiteID.Text) = 0 Then
            LogMsg = "新增地点纪录"
            LogMsg &= vbCrLf
            LogMsg &= "地点名称 - '" & txtName.Text & "'" & vbCrLf
            LogMsg &= "地址 - " & txtAddress.Text
        Else
            LogMsg = "修改地点纪录 (编号 " & lblSiteID.Text & "). "
            LogMsg &= vbCrLf
            LogMsg &= "地点名称由 '" & lblName.Text & "' 修改为 '" & _
                        txtName.Text & "'"
            LogMsg &= vbCrLf
            LogMsg &= "地址 - " & txtAddress.Text
        End If
        LogMsg &= vbCrLf


        Dim LogCategory As SysLogCategory
        ' ValidateName returns False both for a duplicate name and when its query throws.
        If ValidateName() Then
            If Save(ErrMsg) Then
                chkClose.Checked = True
                LogCategory = SysLogCategory.Modification
                LogMsg &= "成功"
            Else
                LogCategory = SysLogCategory.Error
                LogMsg &= "失败"
                LogMsg &= vbCrLf & vbCrLf
                LogMsg &= ErrMsg
            End If
        ElseIf divError.Visible Then
            LogCategory = SysLogCategory.Error
            LogMsg &= "失败"
            LogMsg &= vbCrLf & vbCrLf
            LogMsg &= lblErrorMsg.Text
        Else
            LogCategory = SysLogCategory.Error
            LogMsg &= "失败。地点名称 "
            LogMsg &= "'" & txtName.Text & "' 已经存在。"
            lblErrorMsg.Text &= "地点名称已经存在"
            divError.Visible = True
        End If
        objHelp.AddSysLog(LogMsg, LogCategory, UserName)
    End Sub

    ''' <summary>
    ''' Builds an INSERT for SiteID 0, otherwise an UPDATE of that ID. Text is trimmed, single
    ''' quotes are doubled and N prefixes mark Unicode literals, so O'Neil becomes N'O''Neil'. A
    ''' blank address is written as NULL; a new ID comes from GetNextID.
    ''' </summary>
    Private Function GetSQL() As String
        If CDbl(lblSiteID.Text) = 0 Then
            GetSQL = "INSERT INTO Sites (SiteID, SiteName, Address)"
            GetSQL &= "VALUES ("
            GetSQL &= objHelp.GetNextID("Sites", "SiteID", 1, 1) & _
                        ", "
            GetSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & _
                    "', "
            If txtAddress.Text.Trim.Equals("") Then
                GetSQL &= "NULL"
            Else
                GetSQL &= "N'" & _
                    txtAddress.Text.Trim.Replace("'", "''") & "'"
            End If
            GetSQL &= ")"
        Else
            GetSQL = "UPDATE Sites SET "
            GetSQL &= "SiteName = N'" & txtName.Text.Trim.Replace("'", "''") & _
                        "', "
            If txtAddress.Text.Trim.Equals("") Then
                GetSQL &= "Address = NULL "
            Else
                GetSQL &= "Address = N'" & _
                    txtAddress.Text.Trim.Replace("'", "''") & "' "
            End If
            GetSQL &= "WHERE SiteID = " & lblSiteID.Text
        End If
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Not Page.IsPostBack Then
            txtName.Attributes.Add("style", "width:100%")
            txtAddress.Attributes.Add("style", "width:100%")

            ' Only a numeric SiteID is copied to the label; otherwise lblSiteID keeps whatever
            ' value the page markup gives it.
            If Not Request.QueryString("SiteID") Is Nothing Then
                If IsNumeric(Request.QueryString("SiteID")) Then
                    lblSiteID.Text = Request.QueryString("SiteID")
                    BindSite()
                End If
            End If
            ' Secure also logs a denial, so an unauthorised first visit is recorded even before
            ' any click.
            cmdSave.Visible = Secure()
        End If
    End Sub

    ''' <summary>
    ''' Returns Helper.Execute's result. On an exception it appends the message and stack trace to
    ''' ErrMsg for the caller's log and returns the default False.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean
        Try
            Return objHelp.Execute(GetSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Checks the add or edit permission according to SiteID, logging each denial under the
    ''' Security category. If the check itself throws, it shows the message and returns the default
    ''' False.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            Dim objSec As New Security

            If CDbl(lblSiteID.Text) = 0 Then
                ' Adding a new site.
                ' Check if the user has permissions to add site:
                If Not objSec.GetPermission(Task.SiteAdd) Then
                    lblErrorMsg.Text = "新增地点纪录被拒绝"
                    divError.Visible = True
                    Dim LogMsg As String = "新增地点纪录被拒绝。"
                    objHelp.AddSysLog(LogMsg, SysLogCategory.Security, UserName)
                    Return False
                End If
            Else
                ' Modifying an existing site.
                ' Check if users has permissions to modify site:
                If Not objSec.GetPermission(Task.SiteEdit) Then
                    lblErrorMsg.Text = "修改地点纪录被拒绝"
                    divError.Visible = True

                    Dim LogMsg As String = "修改地点纪录被拒绝。"
                    objHelp.AddSysLog(LogMsg, SysLogCategory.Security, UserName)
                    Return False
                End If
            End If
            Return True

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Counts sites with the same trimmed name but a different ID, so a site may keep its own name.
    ''' For a new site (ID 0) every row is compared. True means no clash.
    ''' </summary>
    Private Function ValidateName() As Boolean
        Try
            Dim ds As DataSet
            Dim SQL As String = "SELECT SiteID FROM Sites "
            SQL &= "WHERE SiteName = N'" & _
                   txtName.Text.Trim.Replace("'", "''") & "' AND "
            SQL &= "SiteID <> " & lblSiteID.Text
            ds = objHelp.GetDataSet(SQL)
            Return (ds.Tables(0).Rows.Count = 0)
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

#End Region

End Class
End Namespace
