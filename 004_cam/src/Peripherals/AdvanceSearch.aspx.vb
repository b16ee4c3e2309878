Namespace Peripherals

''' <summary>
''' Search form whose first load fills the brand and category drop-downs from the database and adds
''' one extra entry with ID 0 to each list.
''' </summary>
Public Class AdvanceSearch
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

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Created anew in Page_Load on every request, because page fields do not survive from one
    ''' request to the next.
    ''' </summary>
    Private objHelp As Helper


    Protected WithEvents cboBrandID As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboCatID As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox

    Private Sub BindBrand()
        Dim Err As New [Error]("Bind Department")

        Try
            Dim sql As String = "SELECT * FROM Brands ORDER BY Brand"
            Dim ds As DataSet
            Dim row As DataRow

            ds = objHelp.GetDataSet(sql)

            ' The extra row is appended to the fetched table before binding, so the list shows it
            ' next to the real brands without writing it to the database.
            row = ds.Tables(0).NewRow
            row.Item("BrandID") = 0
            row.Item("Brand") = "-- 全部 --"
            ds.Tables(0).Rows.Add(row)

            ' Sorting the view by text decides where the extra row lands, so it is not necessarily
            ' the first item that Page_Load later selects with index 0.
            Dim aView As DataView = ds.Tables(0).DefaultView
            aView.Sort = "Brand"

            cboBrandID.DataSource = aView
            cboBrandID.DataBind()
        Catch ex As Exception
            Err.SysEx = ex
        Finally
            ' Runs whether or not binding failed; the message is appended rather than assigned, so
            ' errors from both bind calls are shown together.
            If Err.ErrMsg <> "" Then
                lblErrorMsg.Text &= Err.ErrMsg
                divError.Visible = True
            End If
        End Try
    End Sub

    Private Sub BindCat()
        Dim Err As New [Error]("Bind Site")

        Try
            Dim sql As String = "select * from Cats order by Category"
            Dim ds As DataSet
            Dim row As DataRow

            ds = objHelp.GetDataSet(sql)

            row = ds.Tables(0).NewRow
            row.Item("CatID") = 0
            row.Item("Category") = "-- 全部 --"
            ds.Tables(0).Rows.Add(row)

            Dim aView As DataView = ds.Tables(0).DefaultView
            aView.Sort = "Category"

            cboCatID.DataSource = aView
            cboCatID.DataBind()
        Catch ex As Exception
            Err.SysEx = ex
        Finally
            If Err.ErrMsg <> "" Then
                lblErrorMsg.Text &= Err.ErrMsg
                divError.Visible = True
            End If
        End Try
    End Sub

    Private Sub InitAttributes()
        Me.txtDescription.Attributes.Add("style", "width:100%")
        Me.cboBrandID.Attributes.Add("style", "width:100%")
        Me.cboCatID.Attributes.Add("style", "width:100%")
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper

        ' Lists are bound only on the first load; on postback their items come back from view
        ' state.
        If Not Page.IsPostBack Then
            InitAttributes()
            BindBrand()
            BindCat()

            cboBrandID.SelectedIndex = 0
            cboCatID.SelectedIndex = 0
        End If
    End Sub

End Class

End Namespace
