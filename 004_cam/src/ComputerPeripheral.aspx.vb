Imports System.Web.UI.WebControls

Public Class ComputerPeripheral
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
    ''' Helper instance created anew in Page_Load on every request; all database reads, writes and
    ''' system-log entries on this page go through it.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from the REMOTE_USER server variable and passed with every system-log entry this page
    ''' writes.
    ''' </summary>
    Private UserName As String

    Protected WithEvents cboPeripherals As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtSerialNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Holds the target computer ID from the query string; in insert mode it may hold a
    ''' comma-separated list, and each ID in it gets its own inserted row on save.
    ''' </summary>
    Protected WithEvents lblComputerID As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lnkAddPeripherals As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' When this box holds a peripheral ID at postback, Page_Load rebinds the peripheral list,
    ''' selects that ID and then empties the box.
    ''' </summary>
    Protected WithEvents txtPeripheralID As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents cmdClose As System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' lblPeripheral, lblSerialNo, lblVendor, lblPONo, lblInvoiceNo, lblPurchaseDate and lblAssetNo
    ''' keep the values loaded by BindComputerPeripheral, so the update log can show each field's
    ''' old value next to its new one.
    ''' </summary>
    Protected WithEvents lblPeripheral As System.Web.UI.WebControls.Label
    Protected WithEvents lblSerialNo As System.Web.UI.WebControls.Label
    Protected WithEvents txtVendor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtInvoiceNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblVendor As System.Web.UI.WebControls.Label
    Protected WithEvents lblInvoiceNo As System.Web.UI.WebControls.Label
    Protected WithEvents txtPurchaseDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAssetNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblAssetNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblPurchaseDate As System.Web.UI.WebControls.Label
    Protected WithEvents cpvDate As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents txtPO As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPONo As System.Web.UI.WebControls.Label
    Protected WithEvents cboMAVendor As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtMAExpiry As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMANo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMAStart As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' ID of the ComputerPeripherals row being edited; the value 0 selects insert mode in Secure,
    ''' cmdSave_Click, GetSQL and SavePeripherals.
    ''' </summary>
    Protected WithEvents lblComputerPeripheralID As System.Web.UI.WebControls.Label

#Region "Bind"

    ''' <summary>
    ''' Loads one ComputerPeripherals row into the form. Both lists must already be bound, because
    ''' SetIndex can only select items that exist; Page_Load binds them first. When no row matches,
    ''' the inputs and snapshot labels are left unchanged.
    ''' </summary>
    Private Sub BindComputerPeripheral()
        Try
            Dim SQL As String
            ' Page_Load sets this label only after IsNumeric accepts the query-string value.
            SQL = "select * from ComputerPeripherals where ComputerPeripheralID = " & lblComputerPeripheralID.Text
            Dim ds As DataSet
            ds = objHelp.GetDataSet(SQL)
            ' An empty result is not an error; the form simply stays in its unloaded state.
            If ds.Tables(0).Rows.Count > 0 Then
                With ds.Tables(0).Rows(0)
                    ' PeripheralID has no null check, so a null here fails the Integer conversion
                    ' and ends up in the Catch block.
                    SetIndex(cboPeripherals, .Item("PeripheralID"))
                    If Not .IsNull("SerialNo") Then
                        txtSerialNo.Text = .Item("SerialNo")
                    End If
                    If Not .IsNull("Vendor") Then
                        txtVendor.Text = .Item("Vendor")
                    End If
                    If Not .IsNull("PONo") Then
                        txtPO.Text = .Item("PONo")
                    End If
                    If Not .IsNull("InvoiceNo") Then
                        txtInvoiceNo.Text = .Item("InvoiceNo")
                    End If
                    If Not .IsNull("AssetNo") Then
                        txtAssetNo.Text = .Item("AssetNo")
                    End If
                    If Not .IsNull("MAVendor") Then
                        SetIndex(cboMAVendor, .Item("MAVendor"))
                    End If
                    If Not .IsNull("MANo") Then
                        txtMANo.Text = .Item("MANo")
                    End If
                    If Not .IsNull("PurchaseDate") Then
                        ' Dates are shown as four-digit year, two-digit month and two-digit day;
                        ' GetSQL later puts this text into the SQL date literal once IsDate
                        ' accepts it.
                        txtPurchaseDate.Text = Convert.ToDateTime(.Item("PurchaseDate")).ToString("yyyy-MM-dd")
                    End If
                    If Not .IsNull("MAStartDate") Then
                        txtMAStart.Text = Convert.ToDateTime(.Item("MAStartDate")).ToString("yyyy-MM-dd")
                    End If
                    If Not .IsNull("MAExpiryDate") Then
                        txtMAExpiry.Text = Convert.ToDateTime(.Item("MAExpiryDate")).ToString("yyyy-MM-dd")
                    End If
                End With
                'save records before changes
                lblPeripheral.Text = cboPeripherals.SelectedItem.Text
                lblSerialNo.Text = txtSerialNo.Text
                lblVendor.Text = txtVendor.Text
                lblPONo.Text = txtPO.Text
                lblInvoiceNo.Text = txtInvoiceNo.Text
                lblPurchaseDate.Text = txtPurchaseDate.Text
                lblAssetNo.Text = txtAssetNo.Text
            End If
        Catch ex As Exception
            ' Same error pattern in every method here: message and stack trace go to the system
            ' log, only ex.Message is appended to the on-page label, and the error block is made
            ' visible while the page keeps rendering.
            Dim ErrMsg As String = "读取计算机外设记录失败。"

            ErrMsg &= vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Fills cboPeripherals with one item per peripheral, its text made of brand, description and
    ''' category joined by spaces and sorted on that text; the INNER JOINs leave out any peripheral
    ''' without a matching Brands or Cats row.
    ''' </summary>
    Private Sub BindPeripherals()
        Try
            Dim SQL As String
            SQL = "select PeripheralID, Brand + ' ' + Description + ' ' + Category AS Description "
            SQL &= "from Peripherals INNER JOIN "
            SQL &= "Brands ON Peripherals.BrandID = Brands.BrandID INNER JOIN "
            SQL &= "Cats ON Peripherals.CatID = Cats.CatID "
            SQL &= "order by Brand + ' ' + Description + ' ' + Category "
            Dim ds As DataSet
            ds = objHelp.GetDataSet(SQL)
            cboPeripherals.DataSource = ds
            cboPeripherals.DataBind()
        Catch ex As Exception
            Dim ErrMsg As String = "读取外设记录失败。"

            ErrMsg &= vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Fills the maintenance-vendor list with an extra row of SID 0 and no name, plus every SI row;
    ''' 0 is the unassigned choice that GetSQL stores as NULL in MAVendor.
    ''' </summary>
    Private Sub BindSI()
        Try
            Dim SQL As String

            SQL = "select 0 as SID, NULL as SIName UNION ALL " ' to implement unassigned
            SQL &= "select SID, SIName from SI order by SIName"
            cboMAVendor.DataSource = objHelp.GetDataSet(SQL)
            cboMAVendor.DataBind()
        Catch ex As Exception
            Dim ErrMsg As String = "读取服务供货商失败。"

            ErrMsg &= vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

#End Region

#Region "Event"

    ''' <summary>
    ''' Permission is checked again on the click itself, not only by hiding the button in Page_Load,
    ''' and all validators must pass before anything is saved.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        If Not Secure() Then
            cmdSave.Visible = False
            Exit Sub
        End If

        If Me.IsValid = False Then Exit Sub


        ' Insert mode saves once per listed computer: lblComputerID "3,7" calls SavePeripherals(3)
        ' and then SavePeripherals(7), each insert taking its own next ID. Edit mode expects one
        ' ID.
        If CDbl(lblComputerPeripheralID.Text) = 0 Then
            Dim Comps() As String = lblComputerID.Text.Split(",")
            Dim i As Integer
            For i = LBound(Comps) To UBound(Comps)
                SavePeripherals(CInt(Comps(i)))
            Next
        Else
            ' CInt fails here if the label holds a list, so edit mode relies on a single computer
            ' ID.
            SavePeripherals(CInt(lblComputerID.Text))
        End If
    End Sub

    ''' <summary>
    ''' First load runs styles, both list bindings, the query-string values and then the record, in
    ''' that order because binding the record needs the lists. A postback only resets the error area
    ''' and applies a pending peripheral selection.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Page.IsPostBack = False Then

            InitAttributes()
            BindPeripherals()
            BindSI()

            ' ComputerID is copied unchecked; cmdSave_Click converts each part with CInt when
            ' saving.
            If Not Request.QueryString("ComputerID") Is Nothing Then
                lblComputerID.Text = Request.QueryString("ComputerID")
            End If

            If Not Request.QueryString("ComputerPeripheralID") Is Nothing Then
                ' A non-numeric ComputerPeripheralID is ignored, and the label keeps its current
                ' value.
                If IsNumeric(Request.QueryString("ComputerPeripheralID")) Then
                    lblComputerPeripheralID.Text = Request.QueryString("ComputerPeripheralID")
                    BindComputerPeripheral()
                End If
            End If

            ' Hides the save button when the user lacks the right for the current mode; Secure
            ' also shows and logs the refusal.
            cmdSave.Visible = Secure()

        Else

            ' Other methods append to lblErrorMsg with &=, and its text survives postbacks, so
            ' without this reset errors would pile up across requests.
            lblErrorMsg.Text = ""
            divError.Visible = False

            If Not txtPeripheralID.Text = "" Then
                BindPeripherals()
                ' Selection happens after the rebind so the requested ID is among the items.
                SetIndex(cboPeripherals, CInt(txtPeripheralID.Text))
                txtPeripheralID.Text = ""
            End If

        End If
    End Sub

