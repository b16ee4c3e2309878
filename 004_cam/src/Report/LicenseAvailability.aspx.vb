' Lists software licence use in a grid: each ungrouped approved title and each approved software
' group with a positive CAL shows installed and available counts. Page_Load creates the Helper and
' binds on the first request. Sort postbacks store the chosen column in lblSort and rebind,
' because BindGrid reads its ORDER BY from that label. During binding, ItemDataBound points group
' rows, which the query marks with a trailing " **", at a group view and colours over-used rows
' red.
Imports System.Web.UI.WebControls

Namespace Report
Public Class LicenseAvailability
    Inherits System.Web.UI.Page

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lnkExport As System.Web.UI.WebControls.HyperLink
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblSort As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' Created again in Page_Load on every request, so it exists before any postback event handler
    ''' calls BindGrid.
    ''' </summary>
    Private objHelp As Helper

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub BindGrid()
        Try
            Dim strSQL As String

            ' The first branch counts installs per ungrouped title. The second counts distinct
            ' computers per group, so a machine with several titles from one group counts once. It
            ' returns GroupID under the SoftwareID name, so both branches share one key column.
            strSQL = "SELECT Software.SoftwareID, Description, Version, "
            strSQL &= "Software.CAL, "
            strSQL &= "COUNT(ComputerID) AS Installed, "
            strSQL &= "Software.CAL - COUNT(ComputerID) AS Available "
            strSQL &= "FROM Software INNER JOIN "
            strSQL &= "ComputerSoftware ON Software.SoftwareID = ComputerSoftware.SoftwareID "
            strSQL &= "WHERE (Approved = 1) AND (CAL > 0) AND (GroupID IS NULL) "
            strSQL &= "GROUP BY Software.SoftwareID, Description, Version, Software.CAL "
            strSQL &= "UNION ALL "
            strSQL &= "SELECT Software.GroupID AS SoftwareID, GroupName + ' **' AS Description, NULL AS Version, "
            strSQL &= "SoftwareGroups.CAL, "
            strSQL &= "COUNT(DISTINCT ComputerID) AS Installed, "
            strSQL &= "SoftwareGroups.CAL - COUNT(DISTINCT ComputerID) AS Available "
            strSQL &= "FROM Software INNER JOIN "
            strSQL &= "SoftwareGroups ON Software.GroupID = SoftwareGroups.GroupID INNER JOIN "
            strSQL &= "ComputerSoftware ON Software.SoftwareID = ComputerSoftware.SoftwareID "
            strSQL &= "WHERE (SoftwareGroups.Approved = 1) AND (SoftwareGroups.CAL > 0) "
            strSQL &= "GROUP BY Software.GroupID, GroupName + ' **', SoftwareGroups.CAL "
            ' ORDER BY sorts the whole UNION result.
            strSQL &= "ORDER BY " & lblSort.Text

            dgItems.DataSource = objHelp.GetDataSet(strSQL)
            dgItems.DataBind()
        Catch ex As Exception
            ' Appended rather than replaced, so the label is cleared first, as SortCommand does.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header and footer rows have negative indexes and no data key.
        If e.Item.ItemIndex >= 0 Then
            Dim lnkName As HyperLink = CType(e.Item.Cells(0).Controls(0), HyperLink)
            Dim lnkCount As HyperLink = CType(e.Item.Cells(3).Controls(0), HyperLink)
            Dim intKey As Integer = CType(dgItems.DataKeys(e.Item.ItemIndex), Integer)

            ' The " **" suffix from the query's group branch marks group rows, whose key is the
            ' GroupID.
            If lnkName.Text.Substring(lnkName.Text.Length - 2, 2) = "**" Then
                lnkName.NavigateUrl = "javascript:readByGroup(" & intKey & ")"

                lnkCount.NavigateUrl = "javascript:readByGroup(" & intKey & ")"
            End If

            ' For example, 5 in the third cell and 7 in the count link gives -2, so the fifth cell
            ' turns red.
            If Int32.Parse(e.Item.Cells(2).Text) - Int32.Parse(lnkCount.Text) < 0 Then e.Item.Cells(4).ForeColor = Drawing.Color.Red
        End If
    End Sub

    Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
        lblErrorMsg.Text = ""
        divError.Visible = False

        Dim col As DataGridColumn
        For Each col In dgItems.Columns
            ' Only a column whose non-empty SortExpression matches is accepted; otherwise lblSort
            ' keeps the previous sort.
            If col.SortExpression.Length > 0 AndAlso col.SortExpression = e.SortExpression Then
                lblSort.Text = col.SortExpression
                Exit For
            End If
        Next

        BindGrid()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper

        If Not Page.IsPostBack Then
            BindGrid()
        End If
    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'DO NOT MODIFY IT IN THE CODE EDITOR
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

End Class
End Namespace
