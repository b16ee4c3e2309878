' Adds one IP range, made of four address octets and four mask octets, to the site whose numeric
' SiteID arrives in the query string. Page_Load runs on every request and creates the Helper and
' the user name that the other methods use for queries and log entries. On first load it also
' styles the inputs, shows the save button only with permission and fills in the site name. A save
' click rechecks permission and input, normalises the mask, rejects an address already stored,
' inserts the row and logs the outcome. Errors are appended to the error label and make the error
' panel visible.
Option Explicit On 

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports cam.Reports
Imports cam.Log
Imports cam.valdeNorLib

Namespace Sites

Public Class IPRangeEdit
    Inherits Page

    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents cboMask2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator4 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblSiteName As System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteID As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RangeValidator1 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents txtIP1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents RangeValidator2 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents txtIP2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents RangeValidator3 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents txtIP3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboMask3 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMask1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtIP4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cboMask4 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RangeValidator4 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Both are reassigned in Page_Load on every request, which runs before any click handler, so
    ''' they are always set when the handlers use them.
    ''' </summary>
    Private objHelp As Helper
    Private UserName As String

#Region " Web Form Designer Generated Code "

    'The following section of code required by Web Form Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Do not delete or move this code within the Page_Init sub procedure!
        InitializeComponent()
    End Sub

