' Adds or edits one row of the IPRanges table, which holds an address as four octet columns and a
' mask as four more. The page is in edit mode whenever lblIP holds an address and in add mode when
' it is empty. On first load, an "ip" query value that passes IsIPAddress switches the page to
' edit mode, and BindIP fills the inputs. On save, cmdSave_Click checks permission through Secure,
' validates the inputs, normalizes the mask with CheckMask and rejects duplicates with
' ValidateName. It then runs GetSQL's statement through Save and logs the outcome, with SendMail
' on success. lblIP and lblMask keep the original address and mask across postbacks, so the UPDATE
' and the log text can still name the row as it was.
Imports System.Web.UI.WebControls

Public Class IPEdit
    Inherits System.Web.UI.Page
    Protected WithEvents txtIP1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtIP2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtIP3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtIP4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboMask1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMask2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMask3 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblIP As System.Web.UI.WebControls.Label
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMask As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator4 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RangeValidator1 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents RangeValidator2 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents RangeValidator3 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents RangeValidator4 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents cboMask4 As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' Created again in Page_Load on every request and used for logging, queries and config
    ''' lookups.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Read from the REMOTE_USER server variable on each load and written into every log entry.
    ''' </summary>
    Private UserName As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub BindIP()

        Dim strSQL As String
        Dim s(), sql As String

        Try
            s = lblIP.Text.Split(CChar("."))

            strSQL = "SELECT * FROM IPRanges WHERE "
            strSQL += "IP1 = " & s(0) & " AND "
            strSQL += "IP2 = " & s(1) & " AND "
            strSQL += "IP3 = " & s(2) & " AND "
            strSQL += "IP4 = " & s(3)

            Dim ds As DataSet = New Helper().GetDataSet(strSQL)
            With ds.Tables(0).Rows
                If .Count > 0 Then
                    txtIP1.Text = CStr(.Item(0).Item("IP1"))
                    txtIP2.Text = CStr(.Item(0).Item("IP2"))
                    txtIP3.Text = CStr(.Item(0).Item("IP3"))
                    txtIP4.Text = CStr(.Item(0).Item("IP4"))
                    ' If no list item has the stored mask value, SetIndex leaves no item selected
                    ' in that list.
                    SetIndex(cboMask1, CInt(.Item(0).Item("Mask1")))
                    SetIndex(cboMask2, CInt(.Item(0).Item("Mask2")))
                    SetIndex(cboMask3, CInt(.Item(0).Item("Mask3")))
                    SetIndex(cboMask4, CInt(.Item(0).Item("Mask4")))
                    ' Keeps the mask as it was loaded, in dotted form, so edit-mode log text can
                    ' show it as the old value.
                    lblMask.Text = .Item(0).Item("Mask1") & "."
                    lblMask.Text &= .Item(0).Item("Mask2") & "."
                    lblMask.Text &= .Item(0).Item("Mask3") & "."
                    lblMask.Text &= .Item(0).Item("Mask4")
                End If
            End With
        Catch ex As Exception
            ' The log entry gets the address, the message and the stack trace, while the user sees
            ' only the message.
            sql = "读取IP过滤记录 (" & lblIP.Text & ") 失败。"
            sql &= Chr(13) & Chr(10) & Chr(13) & Chr(10)
            sql &= ex.Message & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.StackTrace
            objHelp.AddSysLog(sql, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Sub

    Private Sub CheckMask()

        If CDbl(cboMask1.SelectedItem.Value) < 255 Then
            SetIndex(cboMask2, 0)
        End If
        If CDbl(cboMask2.SelectedItem.Value) < 255 Then
            SetIndex(cboMask3, 0)
        End If
        If CDbl(cboMask3.SelectedItem.Value) < 255 Then
            SetIndex(cboMask4, 0)
        End If

    End Sub

    ''' <summary>
    ''' Each guard exits silently, and the order is permission, then validators, then non-empty,
    ''' then digit-only. Range limits come only from the validators through Page.IsValid, because
    ''' IsNumber accepts any run of digits.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        If Not Secure() Then
            Exit Sub
        End If

        If Not Page.IsValid Then
            Exit Sub
        End If

        If txtIP1.Text.Trim = "" Then
            Exit Sub
        End If

        If txtIP2.Text.Trim = "" Then
            Exit Sub
        End If

        If txtIP3.Text.Trim = "" Then
            Exit Sub
        End If

        If txtIP4.Text.Trim = "" Then
            Exit Sub
        End If

        If Not (IsNumber(txtIP1.Text) AndAlso IsNumber(txtIP2.Text) AndAlso IsNumber(txtIP3.Text) AndAlso IsNumber(txtIP4.Text) _
            AndAlso IsNumber(cboMask1.SelectedItem.Value) AndAlso IsNumber(cboMask2.SelectedItem.Value) _
            AndAlso IsNumber(cboMask3.SelectedItem.Value) AndAlso IsNumber(cboMask4.SelectedItem.Value)) Then
            Exit Sub
        End If

        ' Runs before the log text and GetSQL read the lists, so the mask that is logged and the
        ' mask that is saved are the same.
        CheckMask()

        Dim sqllog, SysLog As String
        Dim ErrMsg As String
        Dim Category As SysLogCategory

        ' Empty lblIP means add mode. SysLog becomes the system log entry and sqllog becomes the
        ' alert email body.
        If lblIP.Text = "" Then
            SysLog = "新增IP过滤记录" & Chr(13) & Chr(10)
            SysLog &= "IP地址 - '" & txtIP1.Text & "." & txtIP2.Text & "." & txtIP3.Text & "." & txtIP4.Text & "'" & Chr(13) & Chr(10)
            SysLog &= "子网掩码 - '" & cboMask1.SelectedItem.Value & "." & cboMask2.SelectedItem.Value & "." & cboMask3.SelectedItem.Value & "." & cboMask4.SelectedItem.Value & "'" & Chr(13) & Chr(10)

            sqllog = "用戶" & """" & UserName & """" & " added new IP过滤记录 "
            sqllog &= txtIP1.Text & "." & txtIP2.Text & "." & txtIP3.Text & "." & txtIP4.Text
            sqllog &= " ("
            sqllog &= cboMask1.SelectedItem.Value & "."
            sqllog &= cboMask2.SelectedItem.Value & "."
            sqllog &= cboMask3.SelectedItem.Value & "."
            sqllog &= cboMask4.SelectedItem.Value & ")"
        Else
            SysLog = "修改IP过滤记录" & Chr(13) & Chr(10)
            SysLog &= "IP地址由 '" & lblIP.Text & "' 修改为 '" & txtIP1.Text & "." & txtIP2.Text & "." & txtIP3.Text & "." & txtIP4.Text & "'" & Chr(13) & Chr(10)
            SysLog &= "子网掩码由 '" & lblMask.Text & "' 修改为 '" & cboMask1.SelectedItem.Value & "." & cboMask2.SelectedItem.Value & "." & cboMask3.SelectedItem.Value & "." & cboMask4.SelectedItem.Value & "'" & Chr(13) & Chr(10)

            sqllog = "用戶" & """" & UserName & """" & " 修改IP过滤记录 " & Chr(13) & Chr(10)
            sqllog &= "由 " & lblIP.Text & " (" & lblMask.Text & ")" & Chr(13) & Chr(10)
            sqllog &= "修改为 " & txtIP1.Text & "." & txtIP2.Text & "." & txtIP3.Text & "." & txtIP4.Text
            sqllog &= " ("
            sqllog &= cboMask1.SelectedItem.Value & "."
            sqllog &= cboMask2.SelectedItem.Value & "."
            sqllog &= cboMask3.SelectedItem.Value & "."
            sqllog &= cboMask4.SelectedItem.Value & ")"
        End If

        ' ValidateName also returns False when its query throws, so a query failure lands in this
        ' duplicate branch.
        If ValidateName() Then
            If Save(ErrMsg) Then
                ' Set only after a successful save.
                chkClose.Checked = True
                Category = SysLogCategory.Modification
                SysLog &= "成功"
                SendMail(sqllog)
            Else
                Category = SysLogCategory.Error
                SysLog &= "失败"
                SysLog &= Chr(13) & Chr(10)
                SysLog &= ErrMsg
            End If
        Else
            Category = SysLogCategory.Error
            SysLog &= "失败。IP过滤记录 "
            SysLog &= "'" & txtIP1.Text & "." & txtIP2.Text & "." & txtIP3.Text & "." & txtIP4.Text & "' "
            SysLog &= "已经存在。"
            lblErrorMsg.Text &= "IP过滤记录已经存在。"
            divError.Visible = True
        End If
        ' One log entry for each attempt that passed validation: Modification on success, Error
        ' otherwise.
        objHelp.AddSysLog(SysLog, Category, UserName)

    End Sub

    Private Function GetSQL() As String

        Dim strSQL As String

        If lblIP.Text = "" Then
            strSQL = "INSERT INTO IPRanges ("
            strSQL &= "IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4"
            strSQL &= ") VALUES ("
            strSQL &= txtIP1.Text & ", "
            strSQL &= txtIP2.Text & ", "
            strSQL &= txtIP3.Text & ", "
            strSQL &= txtIP4.Text & ", "
            strSQL &= cboMask1.SelectedItem.Value & ", "
            strSQL &= cboMask2.SelectedItem.Value & ", "
            strSQL &= cboMask3.SelectedItem.Value & ", "
            strSQL &= cboMask4.SelectedItem.Value
            strSQL &= ")"
        Else
            Dim s() As String = lblIP.Text.Split(CChar("."))

            strSQL = "UPDATE IPRanges SET "
            strSQL &= "IP1 = " & txtIP1.Text & ", "
            strSQL &= "IP2 = " & txtIP2.Text & ", "
            strSQL &= "IP3 = " & txtIP3.Text & ", "
            strSQL &= "IP4 = " & txtIP4.Text & ", "
            strSQL &= "Mask1 = " & cboMask1.SelectedItem.Value & ", "
            strSQL &= "Mask2 = " & cboMask2.SelectedItem.Value & ", "
            strSQL &= "Mask3 = " & cboMask3.SelectedItem.Value & ", "
            strSQL &= "Mask4 = " & cboMask4.SelectedItem.Value & " "
            strSQL &= "WHERE "
            strSQL &= "IP1 = " & s(0) & " AND "
            strSQL &= "IP2 = " & s(1) & " AND "
            strSQL &= "IP3 = " & s(2) & " AND "
            strSQL &= "IP4 = " & s(3)
        End If

        Return strSQL

    End Function

    ''' <summary>
    ''' Makes each input stretch to the width of its container; this is called only on the first
    ''' load.
    ''' </summary>
    Private Sub InitAttributes()

        txtIP1.Attributes.Add("style", "width:100%")
        txtIP2.Attributes.Add("style", "width:100%")
        txtIP3.Attributes.Add("style", "width:100%")
        txtIP4.Attributes.Add("style", "width:100%")

        cboMask1.Attributes.Add("style", "width:100%")
        cboMask2.Attributes.Add("style", "width:100%")
        cboMask3.Attributes.Add("style", "width:100%")
        cboMask4.Attributes.Add("style", "width:100%")

    End Sub

    ''' <summary>
    ''' Page fields do not survive between requests, so objHelp and UserName are set again on every
    ''' load. The mode is chosen only on the first request, and a missing or invalid "ip" leaves the
    ''' page in add mode.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New cam.Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Not Page.IsPostBack Then
            InitAttributes()
            If Not Request.QueryString("ip") Is Nothing Then
                If Request.QueryString("ip") <> "" AndAlso IsIPAddress(Request.QueryString("ip")) Then
                    lblIP.Text = Request.QueryString("ip")
                    BindIP()
                End If
            End If

            ' Secure also logs a denial and shows the message, so a user without permission sees
            ' the refusal as soon as the page opens.
            cmdSave.Visible = Secure()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a non-empty trimmed string made entirely of characters Char.IsDigit
    ''' accepts; there is no length or size limit, so "999" passes.
    ''' </summary>
    Private Function IsNumber(ByVal Text As String) As Boolean

        If Text Is Nothing OrElse Text.Trim = "" Then
            Return False
        End If
        Dim c As Char
        For Each c In Text.Trim
            If Not Char.IsDigit(c) Then
                Return False
            End If
        Next
        Return True

    End Function

    Private Function IsIPAddress(ByVal Text As String) As Boolean

        Dim s() As String = Text.Split(CChar("."))
        If s.Length <> 4 Then
            Return False
        End If
        Dim part As String
        For Each part In s
            If Not IsNumber(part) Then
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Returns whatever Helper.Execute returns. On an exception it appends the message and stack
    ''' trace to ErrMsg and returns False by default.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean

        Try
            Return objHelp.Execute(GetSQL())
        Catch ex As Exception
            ErrMsg = ErrMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Function

    ''' <summary>
    ''' Marks each item selected exactly when its numeric value equals Value. Every item's Value
    ''' must parse as a number, or CDbl throws.
    ''' </summary>
    Private Function SetIndex(ByVal Combo As DropDownList, ByVal Value As Integer)

        Dim Item As ListItem
        For Each Item In Combo.Items
            ' The comparison result is assigned, so any item that does not match is also
            ' deselected.
            Item.Selected = CDbl(Item.Value) = Value
        Next

    End Function

    ''' <summary>
    ''' Checks IPFilterAdd or IPFilterEdit depending on the mode. A denial sets the error label,
    ''' writes a Security log entry, hides cmdSave and returns False. If the permission check
    ''' throws, the message is shown and False is returned by default.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            Dim objSecurity As New Security
            If lblIP.Text = "" Then
                If Not objSecurity.GetPermission(Task.IPFilterAdd) Then
                    lblErrorMsg.Text = "新增IP过滤记录被拒绝"
                    divError.Visible = True
                    Dim SysLog As String = "新增IP过滤记录被拒绝。"
                    objHelp.AddSysLog(SysLog, SysLogCategory.Security, UserName)
                    cmdSave.Visible = False
                    Return False
                End If
            Else
                If Not objSecurity.GetPermission(Task.IPFilterEdit) Then
                    lblErrorMsg.Text = "修改IP过滤记录被拒绝"
                    divError.Visible = True
                    Dim SysLog As String = "修改IP过滤记录被拒绝。"
                    objHelp.AddSysLog(SysLog, SysLogCategory.Security, UserName)
                    cmdSave.Visible = False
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
    ''' Sends only when the SendEmailAlertIfIpFilterChanged setting is on, with the subject chosen
    ''' by mode. A failure here replaces the error label text rather than adding to it.
    ''' </summary>
    Private Sub SendMail(ByVal Message As String)

        Try
            If objHelp.GetDefaultValue(Config.SendEmailAlertIfIpFilterChanged) Then
                Dim objEmail As New EmailAgent
                objEmail.AddText(Message)
                If lblIP.Text = "" Then
                    objEmail.Subject = "新增IP过滤记录"
                Else
                    objEmail.Subject = "修改IP过滤记录"
                End If
                objEmail.Send()
                objEmail = Nothing
            End If
        Catch ex As Exception
            lblErrorMsg.Text = ex.Message
            divError.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when no other row has the entered address; the mask is not compared. In edit
    ''' mode, the AND NOT clause on the original octets excludes the row being edited, so saving
    ''' with the address unchanged is not a duplicate.
    ''' </summary>
    Private Function ValidateName() As Boolean

        Try
            Dim s() As String
            Dim sql As String = "SELECT * FROM IPRanges WHERE "

            sql &= "("
            sql &= "(IP1 = " & txtIP1.Text & ") AND "
            sql &= "(IP2 = " & txtIP2.Text & ") AND "
            sql &= "(IP3 = " & txtIP3.Text & ") AND "
            sql &= "(IP4 = " & txtIP4.Text & ")"
            sql &= ") "

            If lblIP.Text <> "" Then
                s = lblIP.Text.Split(CChar("."))
                sql &= "AND NOT ("
                sql &= "IP1 = " & s(0) & " AND "
                sql &= "IP2 = " & s(1) & " AND "
                sql &= "IP3 = " & s(2) & " AND "
                sql &= "IP4 = " & s(3)
                sql &= ")"
            End If

            Dim ds As DataSet = objHelp.GetDataSet(sql)
            ' An empty result means no conflicting row exists.
            Return (ds.Tables(0).Rows.Count = 0)
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Function

End Class
