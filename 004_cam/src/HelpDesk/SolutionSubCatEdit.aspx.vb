Imports System.Data.SqlClient
Namespace HelpDesk
Public Class SolutionSubCatEdit : Inherits System.Web.UI.Page
   Protected WithEvents rfvName As System.Web.UI.WebControls.RequiredFieldValidator
   Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

   ''' <summary>
   ''' objHelp is rebuilt in every Page_Load, so handlers on postback always have one; UserName is
   ''' the REMOTE_USER server variable and is attached to every log entry.
   ''' </summary>
   Dim objHelp As Helper
   Dim UserName As String
   Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
   Protected WithEvents lblSubCatID As System.Web.UI.WebControls.Label
   Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
   Protected WithEvents lblName As System.Web.UI.WebControls.Label
   Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
   Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
   ''' <summary>
   ''' Holds the parent category ID from the query string; it is used only when a new subcategory is
   ''' inserted.
   ''' </summary>
   Protected WithEvents lblCatID As System.Web.UI.WebControls.Label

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
   ''' Loads the subcategory name into the text box and into lblName, which keeps the loaded name
   ''' for the old-to-new line in the save log. If no row matches, Rows(0) throws, and the error is
   ''' logged with its stack trace and shown.
   ''' </summary>
   Private Sub BindCats()
      Dim SQL As String
      Dim ds As DataSet
      Try
         SQL = "SELECT SubCatName FROM SolutionSubCats WHERE SubCatID = " & lblSubCatID.Text
         ds = objHelp.GetDataSet(SQL)
         txtName.Text = ds.Tables(0).Rows(0)("SubCatName")
         lblName.Text = txtName.Text
      Catch ex As Exception
         Dim ErrMsg As String
         ErrMsg = "读取解决方案种类记录失败。"
         ErrMsg &= vbNewLine & vbNewLine
         ErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
         objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
         lblErrorMsg.Text &= ex.Message
         divError.Visible = True
      End Try
   End Sub

   ''' <summary>
   ''' The error display is reset before anything else, so divError.Visible later shows only what
   ''' this click raised.
   ''' </summary>
   Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
      lblErrorMsg.Text = ""
      divError.Visible = False
      Dim ErrMsg As String
      ' Permission is checked again on postback, and the save button is hidden for a refused user.
      If Not Secure() Then
         cmdSave.Visible = False
         Exit Sub
      End If
      ' A blank or whitespace-only name ends the click with nothing saved and nothing logged.
      If txtName.Text.Trim = "" Then Exit Sub
      Dim LogFields As String
      Dim LogCategory As SysLogCategory
      ' A SubCatID of 0 means a new subcategory; any other number edits that row.
      If CDbl(lblSubCatID.Text) = 0 Then
         LogFields = "新增解决方案记录"
         LogFields &= vbNewLine
         LogFields &= "解决方案名称 - '" & txtName.Text & "'."
      Else
         LogFields = "修改解决方案记录 (编号 " & lblSubCatID.Text & ")."
         LogFields &= vbNewLine
         LogFields &= "解决方案名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'."
      End If
      LogFields &= vbNewLine
      ' ValidateName gives False both for a duplicate and for a query that threw; the two cases
      ' are told apart by whether the error div became visible.
      If ValidateName() Then
         ' Save yields False when Execute reports failure or throws, and ErrMsg is filled only in
         ' the throw case.
         If Save(ErrMsg) Then
            chkClose.Checked = True
            LogCategory = SysLogCategory.Modification
            LogFields &= "修改解决方案记录成功。"
         Else
            LogCategory = SysLogCategory.Error
            LogFields &= "修改解决方案记录失败。"
            LogFields &= vbNewLine & vbNewLine
            LogFields &= ErrMsg
         End If
      ElseIf divError.Visible Then
         LogCategory = SysLogCategory.Error
         LogFields &= "修改解决方案记录失败。"
         LogFields &= vbNewLine & vbNewLine
         LogFields &= lblErrorMsg.Text
      Else
         LogCategory = SysLogCategory.Error
         LogFields &= "修改解决方案记录失败。解决方案名称"
         LogFields &= "The process failed because status name "
         LogFields &= "'" & txtName.Text & "' 已经存在。"
         lblErrorMsg.Text &= "解决方案名称已经存在。"
         divError.Visible = True
      End If
      objHelp.AddSysLog(LogFields, LogCategory, UserName)
   End Sub

   ''' <summary>
   ''' For ID 0 the new key comes from GetNextID and the parent comes from lblCatID; with parent 3
   ''' and name Bob's the values are (id, 3, N'Bob''s'). Otherwise only SubCatName changes, matched
   ''' by SubCatID.
   ''' </summary>
   Private Function GetSQL() As String
      Dim SQL As String
      If CDbl(lblSubCatID.Text) = 0 Then
         SQL = "INSERT INTO SolutionSubCats (SubCatID, CatID, SubCatName)"
         SQL &= "VALUES ("
         SQL &= objHelp.GetNextID("SolutionSubCats", "SubCatID", 1, 1) & ", "
         SQL &= lblCatID.Text & ", "
         SQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
         SQL &= ")"
      Else
         SQL = "UPDATE SolutionSubCats SET "
         SQL &= "SubCatName = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
         SQL &= "WHERE SubCatID = " & lblSubCatID.Text
      End If
      Return SQL
   End Function

   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      '在此处放置用户代码以初始化页面
      objHelp = New Helper
      UserName = Request.ServerVariables("REMOTE_USER")
      If Not Page.IsPostBack Then
         txtName.Attributes.Add("style", "width:100%")
         ' Both IDs are accepted only when numeric; the parent ID is read before BindCats, which
         ' needs only SubCatID.
         If Not Request.QueryString("CatID") Is Nothing Then
            If IsNumeric(Request.QueryString("CatID")) Then lblCatID.Text = Request.QueryString("CatID")
         End If
         If Not Request.QueryString("SubCatID") Is Nothing Then
            If IsNumeric(Request.QueryString("SubCatID")) Then
               lblSubCatID.Text = Request.QueryString("SubCatID")
               BindCats()
            End If
         End If
         ' Hides the save button at first load for users lacking the permission that fits add or
         ' edit mode.
         cmdSave.Visible = Secure()
      End If
   End Sub

   ''' <summary>
   ''' A thrown exception leaves the function without a Return, so it returns False.
   ''' </summary>
   Private Function Save(ByRef ErrMsg As String) As Boolean
      Try
         Return objHelp.Execute(GetSQL)
      Catch ex As Exception
         ErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
         lblErrorMsg.Text &= ex.Message
         divError.Visible = True
      End Try
   End Function

   ''' <summary>
   ''' Uses the same SolutionCatAdd and SolutionCatEdit tasks as the category page, chosen by
   ''' whether SubCatID is 0. A refusal is shown and logged as a security entry; an exception is
   ''' shown and returns False.
   ''' </summary>
   Private Function Secure() As Boolean
      Try
         Dim objSec As New Security
         If CDbl(lblSubCatID.Text) = 0 Then
            If Not objSec.GetPermission(Task.SolutionCatAdd) Then
               lblErrorMsg.Text = "新增解决方案记录被拒绝"
               divError.Visible = True
               Dim LogFields As String
               LogFields = "新增解决方案记录被拒绝。"
               objHelp.AddSysLog(LogFields, SysLogCategory.Security, UserName)
               Return False
            End If
         Else
            If Not objSec.GetPermission(Task.SolutionCatEdit) Then
               lblErrorMsg.Text = "修改解决方案记录被拒绝"
               divError.Visible = True
               Dim LogFields As String
               LogFields = "修改解决方案记录被拒绝。"
               objHelp.AddSysLog(LogFields, SysLogCategory.Security, UserName)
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
   ''' Names must be unique across the whole SolutionSubCats table, whatever their parent CatID. The
   ''' row being edited is excluded, so record 7 keeps its own name, and an exception returns False.
   ''' </summary>
   Private Function ValidateName() As Boolean
      Try
         Dim SQL As String
         Dim ds As DataSet
         SQL = "SELECT SubCatID FROM SolutionSubCats "
         SQL &= "WHERE SubCatName = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
         SQL &= "SubCatID <> " & lblSubCatID.Text
         ds = objHelp.GetDataSet(SQL)
         Return (ds.Tables(0).Rows.Count = 0)
      Catch ex As Exception
         lblErrorMsg.Text &= ex.Message
         divError.Visible = True
      End Try
   End Function
End Class
End Namespace
