Imports System.Data
Imports System.Data.SqlClient
Imports ValdeNor.DB

''' <summary>
''' Databases on the SQL Server stand-in (stubs/SqlServer/start must be running), reached the way
''' the wizard reaches them: server "(local)", Windows login. The shared database "ValdeNor" is made
''' by the wizard itself, as a user makes it.
''' </summary>
Public Class Database
    Public Const SharedName As String = "ValdeNor"

    Public Shared Function Connect(ByVal Db As String) As String
        Return "Data Source=(local);Initial Catalog=" & Db & ";Integrated Security=SSPI"
    End Function

    Public Shared Function Query(ByVal Db As String, ByVal Sql As String) As DataTable
        Dim da As New SqlDataAdapter(Sql, Connect(Db))
        Query = New DataTable
        da.Fill(Query)
    End Function

    Public Shared Function Execute(ByVal Db As String, ByVal Sql As String) As Integer
        Using con As New SqlConnection(Connect(Db))
            con.Open()
            Return New SqlCommand(Sql, con).ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Exists(ByVal Db As String) As Boolean
        Dim da As New SqlDataAdapter("SELECT name FROM sysdatabases WHERE name = @name", Connect("master"))
        da.SelectCommand.Parameters.Add("@name", SqlDbType.NVarChar, 128).Value = Db
        Dim t As New DataTable
        da.Fill(t)
        Return t.Rows.Count > 0
    End Function

    ''' <summary>Drops a test's own database, after the pooled connections to it are let go.</summary>
    Public Shared Sub Drop(ByVal Db As String)
        SqlConnection.ClearAllPools()
        If Exists(Db) Then Execute("master", "DROP DATABASE [" & Db & "]")
    End Sub

    ''' <summary>
    ''' Runs the wizard on Db with the given boxes ticked: OK, then the answers to its message boxes
    ''' in turn (an unexpected box gets OK). Returns the boxes shown and the result window's log.
    ''' </summary>
    Public Shared Function RunWizard(ByVal Db As String, ByVal Schema As Boolean, ByVal Create As Boolean, ByVal GrantIUser As Boolean,
                                     ByRef Log As String, ByVal ParamArray Answers() As DialogResult) As Dialogs
        Dim frm As New frmWizard
        frm.Show()
        Application.DoEvents()
        CType(Dialogs.Ctl(frm, "txtServer"), TextBox).Text = "(local)"
        CType(Dialogs.Ctl(frm, "txtDB"), TextBox).Text = Db
        CType(Dialogs.Ctl(frm, "chkInitSchema"), CheckBox).Checked = Schema
        CType(Dialogs.Ctl(frm, "chkCreateDB"), CheckBox).Checked = Create
        CType(Dialogs.Ctl(frm, "chkAddIUser"), CheckBox).Checked = GrantIUser
        RunWizard = Dialogs.Click(frm, "cmdOK", Answers)
        Log = ""
        For Each f As Form In New ArrayList(Application.OpenForms)
            If TypeOf f Is frmResult Then
                Log = CType(Dialogs.Ctl(f, "txtSQL"), TextBox).Text
                f.Dispose()
            End If
        Next
        frm.Dispose()
        SqlConnection.ClearAllPools()
    End Function

    ''' <summary>Makes the shared database "ValdeNor" through the wizard when it is missing.</summary>
    Public Shared Sub EnsureCreated()
        If Exists(SharedName) Then Return
        If Threading.Thread.CurrentThread.GetApartmentState() <> Threading.ApartmentState.STA Then
            Dim th As New Threading.Thread(AddressOf EnsureCreated)
            th.SetApartmentState(Threading.ApartmentState.STA)
            th.Start()
            th.Join()
            Return
        End If
        Dim log As String = ""
        Dim shown As Dialogs = RunWizard(SharedName, True, True, True, log, DialogResult.OK, DialogResult.OK)
        If Not Exists(SharedName) Then Throw New InvalidOperationException("the wizard did not make " & SharedName & ": " & String.Join(" / ", shown.Texts))
    End Sub
End Class