#End Region

    Private Sub CheckMask()
        If CDbl(cboMask1.SelectedItem.Value) < 255 Then SetIndex(cboMask2, 0)
        If CDbl(cboMask2.SelectedItem.Value) < 255 Then SetIndex(cboMask3, 0)
        If CDbl(cboMask3.SelectedItem.Value) < 255 Then SetIndex(cboMask4, 0)
    End Sub
    ''' <summary>
    ''' Each early exit writes no log entry. The error label is cleared first so that messages from
    ''' an earlier click do not pile up.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        lblErrorMsg.Text = ""
        divError.Visible = False

        ' Permission is checked again here rather than relying on the button having been hidden on
        ' first load. A denial shows its own message and logs a Security entry.
        If Not Secure() Then Exit Sub
        If Not Page.IsValid Then Exit Sub

        If txtIP1.Text.Trim = "" Then Exit Sub
        If txtIP2.Text.Trim = "" Then Exit Sub
        If txtIP3.Text.Trim = "" Then Exit Sub
        If txtIP4.Text.Trim = "" Then Exit Sub

        ' The mask is normalised before the log message is built, so the logged mask matches the
        ' one Save inserts.
        Call CheckMask()

        Dim ActivityLogMessage As String
        ActivityLogMessage = "新增地点IP范围" & lblSiteName.Text & "." & vbCrLf

        ActivityLogMessage = ActivityLogMessage & "IP地址 - '"
        ActivityLogMessage = ActivityLogMessage & txtIP1.Text & "."
        ActivityLogMessage = ActivityLogMessage & txtIP2.Text & "."
        ActivityLogMessage = ActivityLogMessage & txtIP3.Text & "."
        ActivityLogMessage = ActivityLogMessage & txtIP4.Text
        ActivityLogMessage = ActivityLogMessage & "'" & vbCrLf

        ActivityLogMessage = ActivityLogMessage & "子网掩码 - '"
        ActivityLogMessage = ActivityLogMessage & cboMask1.SelectedItem.Value & "."
        ActivityLogMessage = ActivityLogMessage & cboMask2.SelectedItem.Value & "."
        ActivityLogMessage = ActivityLogMessage & cboMask3.SelectedItem.Value & "."
        ActivityLogMessage = ActivityLogMessage & cboMask4.SelectedItem.Value
        ActivityLogMessage = ActivityLogMessage & "'" & vbCrLf

        Dim Severity As SysLogCategory
        Dim ErrMsg As String

        ' ValidateName returns False when its query throws, because its Catch sets no value. Its
        ' Catch also shows the error panel, which tells that case apart from an existing range.
        If Me.ValidateName = True Then
            ' ErrMsg starts as Nothing, and Save appends to it only when something throws. A plain
            ' False from Execute therefore logs a failure with no detail.
            If Me.Save(ErrMsg) = True Then
                chkClose.Checked = True
                Severity = SysLogCategory.Modification
                ActivityLogMessage = ActivityLogMessage & "成功"
                chkClose.Checked = True
            Else
                Severity = SysLogCategory.Error
                ActivityLogMessage = ActivityLogMessage & "失败"
                ActivityLogMessage = ActivityLogMessage & vbCrLf
                ActivityLogMessage = ActivityLogMessage & ErrMsg
            End If
        ElseIf divError.Visible Then
            Severity = SysLogCategory.Error
            ActivityLogMessage = ActivityLogMessage & "失败"
            ActivityLogMessage = ActivityLogMessage & vbCrLf
            ActivityLogMessage = ActivityLogMessage & lblErrorMsg.Text
        Else
            ' Reached when the lookup succeeded and found a row with the same four address octets.
            ' The mask and the site play no part in that match.
            Severity = SysLogCategory.Error
            ActivityLogMessage = ActivityLogMessage & "失败。IP范围 "
            ActivityLogMessage = ActivityLogMessage & "'" & txtIP1.Text & "."
            ActivityLogMessage = ActivityLogMessage & txtIP2.Text & "."
            ActivityLogMessage = ActivityLogMessage & txtIP3.Text & "."
            ActivityLogMessage = ActivityLogMessage & txtIP4.Text & "' "
            ActivityLogMessage = ActivityLogMessage & "已经存在。"
            lblErrorMsg.Text = lblErrorMsg.Text & "IP范围已经存在"
            divError.Visible = True
        End If
        ' Exactly one log entry is written per save attempt that passes the permission, validation
        ' and empty-field checks. Its severity follows the outcome.
        objHelp.AddSysLog(ActivityLogMessage, Severity, UserName)
    End Sub
    Private Sub GetSite()
        Try
            Dim strSQL As String
            ' lblSiteID is filled only after an IsNumeric check in Page_Load, and it is
            ' concatenated into the query unquoted, as a number.
            strSQL = "SELECT SiteName FROM Sites WHERE SiteID = " & lblSiteID.Text
            Dim dtrRows As DataRowCollection = objHelp.GetDataSet(strSQL).Tables(0).Rows
            ' When no site matches, the name label keeps its current text and no error is shown.
            If dtrRows.Count > 0 Then
                lblSiteName.Text = dtrRows(0).Item(0)
            End If
            dtrRows = Nothing
        Catch ex As Exception
            Dim ErrMsg As String
            ErrMsg = "读取地点名称失败。"
            ErrMsg = ErrMsg & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text = lblErrorMsg.Text & ex.Message
            divError.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Stretches each octet box and mask list to the full width of its container.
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
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper()
        ' Read on every request, including postbacks, so every log entry carries the user name the
        ' server reports.
        UserName = CType(Request.ServerVariables("REMOTE_USER"), String)
        If Not Page.IsPostBack Then
            InitAttributes()

            ' Secure also logs a Security entry and shows the denial message, so opening the page
            ' without permission is itself logged.
            cmdSave.Visible = Secure()

            ' A missing or non-numeric SiteID leaves lblSiteID empty. The label's text is kept in
            ' view state, which is how Save reads the site on a postback.
            If Not Request.QueryString("SiteID") Is Nothing Then
                If IsNumeric(Request.QueryString("SiteID")) Then
                    lblSiteID.Text = CType(Request.QueryString("SiteID"), String)
                    GetSite()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns Execute's result when nothing throws. If a conversion or the insert throws, the
    ''' function returns its default False, appends the message and stack trace to ErrMsg, and shows
    ''' the message on the page. CInt rounds, so an octet typed as 12.6 is stored as 13.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean
        Try
            Dim SQL As String

            SQL = "INSERT INTO SiteIPRanges ("
            SQL = SQL & "IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4, SiteID"
            SQL = SQL & ") VALUES ("
            SQL = SQL & CInt(txtIP1.Text) & ", "
            SQL = SQL & CInt(txtIP2.Text) & ", "
            SQL = SQL & CInt(txtIP3.Text) & ", "
            SQL = SQL & CInt(txtIP4.Text) & ", "
            SQL = SQL & CInt(cboMask1.SelectedItem.Value) & ", "
            SQL = SQL & CInt(cboMask2.SelectedItem.Value) & ", "
            SQL = SQL & CInt(cboMask3.SelectedItem.Value) & ", "
            SQL = SQL & CInt(cboMask4.SelectedItem.Value) & ", "
            SQL = SQL & CInt(lblSiteID.Text)
            SQL = SQL & ")"

            Save = objHelp.Execute(SQL)

        Catch Excep As Exception
            ErrMsg = ErrMsg & Excep.Message & vbCrLf & vbCrLf & Excep.StackTrace
            lblErrorMsg.Text = lblErrorMsg.Text & Excep.Message
            divError.Visible = True
        End Try
    End Function
    ''' <summary>
    ''' Sets each item's Selected flag by comparing its value, as a number, with Value. Every
    ''' non-matching item is deselected. CheckMask calls it with 0.
    ''' </summary>
    Private Function SetIndex(ByVal Combo As DropDownList, ByVal Value As Integer)
        For Each liItem As ListItem In Combo.Items
            liItem.Selected = CDbl(liItem.Value) = Value
        Next
    End Function
    ''' <summary>
    ''' Returns True only when the SiteIPAdd permission is granted. A denial shows a message, logs a
    ''' Security entry and hides the save button. An exception shows its message and returns the
    ''' default False.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            Dim objSecurity As Security
            objSecurity = New Security

            If Not objSecurity.GetPermission(Task.SiteIPAdd) Then
                lblErrorMsg.Text = "新增地点IP范围被拒绝"
                divError.Visible = True
                Dim ErrMsg As String = "新增地点IP范围被拒绝。"
                objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)
                cmdSave.Visible = False
                Return False
            End If

            Return True

        Catch Excep As Exception
            lblErrorMsg.Text = lblErrorMsg.Text & Excep.Message
            divError.Visible = True
        End Try
    End Function
    ''' <summary>
    ''' Checks the address rather than any name. It returns True when no row in SiteIPRanges has the
    ''' same four IP octets, across all sites and regardless of mask.
    ''' </summary>
    Private Function ValidateName() As Boolean
        Try
            Dim dsSites As DataSet
            Dim dtrRows As DataRowCollection
            Dim strSQL As String
            strSQL = "SELECT * FROM SiteIPRanges WHERE "
            strSQL = strSQL & "("
            ' CInt turns each input into a number before it enters the SQL text. Non-numeric input
            ' throws and is handled by the Catch.
            strSQL = strSQL & "(IP1 = " & CInt(txtIP1.Text) & ") AND "
            strSQL = strSQL & "(IP2 = " & CInt(txtIP2.Text) & ") AND "
            strSQL = strSQL & "(IP3 = " & CInt(txtIP3.Text) & ") AND "
            strSQL = strSQL & "(IP4 = " & CInt(txtIP4.Text) & ")"
            strSQL = strSQL & ") "
            dsSites = objHelp.GetDataSet(strSQL)
            dtrRows = dsSites.Tables(0).Rows
            Return (dtrRows.Count = 0)

        Catch Excep As Exception
            lblErrorMsg.Text = lblErrorMsg.Text & Excep.Message
            divError.Visible = True
        End Try
    End Function
End Class

End Namespace
