' Code-behind for a web page that edits one software record: its name, version, licence count
' (CAL), approval flag, computer-display flag and group. On first load, Page_Load fills the group
' list and then the record, copying the stored values both into editable controls and into
' read-only "before" labels and checkboxes. On save, cmdSave_Click rechecks permission, checks
' that the name is unique, runs an UPDATE, and writes one system-log entry comparing the before
' controls with the edited ones. After a successful save, an optional alert mail is sent that uses
' the same before/after controls.
Imports System.Web.UI.WebControls

Namespace Software

Public Class Edit
    Inherits System.Web.UI.Page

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

    ''' <summary>
    ''' Created again in every Page_Load, so it is never kept between requests.
    ''' </summary>
    Private objHelp As Helper

    ''' <summary>
    ''' Windows login of the caller, attached to every system-log entry this page writes.
    ''' </summary>
    Private UserName As String

    ''' <summary>
    ''' Fills cboGroup with all groups plus a blank entry, so that index 0 always means "no group",
    ''' which is what Save and BindSoftware rely on.
    ''' </summary>
    Private Sub BindGroup()
        Try
            Dim SQL As String = "SELECT * FROM SoftwareGroups ORDER BY GroupName"
            Dim ds As DataSet = objHelp.GetDataSet(SQL)
            Dim newRow As DataRow = ds.Tables(0).NewRow
            ' Assumes the first column of SoftwareGroups is the id and the second is the name. The
            ' blank row gets id 0.
            newRow(0) = "0"
            newRow(1) = ""
            ds.Tables(0).Rows.Add(newRow)
            Dim dv As DataView = ds.Tables(0).DefaultView
            ' An empty name sorts before any other name, so groups "Office" and "Tools" become "",
            ' "Office", "Tools", with the blank entry at index 0.
            dv.Sort = "GroupName"
            cboGroup.DataSource = dv
            cboGroup.DataBind()
        Catch ex As Exception
            Dim ErrMsg As String = "读取软件群组失败。"
            ErrMsg &= vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Must run after BindGroup, because SetIndex can only select a group that is already in
    ''' cboGroup.
    ''' </summary>
    Private Sub BindSoftware()
        Try
            Dim SQL As String = "SELECT * FROM Software WHERE SoftwareID = " & SqlNumber(lblSoftwareID.Text)
            ' Rows(0) throws when no record has this id, and the Catch block then logs and shows
            ' the error.
            Dim dr As DataRow = objHelp.GetDataSet(SQL).Tables(0).Rows(0)
            txtName.Text = dr("Description")
            txtCAL.Text = dr("CAL")
            chkAuthorized.Checked = dr("Approved")
            If Not dr.IsNull("Version") Then
                txtVersion.Text = dr("Version")
            End If
            If Not dr.IsNull("GroupID") Then
                SetIndex(cboGroup, dr("GroupID"))
            End If

            ' These labels and checkboxes keep the values as loaded, so cmdSave_Click and SendMail
            ' can report old values next to the edited ones.
            lblName.Text = txtName.Text
            lblVersion.Text = txtVersion.Text
            lblCAL.Text = txtCAL.Text
            chkApproved.Checked = chkAuthorized.Checked
            chkShownOnComputer.Checked = dr("ShowOnComputer")
            If cboGroup.SelectedIndex > 0 Then
                lblGroup.Text = cboGroup.SelectedItem.Text
            End If
            dr = Nothing
        Catch ex As Exception
            Dim ErrMsg As String = "读取软件纪录 (编号 " & lblSoftwareID.Text & ") 失败。"
            ErrMsg &= vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Save is the only handler that writes to the database. Permission is checked again here, not
    ''' only when the button is shown.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        If Not Secure() Then
            cmdSave.Visible = False
            Exit Sub
        End If
        ' Returns quietly with no log entry, leaving any earlier error text on screen.
        If txtName.Text.Trim = "" Or Not IsNumeric(txtCAL.Text) Then Exit Sub
        lblErrorMsg.Text = ""
        divError.Visible = False
        Dim ErrMsg As String
        Dim EventType As SysLogCategory
        Dim LogMsg As String = "修改软件纪录 (编号 " & lblSoftwareID.Text & ")."
        LogMsg &= vbCrLf
        LogMsg &= "软件名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'" & vbCrLf
        LogMsg &= "版本由 '" & lblVersion.Text & "' 修改为 '" & txtVersion.Text & "'" & vbCrLf
        LogMsg &= "许可证数量由 '" & lblCAL.Text & "' 修改为 '" & txtCAL.Text & "'" & vbCrLf
        LogMsg &= "授权由 "
        If chkApproved.Checked Then
            LogMsg &= "允许 "
        Else
            LogMsg &= "不允许 "
        End If
        LogMsg &= "修改为 "
        If chkAuthorized.Checked Then
            LogMsg &= "允许"
        Else
            LogMsg &= "不允许"
        End If
        LogMsg &= vbCrLf
        ' The whole log text is built before the update, and exactly one entry is written,
        ' whichever branch below is taken.
        LogMsg &= "群组名称由 '" & lblGroup.Text & "' 修改为 '" & cboGroup.SelectedItem.Text & "'" & vbCrLf & vbCrLf
        If ValidateName() Then
            If Save(ErrMsg) Then
                chkClose.Checked = True
                EventType = SysLogCategory.Modification
                LogMsg &= "成功"
                ' The mail is sent after "success" is already in the log text, so a mail failure
                ' does not change the logged result.
                SendMail()
            Else
                EventType = SysLogCategory.Error
                LogMsg &= "失败" & vbCrLf & vbCrLf & ErrMsg
            End If
        ElseIf divError.Visible Then
            ' ValidateName shows the error and returns False when the query itself fails.
            EventType = SysLogCategory.Error
            LogMsg &= "失败" & vbCrLf & vbCrLf & lblErrorMsg.Text
        Else
            EventType = SysLogCategory.Error
            LogMsg &= "失败。软件名称 "
            LogMsg &= "'" & txtName.Text & "' 已经存在。"
            lblErrorMsg.Text &= "软件已经存在"
            divError.Visible = True
        End If
        objHelp.AddSysLog(LogMsg, EventType, UserName)
    End Sub

    ''' <summary>
    ''' Called only on first load; the client handlers are attached to the CAL box and the
    ''' authorization checkbox.
    ''' </summary>
    Private Sub InitAttributes()
        txtCAL.Attributes.Add("style", "width:100%")
        txtCAL.Attributes.Add("onblur", "validateCAL()")
        txtName.Attributes.Add("style", "width:100%")
        txtVersion.Attributes.Add("style", "width:100%")
        cboGroup.Attributes.Add("style", "width:100%")
        chkAuthorized.Attributes.Add("onclick", "toggleCAL()")
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")
        If Not Page.IsPostBack Then
            InitAttributes()
            BindGroup()
            ' A missing or non-numeric SoftwareID leaves lblSoftwareID unchanged, and no record is
            ' loaded.
            If Not Request.QueryString("SoftwareID") Is Nothing Then
                If IsNumeric(Request.QueryString("SoftwareID")) Then
                    lblSoftwareID.Text = Request.QueryString("SoftwareID")
                    BindSoftware()
                End If
            End If
            ' Secure also sets whether txtCAL is read-only.
            cmdSave.Visible = Secure()
        End If
    End Sub

    ''' <summary>
    ''' Returns False without setting ErrMsg when CAL is not numeric or is negative, so the log then
    ''' shows a failure with no detail.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean
        If Not IsNumeric(txtCAL.Text) Then Exit Function
        If CDbl(txtCAL.Text) < 0 Then Exit Function
        Try
            Dim SQL As New String("UPDATE Software SET ")
            SQL &= "Description = N'" & txtName.Text.Trim.Replace("'", "''") & "', "
            SQL &= "ShowOnComputer = " & IIf(chkShownOnComputer.Checked, 1, 0) & ", "
            SQL &= "Approved = " & IIf(chkAuthorized.Checked, 1, 0) & ", "
            ' An unapproved package is always stored with CAL 0, whatever was typed.
            If chkAuthorized.Checked Then
                SQL &= "CAL = " & SqlNumber(txtCAL.Text) & ", "
            Else
                SQL &= "CAL = 0, "
            End If
            If txtVersion.Text.Trim = "" Then
                SQL &= "Version = NULL, "
            Else
                SQL &= "Version = N'" & txtVersion.Text.Trim.Replace("'", "''") & "', "
            End If
            ' Index 0 is the blank entry added by BindGroup and is stored as NULL, not as group 0.
            If cboGroup.SelectedIndex = 0 Then
                SQL &= "GroupID = NULL"
            Else
                SQL &= "GroupID = " & SqlNumber(cboGroup.SelectedItem.Value)
            End If
            SQL &= " WHERE SoftwareID = " & SqlNumber(lblSoftwareID.Text)
            Return objHelp.Execute(SQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Chooses the add permission when the id is 0 and the edit permission otherwise. If
    ''' lblSoftwareID cannot be converted, the Catch block runs and the function returns False.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            Dim oSecure As New Security
            txtCAL.ReadOnly = Not oSecure.GetPermission(Task.SoftwareLicense)
            If CDbl(lblSoftwareID.Text) = 0 Then
                If Not oSecure.GetPermission(Task.SoftwareAdd) Then
                    lblErrorMsg.Text = "新增软件被拒绝"
                    divError.Visible = True
                    Dim LogMsg As String = "新增软件被拒绝。"
                    objHelp.AddSysLog(LogMsg, SysLogCategory.Security, UserName)
                    Return False
                End If
            Else
                If Not oSecure.GetPermission(Task.SoftwareEdit) Then
                    lblErrorMsg.Text = "修改软件被拒绝"
                    divError.Visible = True
                    Dim LogMsg As String = "修改软件被拒绝。"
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
    ''' Sends one mail when either alert setting is on, with a section for each setting that is on.
    ''' </summary>
    Private Sub SendMail()
        Try
            If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfCalChanged)) Or _
                Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSoftwareAuthorizationChanged)) Then
                Dim objMail As New EmailAgent
                objMail.AddText("<p>User """ & UserName & """ modified 软件""" & lblName.Text & """</p>")
                If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSoftwareAuthorizationChanged)) Then
                    objMail.AddText("授权由 ")
                    If chkApproved.Checked Then
                        objMail.AddText("允许")
                    Else
                        objMail.AddText("不允许 ")
                    End If
                    objMail.AddText(" 修改为 ")
                    If chkAuthorized.Checked Then
                        objMail.AddText("允许<br>")
                    Else
                        objMail.AddText("不允许 <br>")
                    End If
                End If
                If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfCalChanged)) Then
                    ' The CAL line appears only when the package is now approved. A new CAL of 0
                    ' is written as "no limit": for example, old 5 and new 0 read "from 5 to no
                    ' limit".
                    If chkAuthorized.Checked Then
                        objMail.AddText("许可证数量由 " & lblCAL.Text & " 修改为 ")
                        If CDbl(txtCAL.Text) = 0 Then
                            objMail.AddText("没限制")
                        Else
                            objMail.AddText(txtCAL.Text)
                        End If
                    End If
                End If
                objMail.Subject = "软件许可证数量及授权改变"
                objMail.Send()
            End If
        Catch ex As Exception
            ' Replaces, rather than appends to, any error text already shown. Mail errors are not
            ' written to the system log.
            lblErrorMsg.Text = ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Reads the number in the server's culture, then writes it with invariant formatting, so a
    ''' decimal comma becomes a point in the SQL. Input that is not numeric throws.
    ''' </summary>
    Private Function SqlNumber(ByVal Value As String) As String
        Return CDbl(Value).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Compares every item with the value, so only the matching item stays selected. The comparison
    ''' uses CDbl, so each item value must be numeric; the blank item's "0" is.
    ''' </summary>
    Private Sub SetIndex(ByVal Combo As DropDownList, ByVal Value As Integer)
        Dim I As ListItem
        For Each I In Combo.Items
            I.Selected = (CDbl(I.Value) = Value)
        Next
    End Sub

    Private Function ValidateName() As Boolean
        Try
            ' Trims the name the same way Save does, so it looks for exactly the text that would
            ' be stored.
            Dim SQL As New String("SELECT SoftwareID FROM Software ")
            SQL &= "WHERE Description = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
            ' Leaves out the record being edited, so saving a record under its own name does not
            ' count as a duplicate.
            SQL &= "SoftwareID <> " & SqlNumber(lblSoftwareID.Text)
            Dim ds As DataSet = objHelp.GetDataSet(SQL)
            Return (ds.Tables(0).Rows.Count = 0)
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

End Class

End Namespace
