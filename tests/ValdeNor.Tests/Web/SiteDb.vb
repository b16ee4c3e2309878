Imports System.Data.SqlClient
Imports System.IO

Namespace Web
    ''' <summary>
    ''' The site's database as the site itself reaches it (web.config's dsn): for rows no page can
    ''' make, and to see what the pages saved. Values go in as parameters @p0, @p1 ...
    ''' </summary>
    Public Class SiteDb
        Public Shared ReadOnly Property Dsn() As String
            Get
                Dim config As New Xml.XmlDocument
                config.Load(Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", "..", "004_cam", "src", "web.config"))
                Return config.SelectSingleNode("//appSettings/add[@key='dsn']").Attributes("value").Value
            End Get
        End Property

        Private Shared Function Command(ByVal con As SqlConnection, ByVal Sql As String, ByVal Args() As Object) As SqlCommand
            Command = New SqlCommand(Sql, con)
            For i As Integer = 0 To Args.Length - 1
                Command.Parameters.AddWithValue("@p" & i, Args(i))
            Next
        End Function

        Public Shared Function Query(ByVal Sql As String, ByVal ParamArray Args() As Object) As DataTable
            Query = New DataTable
            Using con As New SqlConnection(Dsn)
                Call New SqlDataAdapter(Command(con, Sql, Args)).Fill(Query)
            End Using
        End Function

        Public Shared Function Execute(ByVal Sql As String, ByVal ParamArray Args() As Object) As Integer
            Using con As New SqlConnection(Dsn)
                con.Open()
                Return Command(con, Sql, Args).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The first value of the first row, Nothing when there is no row.</summary>
        Public Shared Function Scalar(ByVal Sql As String, ByVal ParamArray Args() As Object) As Object
            Dim t As DataTable = Query(Sql, Args)
            If t.Rows.Count = 0 Then Return Nothing
            Return t.Rows(0)(0)
        End Function
    End Class
End Namespace