#End Region

#Region "Sub"
    Private Sub InitAttributes()
        cboPeripherals.Attributes.Add("style", "width:100%")
        txtSerialNo.Attributes.Add("style", "width:100%")
        txtVendor.Attributes.Add("style", "width:100%")
        txtPO.Attributes.Add("style", "width:100%")
        txtInvoiceNo.Attributes.Add("style", "width:100%")
        txtPurchaseDate.Attributes.Add("style", "width:100%")
        txtAssetNo.Attributes.Add("style", "width:100%")
        txtMAStart.Attributes.Add("style", "width:100%")
        txtMAExpiry.Attributes.Add("style", "width:100%")
        txtMANo.Attributes.Add("style", "width:100%")
        cboMAVendor.Attributes.Add("style", "width:100%")
    End Sub

    ''' <summary>
    ''' Marks the item whose value equals Value numerically as selected and clears every other item;
    ''' when none match, no item is marked. Each item value goes through CDbl, so a non-numeric
    ''' value throws. Example: values "0", "4", "9" with Value 4 select the second item.
    ''' </summary>
    Private Sub SetIndex(ByVal Combo As DropDownList, ByVal Value As Integer)
        Dim objItem As ListItem

        For Each objItem In Combo.Items
            If CDbl(objItem.Value) = Value Then
                objItem.Selected = True
            Else
                objItem.Selected = False
            End If
        Next
    End Sub

#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns the computer's name for log text. When no row matches or the query fails it returns
    ''' Nothing, which joins into the log as an empty string.
    ''' </summary>
    Private Function GetComputerName(ByVal ComputerID As Integer) As String
        Try
            Dim SQL As String
            SQL = "SELECT ComputerName FROM Computers WHERE ComputerID = " & ComputerID
            Dim dt As DataTable = objHelp.GetDataSet(SQL).Tables(0)

            If dt.Rows.Count > 0 Then
                Return dt.Rows(0).Item(0)
            End If
        Catch ex As Exception
            Dim ErrMsg As String = "读取计算机名称失败。"

            ErrMsg &= vbCrLf & vbCrLf
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT or UPDATE statement from the form, chosen by lblComputerPeripheralID (0
    ''' means insert). Text fields that are blank after Trim become NULL, other text becomes an
    ''' N'...' Unicode literal with single quotes doubled, dates become NULL unless IsDate accepts
    ''' them, and an MAVendor of 0 becomes NULL. ComputerID is used only for inserts.
    ''' </summary>
    Private Function GetSQL(ByVal ComputerID As Integer) As String
        Dim SQL As String

        If CDbl(lblComputerPeripheralID.Text) = 0 Then ' insert script
            SQL = "INSERT INTO ComputerPeripherals ("
            SQL &= "ComputerPeripheralID, ComputerID, PeripheralID, "
            SQL &= "SerialNo, Vendor, PONo, InvoiceNo, PurchaseDate, "
            SQL &= "MAStartDate, MAExpiryDate, MAVendor, MANo, AssetNo"
            SQL &= ") VALUES ("

            ' ComputerPeripheralID 
            SQL &= objHelp.GetNextID("ComputerPeripherals", "ComputerPeripheralID", 1, 1) & ", "

            ' ComputerID
            SQL &= ComputerID & ", "

            ' PeripheralID 
            SQL &= CInt(cboPeripherals.SelectedItem.Value) & ", "

            ' SerialNo
            If txtSerialNo.Text.Trim = "" Then
                SQL &= "null, "
            Else
                ' Example: " ab'c " is written as N'AB''C': trimmed, quote doubled, upper-cased.
                ' Only the serial number is upper-cased.
                SQL &= "N'" & txtSerialNo.Text.Trim.Replace("'", "''").ToUpper & "', "
            End If

            ' Vendor
            If txtVendor.Text.Trim = "" Then
                SQL &= "null, "
            Else
                SQL &= "N'" & txtVendor.Text.Trim.Replace("'", "''") & "', "
            End If

            ' PONo
            If txtPO.Text.Trim = "" Then
                SQL &= "null, "
            Else
                SQL &= "N'" & txtPO.Text.Trim.Replace("'", "''") & "', "
            End If

            ' InvoiceNo
            If txtInvoiceNo.Text.Trim = "" Then
                SQL &= "null, "
            Else
                SQL &= "N'" & txtInvoiceNo.Text.Trim.Replace("'", "''") & "', "
            End If

            ' PurchaseDate
            If IsDate(txtPurchaseDate.Text) Then
                ' Date text is not trimmed; the text as typed goes into the literal for the
                ' database to parse.
                SQL &= "'" & txtPurchaseDate.Text.Replace("'", "''") & "', "
            Else
                SQL &= "null, "
            End If

            ' MAStartDate
            If IsDate(txtMAStart.Text) Then
                SQL &= "'" & txtMAStart.Text.Replace("'", "''") & "', "
            Else
                SQL &= "NULL, "
            End If

            ' MAExpiryDate
            If IsDate(txtMAExpiry.Text) Then
                SQL &= "'" & txtMAExpiry.Text.Replace("'", "''") & "', "
            Else
                SQL &= "NULL, "
            End If

            ' MAVendor
            If CDbl(cboMAVendor.SelectedValue) = 0 Then
                ' 0 is the unassigned row added by BindSI.
                SQL &= "NULL, "
            Else
                SQL &= CInt(cboMAVendor.SelectedValue) & ", "
            End If

            ' MANo
            If txtMANo.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & txtMANo.Text.Trim.Replace("'", "''") & "', "
            End If

            ' AssetNo
            If txtAssetNo.Text.Trim = "" Then
                ' Last column, so it has no trailing comma.
                SQL &= "null"
            Else
                SQL &= "N'" & txtAssetNo.Text.Trim.Replace("'", "''") & "'"
            End If

            SQL &= ")"

        Else ' update script
            ' The update rewrites every column except ComputerID and the key, so an existing row
            ' stays with its computer.
            SQL = "UPDATE ComputerPeripherals SET "

            ' PeripheralID 
            SQL &= "PeripheralID = " & CInt(cboPeripherals.SelectedItem.Value) & ", "

            ' SerialNo
            If txtSerialNo.Text.Trim = "" Then
                SQL &= "SerialNo = null, "
            Else
                SQL &= "SerialNo = N'" & txtSerialNo.Text.Trim.Replace("'", "''").ToUpper & "', "
            End If

            ' Vendor
            If txtVendor.Text.Trim = "" Then
                SQL &= "Vendor = null, "
            Else
                SQL &= "Vendor = N'" & txtVendor.Text.Trim.Replace("'", "''") & "', "
            End If

            ' PONo
            If txtPO.Text.Trim = "" Then
                SQL &= "PONo = null, "
            Else
                SQL &= "PONo = N'" & txtPO.Text.Trim.Replace("'", "''") & "', "
            End If

            ' InvoiceNo
            If txtInvoiceNo.Text.Trim = "" Then
                SQL &= "InvoiceNo = null, "
            Else
                SQL &= "InvoiceNo = N'" & txtInvoiceNo.Text.Trim.Replace("'", "''") & "', "
            End If

            ' PurchaseDate
            If IsDate(txtPurchaseDate.Text) Then
                SQL &= "PurchaseDate = '" & txtPurchaseDate.Text.Replace("'", "''") & "', "
            Else
                SQL &= "PurchaseDate = null, "
            End If

            ' MAStartDate
            If IsDate(txtMAStart.Text) Then
                SQL &= "MAStartDate = '" & txtMAStart.Text.Replace("'", "''") & "', "
            Else
                SQL &= "MAStartDate = NULL, "
            End If

            ' MAExpiryDate
            If IsDate(txtMAExpiry.Text) Then
                SQL &= "MAExpiryDate = '" & txtMAExpiry.Text.Replace("'", "''") & "', "
            Else
                SQL &= "MAExpiryDate = NULL, "
            End If

            ' MAVendor
            If CDbl(cboMAVendor.SelectedValue) = 0 Then
                SQL &= "MAVendor = NULL, "
            Else
                SQL &= "MAVendor = " & CInt(cboMAVendor.SelectedValue) & ", "
            End If

            ' MANo
            If txtMANo.Text.Trim = "" Then
                SQL &= "MANo = NULL, "
            Else
                SQL &= "MANo = N'" & txtMANo.Text.Trim.Replace("'", "''") & "', "
            End If

            ' AssetNo
            If txtAssetNo.Text.Trim = "" Then
                SQL &= "AssetNo = null "
            Else
                SQL &= "AssetNo = N'" & txtAssetNo.Text.Trim.Replace("'", "''") & "' "
            End If

            ' The key comes from the label that Page_Load set only after IsNumeric passed.
            SQL &= "WHERE ComputerPeripheralID = " & lblComputerPeripheralID.Text
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Runs the statement for one computer and returns True when Execute finishes without an
    ''' exception. On an exception it returns the default False, appends message and stack trace to
    ''' ErrMsg for the caller's log, and shows ex.Message on the page.
    ''' </summary>
    Private Function Save(ByVal ComputerID As Integer, ByRef ErrMsg As String) As Boolean
        Try
            ' chkClose takes Execute's result here; SavePeripherals sets it to True again after
            ' any successful save.
            chkClose.Checked = objHelp.Execute(GetSQL(ComputerID))
            Return True
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Saves the form for one computer and writes one audit entry: the text is built before saving,
    ''' then gets a success or failure ending, and is logged as Modification or Error.
    ''' </summary>
    Private Function SavePeripherals(ByVal ComputerID As Integer) As Boolean
        Dim ErrMsg As String

        ' prepare ComputerPeripheralID
        Dim ComputerPeripheralID As Integer
        ComputerPeripheralID = CInt(lblComputerPeripheralID.Text)
        If ComputerPeripheralID = 0 Then ComputerPeripheralID = objHelp.GetNextID("ComputerPeripherals", "ComputerPeripheralID", 1, 1)

        ' save
        If CDbl(lblComputerPeripheralID.Text) = 0 Then
            ' add
            ErrMsg = "新增外设至计算机" & GetComputerName(ComputerID)
            ErrMsg &= vbCrLf
            ' The insert log records values as typed, so the serial number shows before it is
            ' upper-cased.
            ErrMsg &= "外设设定为'" & cboPeripherals.SelectedItem.Text & "'" & vbCrLf
            ErrMsg &= "序号设定为'" & txtSerialNo.Text & "'" & vbCrLf
            ErrMsg &= "锁售商设定为'" & txtVendor.Text & "'" & vbCrLf
            ErrMsg &= "订货单编号设定为'" & txtPO.Text & "'" & vbCrLf
            ErrMsg &= "发票编号设定为'" & txtInvoiceNo.Text & "'" & vbCrLf
            ErrMsg &= "发票日期设定为'" & txtPurchaseDate.Text & "'" & vbCrLf
            ErrMsg &= "资产编号设定为'" & txtAssetNo.Text & "'" & vbCrLf
        Else
            ' update
            ErrMsg = "修改计算机外设 (编号 " & lblComputerPeripheralID.Text & ") "
            ' The update log pairs each snapshot label from BindComputerPeripheral with the
            ' current input.
            ErrMsg &= "在计算机 " & GetComputerName(ComputerID)
            ErrMsg &= vbCrLf
            ErrMsg &= "外设变更，由'" & lblPeripheral.Text & "'变更为'" & cboPeripherals.SelectedItem.Text & "'."
            ErrMsg &= "序号变更，由'" & lblSerialNo.Text & "'变更为'" & txtSerialNo.Text & "'" & vbCrLf
            ErrMsg &= "锁售商变更，由'" & lblVendor.Text & "'变更为'" & txtVendor.Text & "'" & vbCrLf
            ErrMsg &= "订货单编号变更，由'" & lblPONo.Text & "'变更为'" & txtPO.Text & "'" & vbCrLf
            ErrMsg &= "发票编号变更，由'" & lblInvoiceNo.Text & "'变更为'" & txtInvoiceNo.Text & "'" & vbCrLf
            ErrMsg &= "发票日期变更，由'" & lblPurchaseDate.Text & "'变更为'" & txtPurchaseDate.Text & "'" & vbCrLf
            ErrMsg &= "资产编号变更，由'" & lblAssetNo.Text & "'变更为'" & txtAssetNo.Text & "'" & vbCrLf
        End If

        ' start saving
        Dim ExecErrMsg As String
        Dim SysLogCat As SysLogCategory

        ErrMsg &= vbCrLf
        ' ExecErrMsg is filled by Save only when the statement fails.
        If Save(ComputerID, ExecErrMsg) Then
            chkClose.Checked = True
            SysLogCat = SysLogCategory.Modification
            ErrMsg &= "成功。"
        Else
            SysLogCat = SysLogCategory.Error
            ErrMsg &= "失敗，由於: "
            ErrMsg &= vbCrLf & vbCrLf
            ErrMsg &= ExecErrMsg
        End If

        ' log message
        objHelp.AddSysLog(ErrMsg, SysLogCat, UserName)
    End Function

    ''' <summary>
    ''' Checks the right for the current mode: ComputerPeripheralAdd when lblComputerPeripheralID is
    ''' 0, ComputerPeripheralEdit otherwise. A denial shows a message, writes a Security log entry
    ''' and returns False. If anything throws, such as CDbl on a non-numeric label, the message is
    ''' shown and the default False is returned, so callers treat it as denied.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            Dim objSecure As New Security
            Dim ErrMsg As String

            If CDbl(lblComputerPeripheralID.Text) = 0 Then
                If Not objSecure.GetPermission(Task.ComputerPeripheralAdd) Then
                    lblErrorMsg.Text = "新增外设被拒绝."
                    divError.Visible = True

                    ErrMsg = "新增外设至计算机被拒绝。"
                    objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)

                    Secure = False
                    Exit Function
                End If
            Else
                If Not objSecure.GetPermission(Task.ComputerPeripheralEdit) Then
                    lblErrorMsg.Text = "修改计算机外设被拒绝."
                    divError.Visible = True

                    ErrMsg = "修改计算机外设被拒绝。"
                    objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)

                    Secure = False
                    Exit Function
                End If
            End If

            ' Reached only when the right for the current mode was granted.
            Secure = True
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function
#End Region

End Class
