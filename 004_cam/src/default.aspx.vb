Imports System.Web
Imports System.Web.UI.WebControls

''' <summary>
''' The start page: logs a user in through Security.Authenticate and then shows the menu of every area.
''' Every page reads the login name from the "user" cookie; logging out expires it.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    Protected WithEvents pnlLogin As Panel
    Protected WithEvents pnlMenu As Panel
    Protected WithEvents txtUserName As TextBox
    Protected WithEvents txtPassword As TextBox
    Protected WithEvents cmdLogin As Button
    Protected WithEvents lblUser As Label
    Protected WithEvents lblErrorMsg As Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.QueryString("logout") <> "" Then
            SetUserCookie("", Date.Now.AddDays(-1))
            Response.Redirect("default.aspx")
        End If
        Dim user As HttpCookie = Request.Cookies("user")
        pnlMenu.Visible = Not user Is Nothing
        pnlLogin.Visible = user Is Nothing
        If Not user Is Nothing Then lblUser.Text = Server.HtmlEncode(New CAMUser(user.Value).DisplayName)
    End Sub

    Private Sub cmdLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLogin.Click
        Dim ok As Boolean
        Dim expired As Boolean
        Try
            ok = New Security().Authenticate(txtUserName.Text.Trim, txtPassword.Text)
            If Not ok Then lblErrorMsg.Text = "用户名称或密码错误"
        Catch ex As Exception
            ' Authenticate throws for an expired account.
            expired = New CAMUser(txtUserName.Text.Trim).Expired
            If Not expired Then lblErrorMsg.Text = ex.Message
        End Try
        If expired Then Response.Redirect("expired.aspx")
        If ok Then
            SetUserCookie(New CAMUser(txtUserName.Text.Trim).LoginName, Date.MinValue)
            Response.Redirect("default.aspx")
        End If
    End Sub

    Private Sub SetUserCookie(ByVal Value As String, ByVal Expires As Date)
        Dim cookie As New HttpCookie("user", Value)
        cookie.Path = "/"
        If Expires <> Date.MinValue Then cookie.Expires = Expires
        Response.Cookies.Add(cookie)
    End Sub
End Class
