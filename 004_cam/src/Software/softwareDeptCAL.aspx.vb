Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls

Namespace Software
''' <summary>
''' Shows one software item, chosen by the "id" query string, with its total license count and a
''' grid listing every department's allocated licenses and installed copies, and lets permitted
''' users edit and save the allocations. Page_Load checks permission and stores the id in lblID,
''' then BindSoftware and BindDept fill the page; later calls read the id back through
''' GetSoftwareID. On save, ValidateCAL checks the summed entries against the total in lblCAL. Then
''' cmdSave_Click compares each row's entry with its original value and runs a delete, insert or
''' update inside one transaction. Success ticks chkClose, and failures are logged and shown in
''' divError.
''' </summary>
Public Class DeptCAL
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblSoftware As System.Web.UI.WebControls.Label
    Protected WithEvents lblCAL As System.Web.UI.WebControls.Label
    Protected WithEvents lblID As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Created anew on every Page_Load and used for queries, statement execution and error logging.
    ''' </summary>
    Private objHelp As Helper
    Private UserName As String
    ''' <summary>
    ''' Set in Page_Load before any grid binding, so dgItems_ItemDataBound can make the textboxes
    ''' read-only for users without permission.
    ''' </summary>
    Private CanEdit As Boolean
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents lblAllocated As System.Web.UI.WebControls.Label

    Private Sub BindDept()
        Try
            'Load department CAL information
            Dim sSQL As String

            ' The LEFT OUTER JOIN keeps the software filter in the ON clause, so every department
            ' appears even without a DeptCal row for this software. OrgCAL turns a missing
            ' allocation into 0, and cmdSave_Click reads it back to choose between insert, update
            ' and delete. Installed counts the department's computers that have this software.
            sSQL = "SELECT Depts.*, DeptCal.CAL, ISNULL(DeptCal.CAL, 0) AS OrgCAL, "
            sSQL &= "(SELECT COUNT(*) "
            sSQL &= "FROM Computers c INNER JOIN "
            sSQL &= "ComputerSoftware cs ON c.ComputerID = cs.ComputerID "
            sSQL &= "WHERE (c.DeptID = Depts.DeptID) AND "
            sSQL &= "(cs.SoftwareID = " & GetSoftwareID() & ")"
            sSQL &= ") AS Installed "
            sSQL &= "FROM Depts LEFT OUTER JOIN "
            sSQL &= "DeptCal ON Depts.DeptID = DeptCal.DeptID AND SoftwareID = " & GetSoftwareID()
            sSQL &= " ORDER BY DeptName"

            Dim ds As DataSet = objHelp.GetDataSet(sSQL)
            Dim dt As DataTable = ds.Tables(0)
            If dt.Rows.Count > 0 Then
                ' Sums OrgCAL over all rows, so departments with 3, 0 and 5 show 8; with no
                ' departments the label keeps its previous text.
                lblAllocated.Text = dt.Compute("sum(OrgCAL)", Nothing)
            End If
            ' Binding raises dgItems_ItemDataBound once per row.
            dgItems.DataSource = ds
            dgItems.DataBind()
        Catch ex As Exception
            ' The full message with stack trace goes to the system log, while the user sees only
            ' ex.Message, appended so that errors from both bind methods accumulate.
            Dim msg As String = "读取部门纪录失败。"
            msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindSoftware()
        Try
            'Load software information
            Dim sSQL As String
            ' CAL here is the software's total license count; lblCAL keeps it as the ceiling that
            ' ValidateCAL enforces.
            sSQL = "SELECT Description, CAL FROM Software WHERE SoftwareID = " & GetSoftwareID()
            Dim ds As DataSet = objHelp.GetDataSet(sSQL)
            Dim dt As DataTable = ds.Tables(0)
            If dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                lblSoftware.Text = dr("Description")
                lblCAL.Text = dr("CAL")
            End If
        Catch ex As Exception
            Dim msg As String = "读取软件纪录失败。"
            msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' The id lives in lblID so that postbacks can reuse it; CInt throws if the label does not hold
    ''' a number, for example when the page was opened without a valid id.
    ''' </summary>
    Private Function GetSoftwareID() As Integer
        Return CInt(lblID.Text)
    End Function

    ''' <summary>
    ''' Delete, Insert and Update all run on the caller's connection and transaction, so one save
    ''' commits or rolls back every department's change together.
    ''' </summary>
    Private Function Delete(ByVal con As SqlConnection, ByVal trn As SqlTransaction, ByVal DeptID As Int16) As Boolean
        Dim sSQL As String

        sSQL = "DELETE FROM DeptCal WHERE "
        sSQL &= "DeptID = " & DeptID & " AND "
        sSQL &= "SoftwareID = " & GetSoftwareID()

        Return objHelp.Execute(sSQL, con, trn)
    End Function

    ''' <summary>
    ''' Used only when the department had no allocation before (OrgCAL 0) and the new entry is
    ''' non-zero.
    ''' </summary>
    Private Function Insert(ByVal con As SqlConnection, ByVal trn As SqlTransaction, ByVal DeptID As Int16, ByVal CAL As Int16) As Boolean
        Dim sSQL As String

        sSQL = "INSERT INTO DeptCal (DeptID, SoftwareID, CAL) "
        sSQL &= "VALUES ("
        sSQL &= DeptID & ", "
        sSQL &= GetSoftwareID() & ", "
        sSQL &= CAL
        sSQL &= ")"

        Return objHelp.Execute(sSQL, con, trn)
    End Function

    Private Function Update(ByVal con As SqlConnection, ByVal trn As SqlTransaction, ByVal DeptID As Int16, ByVal CAL As Int16) As Boolean
        Dim sSQL As String

        sSQL = "UPDATE DeptCal SET CAL = " & CAL & " WHERE "
        sSQL &= "DeptID = " & DeptID & " AND "
        sSQL &= "SoftwareID = " & GetSoftwareID()

        Return objHelp.Execute(sSQL, con, trn)
    End Function

    ''' <summary>
    ''' Returns True only when the sum of the entered values does not exceed lblCAL; otherwise it
    ''' shows a message and returns the default False. Blank and non-integer entries count as zero.
    ''' For example, a total of 10 with entries 4, 5, blank and 3 sums to 12, so the save is
    ''' refused.
    ''' </summary>
    Private Function ValidateCAL() As Boolean
        Dim iCAL As Integer = CInt(lblCAL.Text)

        'Calculate the total CAL allocated to department
        Dim dgi As DataGridItem
        Dim iAlloc As Integer
        Dim txtCAL As TextBox

        'Go through all the items
        For Each dgi In dgItems.Items
            ' Cell 1 holds the editable template textbox named txtCAL.
            txtCAL = CType(dgi.Cells(1).FindControl("txtCAL"), TextBox)
            If txtCAL.Text <> "" Then
                'Just get the sum
                Try
                    iAlloc += Integer.Parse(txtCAL.Text)
                Catch ex As FormatException
                End Try
            End If
        Next

        'Check if allocation is above iCAL
        If iAlloc > iCAL Then
            'Error
            Dim msg As String
            ' Assigns rather than appends, replacing any earlier message.
            msg = "部门软件许可证分配数量是" & iAlloc
            msg &= "但可用许可证数量是" & iCAL & ". "
            msg &= "請重新分配再贮存。"
            lblErrorMsg.Text = msg
            divError.Visible = True
        Else
            'Valid
            Return True
        End If
    End Function

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim dsn As String
        Dim dgi As DataGridItem

        ' Clears errors from a previous attempt before validating again.
        lblErrorMsg.Text = ""
        divError.Visible = False

        dsn = ConfigurationSettings.AppSettings("dsn")
        Dim con As New SqlConnection(dsn)

        'Validate the values before saving data
        If Not ValidateCAL() Then
            ' Leaves before the connection is opened, so nothing is written.
            Exit Sub
        End If

        Try
            con.Open()

            Dim trn As SqlTransaction
            trn = con.BeginTransaction()

            Try
                For Each dgi In dgItems.Items
                    'Get current orgCAL
                    Dim DeptID As Short
                    Dim OrgCAL As Short
                    Dim CAL As Short
                    Dim txtCAL As TextBox

                    ' DataKeys supplies the department id for the row; OrgCAL comes from the bound
                    ' text of cell 2, where 0 means no DeptCal row existed.
                    DeptID = dgItems.DataKeys(dgi.ItemIndex)
                    OrgCAL = Integer.Parse(dgi.Cells(2).Text)

                    txtCAL = CType(dgi.Cells(1).FindControl("txtCAL"), TextBox)

                    ' A blank entry deletes an existing allocation, and does nothing when there
                    ' was none.
                    If txtCAL.Text = "" And OrgCAL <> 0 Then
                        'Delete it
                        Delete(con, trn, DeptID)
                    Else
                        'Check if valid integer
                        If txtCAL.Text <> "" Then
                            'Check if integer
                            If IsNumeric(txtCAL.Text) Then
                                CAL = Integer.Parse(txtCAL.Text)

                                ' OrgCAL 3 with entry 0 deletes; OrgCAL 0 with entry 4 inserts;
                                ' OrgCAL 3 with entry 5 updates. OrgCAL 0 with entry 0 also
                                ' reaches Update, which matches no row and changes nothing.
                                If CAL = 0 And OrgCAL <> 0 Then
                                    Delete(con, trn, DeptID)
                                ElseIf CAL <> 0 And OrgCAL = 0 Then
                                    Insert(con, trn, DeptID, CAL)
                                Else
                                    Update(con, trn, DeptID, CAL)
                                End If
                            Else
                                ' A non-numeric entry is treated like clearing the field.
                                If OrgCAL <> 0 Then
                                    Delete(con, trn, DeptID)
                                End If
                            End If
                        Else
                            If OrgCAL <> 0 Then
                                Delete(con, trn, DeptID)
                            End If
                        End If
                    End If
                Next

                trn.Commit()
                ' Set only after the commit succeeds, marking the save as complete.
                chkClose.Checked = True
            Catch ex As Exception
                ' Undoes every department's change made so far in this save.
                trn.Rollback()
                Dim msg As String = "修改软件软件许可证分配数量纪录失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            Finally
                ' Runs after both commit and rollback, so the connection is always closed once it
                ' was opened.
                con.Close()
            End Try
        Catch ex As Exception
            Dim msg As String = "修改软件软件许可证分配数量纪录失败。"
            msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
            ' Reached when opening the connection or starting the transaction fails.
            con.Dispose()
        End Try
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header and footer items have a negative ItemIndex and contain no txtCAL textbox.
        If e.Item.ItemIndex >= 0 Then
            'Add some client side script for entry validations
            Dim txtCAL As TextBox
            ' Each data row's textbox is widened to fill its cell and calls checkValue(this) on
            ' blur; it is made read-only when CanEdit is false.
            txtCAL = CType(e.Item.Cells(1).FindControl("txtCAL"), TextBox)
            txtCAL.Style.Add("width", "100%")
            txtCAL.Attributes.Add("onblur", "checkValue(this)")

            'Check permissions
            txtCAL.ReadOnly = Not CanEdit
        End If
    End Sub

    ''' <summary>
    ''' Permission and helpers are set up on every request. Binding happens only on the first load,
    ''' so on postback the grid keeps the values the user typed for cmdSave_Click to read.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Check permission
        Dim objSec As New Security
        CanEdit = objSec.GetPermission(Task.SoftwareLicense)
        cmdSave.Visible = CanEdit

        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Not Page.IsPostBack Then
            'Get software id and display
            If Not Request.QueryString("id") Is Nothing Then
                ' A missing or non-numeric id leaves the page unbound and lblID empty.
                If IsNumeric(Request.QueryString("id")) Then
                    lblID.Text = Request.QueryString("id")
                    BindSoftware()
                    BindDept()
                End If
            End If
        End If
    End Sub

End Class
End Namespace
