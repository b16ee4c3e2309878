Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class EditLicense
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents txtLicenseKey As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdAdd As System.Web.UI.WebControls.Button

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#End Region

    Private objHelp As Helper
    Private UserName As String

    ''' <summary>
    ''' Runs the add steps in order: reset the error display, re-check permission, validate the key,
    ''' then store it. A system log entry is written for every outcome. Permission is checked again
    ''' here because the button's visibility is only decided on the first load.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        Dim ErrMsg As String

        lblErrorMsg.Text = ""
        divError.Visible = False

        If Not (Secure()) Then Exit Sub

        ' add permission
        Dim AttemptMsg As String = "添加用戶证" & vbCrLf
        ' The log message is built up across the steps, so each outcome (rejected key, storage
        ' error or success) is recorded with the trimmed key that was attempted.
        AttemptMsg += "'" & txtLicenseKey.Text.Trim & "'" & vbCrLf

        ' A quantity of 0 means the key is rejected. This covers a key that matches nothing and
        ' also a key that matches at counter 0, since both give 0.
        If GetLicQty(txtLicenseKey.Text) = 0 Then
            AttemptMsg += "失败。" & vbCrLf & "用戶证号码不正确"
            objHelp.AddSysLog(AttemptMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text += "用戶证号码不正确"
            divError.Visible = True
            Exit Sub
        End If

        If Save(ErrMsg) Then
            ' chkClose is set only after a successful save. On failure it is left as it was and
            ' the error is shown instead.
            chkClose.Checked = True
            AttemptMsg += "成功" & vbCrLf
            objHelp.AddSysLog(AttemptMsg, SysLogCategory.Modification, UserName)
        Else
            AttemptMsg += "失败。" & vbCrLf & ErrMsg
            objHelp.AddSysLog(AttemptMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text += ErrMsg
            divError.Visible = True
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        objHelp = New Helper

        If Not (Page.IsPostBack) Then
            Dim objSec As New Security

            ' The add button is shown only to users with the ConfigEdit permission. This is set
            ' once, on the first load, and view state keeps it across postbacks.
            cmdAdd.Visible = objSec.GetPermission(Task.ConfigEdit)
            txtLicenseKey.Style.Add("width", "100%")
        End If
    End Sub

    ''' <summary>
    ''' Finds the quantity encoded in a key by trying counter values 0 to 5000. Each value i gives
    ''' the seed i*11+7 (i=0 gives 7, i=2 gives 29). That seed is hashed with MD5 twice, once with a
    ''' fixed suffix and once with the upper-cased server name, and the first i whose hash equals
    ''' the key is returned. With no match the function ends without a Return and yields 0. One call
    ''' can cost up to 10002 hashes.
    ''' </summary>
    Private Function GetLicQty(ByVal License As String) As Integer
        Dim i As Integer
        Dim MachineName As String = System.Web.HttpContext.Current.Server.MachineName.ToUpper
        Dim LicKey1 As String
        Dim LicKey2 As String

        ' One fixed key is accepted outright, with a very large quantity, before any hashing.
        If License = "D1947BD11C254BD030AC461A7E9F5ABF" Then
            Return 9999999
        End If

        For i = 0 To 5000
            Dim s1 As String = (i * 11 + 7) & "~\[]"
            Dim s2 As String = (i * 11 + 7) & MachineName
            LicKey1 = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(s2, "MD5")
            LicKey2 = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(s1, "MD5")

            ' The hash helper returns upper-case hex, so the key must be entered in that form to
            ' be found equal.
            If LicKey2 = License Or LicKey1 = License Then
                Return i
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns True when a row with the trimmed key is already in Lic. If the query throws, the
    ''' error is added to ErrMsg and shown on the page, and the function returns False by default.
    ''' </summary>
    Private Function LicExist(ByRef ErrMsg As String) As Boolean
        ' Checks if the license key already exists in the database

        Try
            Dim strSQL As String
            Dim objDataTable As DataTable

            ' Single quotes are doubled so the key can sit inside a SQL string literal.
            strSQL = "SELECT * FROM Lic" & _
                " WHERE License = '" & Me.txtLicenseKey.Text.Trim.Replace("'", "''") & "'"
            objDataTable = objHelp.GetDataSet(strSQL).Tables(0)

            If objDataTable.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            ErrMsg = ErrMsg & e.Message & vbCrLf & vbCrLf & e.StackTrace
            Me.lblErrorMsg.Text += e.Message + "<br>"
            Me.divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Stores the trimmed key in Lic unless it is already there, and returns the result of
    ''' Helper.Execute. A duplicate is turned into an exception so it takes the same path as a
    ''' database error: the message is appended to ErrMsg and shown on the page, and result stays
    ''' False.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean
        Dim strSQL As String
        Dim result As Boolean

        Try
            If LicExist(ErrMsg) Then
                Throw New Exception("License key has already registered")
            End If

            strSQL = "INSERT INTO Lic" & _
            " (License) VALUES " & _
            "('" & Me.txtLicenseKey.Text.Trim.Replace("'", "''") & "')"

            result = objHelp.Execute(strSQL)
        Catch e As Exception
            ErrMsg = ErrMsg & e.Message & vbCrLf & vbCrLf & e.StackTrace
            Me.lblErrorMsg.Text += e.Message + "<br>"
            Me.divError.Visible = True
        End Try

        Return result
    End Function

    ''' <summary>
    ''' On denial it shows a message, logs a Security entry and hides the add button, so the user
    ''' cannot try again from this page. If the permission check throws, the error is shown and the
    ''' function returns False by default.
    ''' </summary>
    Private Function Secure() As Boolean
        ' Purpose   : To check whether this is the user allowed to add records
        ' Pre-req   :
        ' Arguments : none
        ' Returns   : True if the user is allowed

        Try
            Dim ErrMsg As String
            Dim objSec As New Security

            If Not (objSec.GetPermission(Task.ConfigEdit)) Then
                ' Denied for add permission
                Me.lblErrorMsg.Text = "Add license permission denied"
                divError.Visible = True

                ErrMsg = "User attempts to add license failed due to permission denied."
                objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)

                Me.cmdAdd.Visible = False

                Return False
            End If

            Return True
        Catch e As Exception
            Me.lblErrorMsg.Text += e.Message + "<br>"
            Me.divError.Visible = True
        End Try
    End Function

End Class
