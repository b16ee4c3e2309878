Imports System.Web.UI.WebControls

Namespace Peripherals

''' <summary>
''' Add-or-edit form for one peripheral record, where an ID of 0 in txtPeripheralID means a new
''' record in Secure, GetSQL and cmdSave_Click.
''' </summary>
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

    Protected WithEvents cboBrands As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboCats As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox


    Protected WithEvents txtPeripheralID As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' When a postback arrives with one of these set to a brand or category ID, Page_Load rebinds
    ''' that list, selects the ID, then clears the box so the rebind happens only once.
    ''' </summary>
    Protected WithEvents txtBrandID As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCatID As System.Web.UI.WebControls.TextBox


    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lnkNewBrand As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents lnkNewCat As System.Web.UI.WebControls.HyperLink
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

    Private objHelp As Helper
    Private UserName As String

    ''' <summary>
    ''' On failure the full message and stack trace go to the system log under UserName, while the
    ''' page shows only the short message.
    ''' </summary>
    Private Sub BindBrands()
        Try
            Dim sql As String = "select BrandID, Brand from Brands order by Brand"
            Dim ds As DataSet

            ds = objHelp.GetDataSet(sql)

            cboBrands.DataSource = ds
            cboBrands.DataBind()

        Catch ex As Exception
            Dim ErrMsg As String = "读取品牌失败。"
            ErrMsg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindCats()
        Dim Err As New [Error]("Bind Category")

        Try
            Dim sql As String = "select CatID, Category from Cats order by Category"
            Dim ds As DataSet

            ds = objHelp.GetDataSet(sql)

            cboCats.DataSource = ds
            cboCats.DataBind()

        Catch ex As Exception
            Dim ErrMsg As String = "读取外设种类失败。"
            ErrMsg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Loads the record named in txtPeripheralID, selects its brand and category, and fills the
    ''' description; if no row is found the controls keep their current values.
    ''' </summary>
    Private Sub BindPeripheral()
        Dim ds As DataSet
        Dim sql As String
        Dim row As DataRow
        Dim ex As Exception

        Try
            sql = "select * from Peripherals where PeripheralID = " + txtPeripheralID.Text
            ds = objHelp.GetDataSet(sql)

            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    row = ds.Tables(0).Rows(0)

                    SetIndex(cboBrands, row("BrandID"))
                    SetIndex(cboCats, row("CatID"))
                    Me.txtDescription.Text = row("Description")

                    row = Nothing
                    ' Snapshot of the stored content, e.g. brand "X", description "Y", category
                    ' "Z" gives "X Y Z", which cmdSave_Click later writes to the log as the old
                    ' value.
                    lblName.Text = cboBrands.SelectedItem.Text + " "
                    lblName.Text &= txtDescription.Text + " "
                    lblName.Text &= cboCats.SelectedItem.Text
                End If
            End If
        Catch ex
            Dim ErrMsg As String = "读取外设纪录 (编号 " & txtPeripheralID.Text & ") 失败。"
            ErrMsg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub


    ''' <summary>
    ''' Order is clear errors, check permission, check input, resolve the ID, build the log text,
    ''' save, then log.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        lblErrorMsg.Text = ""
        divError.Visible = False

        Dim ErrMsg, LogMsg As String
        Dim LogCat As SysLogCategory

        ' Secure has already shown and logged the denial, so the button is simply hidden.
        If Not Secure() Then
            cmdSave.Visible = False
            Exit Sub
        End If

        If Me.txtDescription.Text.Trim = "" Or cboBrands.Items.Count = 0 Or cboCats.Items.Count = 0 Then Exit Sub

        Dim ID As Integer

        ' The text box string is converted to Integer implicitly, so non-numeric text throws here;
        ' 0 is replaced by a newly issued ID.
        ID = txtPeripheralID.Text

        If ID = 0 Then
            ID = objHelp.GetNextID("Peripherals", "PeripheralID", 1, 1)
        End If

        ' Tests the text box rather than ID, because ID has already been replaced for new records
        ' while the text still holds 0.
        If txtPeripheralID.Text = 0 Then
            LogMsg = "新增外设. "
            LogMsg &= vbCrLf
            LogMsg &= "内容 - '" & cboBrands.SelectedItem.Text & " "
            LogMsg &= txtDescription.Text & " "
            LogMsg &= cboCats.SelectedItem.Text & "."
        Else
            LogMsg = "修改accessory record (编号 " & txtPeripheralID.Text & "). "
            LogMsg &= vbCrLf
            LogMsg &= "内容由 " & vbCrLf & "'" & lblName.Text & "' " & vbCrLf
            LogMsg &= "修改为 '" & cboBrands.SelectedItem.Text & " "
            LogMsg &= txtDescription.Text & " "
            LogMsg &= cboCats.SelectedItem.Text & "'"
        End If

        LogMsg &= vbCrLf

        ' After a successful insert the new ID is stored, so a second save on the same page
        ' updates that record instead of inserting again.
        If Save(ID, ErrMsg) = True Then
            If txtPeripheralID.Text = 0 Then
                txtPeripheralID.Text = ID
            End If

            Me.chkClose.Checked = True

            LogCat = SysLogCategory.Modification
            LogMsg &= "成功"
        Else
            LogCat = SysLogCategory.Error
            LogMsg &= "失败"
            LogMsg &= vbCrLf & vbCrLf & ErrMsg
        End If

        ' A log entry is written on both outcomes: Modification on success, Error with the failure
        ' details otherwise.
        objHelp.AddSysLog(LogMsg, LogCat, UserName)
    End Sub

    ''' <summary>
    ''' Builds an INSERT when the text box holds 0, otherwise an UPDATE keyed on ID; list values
    ''' pass through CInt, and the trimmed description has each single quote doubled inside an
    ''' N'...' literal, so O'Neil becomes N'O''Neil'.
    ''' </summary>
    Private Function GetSQL(ByVal ID As Integer) As String
        Dim sql As String

        If txtPeripheralID.Text = 0 Then
            sql = "INSERT INTO Peripherals ("
            sql &= "PeripheralID, BrandID, CatID, Description"
            sql &= ") VALUES ("
            sql &= ID & ", "
            sql &= CInt(cboBrands.SelectedItem.Value) & ", "
            sql &= CInt(cboCats.SelectedItem.Value) & ", "
            sql &= "N'" & Me.txtDescription.Text.Trim.Replace("'", "''") & "'"
            sql &= ")"

        Else
            sql = "UPDATE Peripherals SET "
            sql &= "BrandID = " & CInt(Me.cboBrands.SelectedItem.Value) & ", "
            sql &= "CatID = " & CInt(Me.cboCats.SelectedItem.Value) & ", "
            sql &= "Description = N'" & Me.txtDescription.Text.Trim.Replace("'", "''") & "' "
            sql &= "WHERE PeripheralID = " & ID
        End If

        Return sql
    End Function


    Private Sub InitAttributes()
        txtDescription.Attributes.Add("style", "width:100%")
        cboBrands.Attributes.Add("style", "width:100%")
        cboCats.Attributes.Add("style", "width:100%")
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        ' Identity from the server's REMOTE_USER variable, attached to every log entry this page
        ' writes.
        UserName = Request.ServerVariables("REMOTE_USER")
        If Page.IsPostBack Then
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            If txtBrandID.Text <> "" Then
                BindBrands()
                Me.SetIndex(cboBrands, CInt(txtBrandID.Text))
                txtBrandID.Text = ""
            End If

            If txtCatID.Text <> "" Then
                BindCats()
                Me.SetIndex(cboCats, CInt(txtCatID.Text))
                txtCatID.Text = ""
            End If
        Else
            InitAttributes()
            BindBrands()
            BindCats()

            ' The record is loaded only when the query string value is present and numeric;
            ' otherwise the form is left for a new entry.
            If Request.QueryString("PeripheralID") Is Nothing = False Then
                If IsNumeric(Request.QueryString("PeripheralID")) Then
                    txtPeripheralID.Text = Request.QueryString("PeripheralID")
                    BindPeripheral()
                End If
            End If

            ' Runs after the ID is set, so it checks add or edit permission as appropriate; a
            ' denial is also logged here.
            Me.cmdSave.Visible = Secure()
        End If
    End Sub

    ''' <summary>
    ''' Compares each item's string Value with the integer and clears every non-matching item, so no
    ''' earlier selection lingers; if none matches, no item is flagged.
    ''' </summary>
    Private Sub SetIndex(ByVal Combo As DropDownList, ByVal Value As Integer)
        Dim List As ListItem

        For Each List In Combo.Items
            List.Selected = (List.Value = Value)
        Next

    End Sub

    ''' <summary>
    ''' If Execute throws, the Catch records the details and the function reaches its end, returning
    ''' the Boolean default False, so cmdSave_Click logs a failure.
    ''' </summary>
    Private Function Save(ByVal ID As Integer, ByRef ErrMsg As String) As Boolean
        Try
            Dim success As Boolean = objHelp.Execute(GetSQL(ID))

            Return success

        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Chooses PeripheralAdd for ID 0 and PeripheralEdit otherwise; a denial replaces the error
    ''' text, logs a Security entry and returns False, and an exception also falls through to False.
    ''' </summary>
    Private Function Secure() As Boolean
        Dim objSecurity As Security
        Dim ErrMsg As String
        Dim Result As Boolean

        Try
            objSecurity = New Security()

            If txtPeripheralID.Text = 0 Then
                Result = objSecurity.GetPermission(Task.PeripheralAdd)

                If Result = False Then
                    lblErrorMsg.Text = "新增外设被拒绝"
                    divError.Visible = True

                    ErrMsg = "新增外设被拒绝。"
                    objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)

                    Return False
                End If
            Else
                Result = objSecurity.GetPermission(Task.PeripheralEdit)

                If Result = False Then
                    lblErrorMsg.Text = "修改外设被拒绝"
                    divError.Visible = True

                    ErrMsg = "修改外设被拒绝。"
                    objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)

                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function
End Class

End Namespace
