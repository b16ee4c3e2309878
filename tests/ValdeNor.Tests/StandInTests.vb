Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' The SQL Server stand-in (stubs/SqlServer) as the project's code uses it: T-SQL text through
''' SqlClient, results read from a DataTable. Each test checks a group of the rewriting rules or of
''' the result metadata that the wizard's and the site's jobs rest on. The table is written in the
''' wizard's DDL style, in a database of these tests' own.
''' </summary>
<TestFixture()> _
Public Class StandInTests
    Private Const DB As String = "ValdeNorStandInTest"
    Private Const Site As String = "Data Source=localhost;Initial Catalog=" & DB & ";User ID=cam;Password=cam"

    <OneTimeSetUp()> Public Sub MakeDatabase()
        Database.Drop(DB)
        Database.Execute("master", "CREATE DATABASE [" & DB & "]")
        Database.Execute(DB, "CREATE TABLE [dbo].[Items] (" & vbCrLf &
            "[ItemID] [int] NOT NULL , [Kind] [tinyint] NOT NULL , [Qty] [smallint] NULL ," & vbCrLf &
            "[Name] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & vbCrLf &
            "[Code] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , [Active] [bit] NOT NULL ," & vbCrLf &
            "[Size] [float] NOT NULL CONSTRAINT [DF_Items_Size] DEFAULT (0), [Bought] [datetime] NULL , [StartTime] [datetime] NULL ," & vbCrLf &
            "CONSTRAINT [PK_Items] PRIMARY KEY CLUSTERED ([ItemID]) WITH  FILLFACTOR = 90 ON [PRIMARY] ," & vbCrLf &
            "CONSTRAINT [IX_Items] UNIQUE  NONCLUSTERED ([Name]) WITH FILLFACTOR = 90" & vbCrLf &
            ") ON [PRIMARY]")
    End Sub

    <OneTimeTearDown()> Public Sub DropDatabase()
        Database.Drop(DB)
    End Sub

    ''' <summary>The same rows before each test, written as one batch in the wizard's seed style.</summary>
    <SetUp()> Public Sub Seed()
        Database.Execute(DB, "DELETE FROM Items " &
            "INSERT INTO Items (ItemID, Kind, Qty, Name, Code, Active) VALUES (1, 1, 3, N'Alpha', 'A-1', 1)" &
            "INSERT INTO Items (ItemID, Kind, Qty, Name, Code, Active) VALUES (2, 2, NULL, N'beta', NULL, 0) " &
            "INSERT INTO Items (ItemID, Kind, Qty, Name, Code, Active) VALUES (3, 1, 4, N'人事部', 'C:\temp', 1)" & vbCrLf &
            "INSERT INTO Items (ItemID, Kind, Qty, Name, Code, Active) VALUES (4, 200, 5, N'1st', 'x_y', 0)")
    End Sub

    Private Shared Function Rows(ByVal Sql As String) As DataTable
        Return Database.Query(DB, Sql)
    End Function

    Private Shared Function Column(ByVal Sql As String) As String()
        Dim t As DataTable = Rows(Sql)
        Dim r As New List(Of String)
        For Each row As DataRow In t.Rows
            r.Add(If(row.IsNull(0), "NULL", CStr(row(0))))
        Next
        Return r.ToArray()
    End Function

    <Test()> Public Sub ResultsCarrySqlServerTypesAndColumnNames()
        Dim empty As DataTable = Rows("SELECT * FROM Items WHERE ItemID = -99999")
        Dim names As New List(Of String)
        Dim types As New List(Of Type)
        For Each c As DataColumn In empty.Columns
            names.Add(c.ColumnName) : types.Add(c.DataType)
        Next
        Assert.AreEqual(New String() {"ItemID", "Kind", "Qty", "Name", "Code", "Active", "Size", "Bought", "StartTime"}, names.ToArray())
        Assert.AreEqual(New Type() {GetType(Integer), GetType(Byte), GetType(Short), GetType(String), GetType(String), GetType(Boolean),
                                    GetType(Double), GetType(Date), GetType(Date)}, types.ToArray())

        Dim alpha As DataRow = Rows("SELECT * FROM Items WHERE ItemID = 1").Rows(0)
        Assert.AreEqual(True, alpha("Active"))
        Assert.IsFalse(Not alpha("Active"), "Not of a bit is False, as the scanner page reads it")
        Assert.AreEqual(0.0, alpha("Size"), "the named DEFAULT")

        Dim t As DataTable = Rows("select itemid, name AS TheName, COUNT(*) OVER (), Qty + 1 FROM Items WHERE ItemID = 1")
        Assert.AreEqual("ItemID", t.Columns(0).ColumnName, "a column keeps its DDL name")
        Assert.AreEqual("TheName", t.Columns(1).ColumnName, "an alias as written")
        Assert.AreEqual("Column1", t.Columns(2).ColumnName, "an expression has no name")
        Dim agg As DataTable = Rows("SELECT COUNT(*), SUM(Qty) AS Total FROM Items")
        Assert.AreEqual(New Object() {4, 12}, agg.Rows(0).ItemArray, "COUNT and SUM are int")
    End Sub

    <Test()> Public Sub TextComparesWithoutCaseJoinsWithPlusAndSortsAsSqlServer()
        Assert.AreEqual(New String() {"1"}, Column("SELECT ItemID FROM Items WHERE Name = 'ALPHA'"))
        Dim dup As SqlException = Assert.Throws(Of SqlException)(Sub() Database.Execute(DB, "INSERT INTO Items (ItemID, Kind, Name, Active) VALUES (9, 1, N'BETA', 0)"))
        Assert.AreEqual(2627, dup.Number)
        Assert.AreEqual(New String() {"1"}, Column("SELECT ItemID FROM Items WHERE (Name + N' ' + Code LIKE N'%ha a-%')"))
        Assert.AreEqual(New String() {"3"}, Column("SELECT ItemID FROM Items WHERE Code LIKE '%C:\temp%'"))
        Assert.AreEqual(New String() {"Alpha A-1"}, Column("SELECT Name + N' ' + Code FROM Items WHERE ItemID = 1"))
        Assert.AreEqual(New String() {"beta"}, Column("SELECT ISNULL(Code + ' ', '') + Name FROM Items WHERE ItemID = 2"))

        Assert.AreEqual(New String() {"NULL", "1st", "Alpha", "beta", "人事部"},
                        Column("SELECT NULL AS Name UNION ALL SELECT Name FROM Items ORDER BY Name"))
        Assert.AreEqual(New String() {"5", "4", "3", "NULL"}, Column("SELECT Qty FROM Items ORDER BY Qty DESC"))
        Assert.AreEqual(New String() {"< 全部 >", "< 空 >", "1st", "Alpha", "beta", "人事部"},
                        Column("SELECT Name FROM Items UNION SELECT N'< 全部 >' UNION SELECT N'< 空 >' ORDER BY Name"))
        Assert.AreEqual(New String() {"1", "2", "200"}, Column("SELECT DISTINCT Kind FROM Items"))
        Assert.AreEqual(New String() {"1", "2", "3", "5"}, Column("SELECT 5 UNION SELECT 3 UNION SELECT 1 UNION SELECT 2"))
    End Sub

    <Test()> Public Sub ABatchGoesOnAfterAFailedStatementAndReportsIt()
        Dim e As SqlException = Assert.Throws(Of SqlException)(Sub() Database.Execute(DB,
            "INSERT INTO Items (ItemID, Kind, Name, Active) VALUES (10, 1, N'Ten', 1)INSERT INTO Items (ItemID, Kind, Name, Active) VALUES (1, 1, N'One', 1) " &
            "UPDATE Items SET Qty = 7 WHERE ItemID = 10 INSERT INTO Items (ItemID, Kind, Name, Active) VALUES (11, 1, N'Eleven', 300)" & vbCrLf &
            "INSERT INTO Items (ItemID, Kind, Name, Active) VALUES (12, 1, N'Twelve', 0)"))
        Assert.AreEqual(2, e.Errors.Count)
        StringAssert.Contains("duplicate key", e.Errors(0).Message)
        Assert.AreEqual(547, e.Errors(1).Number, "bit is 0 or 1")
        Assert.AreEqual(New String() {"10", "12"}, Column("SELECT ItemID FROM Items WHERE ItemID >= 10 ORDER BY ItemID"))
        Assert.AreEqual(New String() {"7"}, Column("SELECT Qty FROM Items WHERE ItemID = 10"))
    End Sub

    <Test()> Public Sub ValuesAndFunctionsAsTheCodeWritesThem()
        Assert.AreEqual(1, Database.Execute(DB, "UPDATE Items SET Qty = 9 WHERE ItemID = 1AND Kind = 1"))
        Database.Execute(DB, "UPDATE Items SET Bought = '1/5/2024 1:45:12 PM', StartTime = '13:45' WHERE ItemID = 1")
        Database.Execute(DB, "INSERT INTO Items (ItemID, Kind, Name, Code, Active, StartTime, Size) VALUES (5, 1, N'Five', '08:30', 0, '08:30', '')")
        Database.Execute(DB, "UPDATE Items SET Size = '2.5', Qty = '' WHERE ItemID = 2")
        Dim one As DataRow = Rows("SELECT Bought, StartTime, CONVERT(VARCHAR(7), Bought, 120) AS Period, CAST(Kind AS VARCHAR(3)) + '.' + CONVERT(VARCHAR(3), Qty) AS Dotted, " &
                                  "REPLACE(Name + CHAR(10) + Code, CHAR(10), '<br>') AS Html, CONVERT(CHAR(1), Kind) AS K FROM Items WHERE ItemID = 1").Rows(0)
        Assert.AreEqual(New Date(2024, 1, 5, 13, 45, 12), one("Bought"))
        Assert.AreEqual(New Date(1900, 1, 1, 13, 45, 0), one("StartTime"))
        Assert.AreEqual(New Object() {"2024-01", "1.9", "Alpha<br>A-1", "1"}, New Object() {one("Period"), one("Dotted"), one("Html"), one("K")})
        Assert.AreEqual(New String() {"08:30"}, Column("SELECT Code FROM Items WHERE ItemID = 5"), "a time into a text column stays as it is")
        Assert.AreEqual(New Object() {New Date(1900, 1, 1, 8, 30, 0), 0.0}, Rows("SELECT StartTime, Size FROM Items WHERE ItemID = 5").Rows(0).ItemArray)
        Assert.AreEqual(New Object() {2.5, CShort(0)}, Rows("SELECT Size, Qty FROM Items WHERE ItemID = 2").Rows(0).ItemArray, "a blank number is 0")
        Assert.AreEqual(New String() {"1"}, Column("SELECT ItemID FROM Items WHERE CONVERT(VARCHAR(10), Bought, 120) BETWEEN '2024-01-01' AND '2024-01-31 23:59:59'"))
        Assert.AreEqual(New String() {"4"}, Column("SELECT TOP 1 ItemID FROM Items ORDER BY Kind DESC"))
    End Sub

    <Test()> Public Sub CatalogAndProceduresAnswerAsTheCodeAsks()
        Dim probe As String = "select * from syscolumns where name = '{0}' AND id in (select id from dbo.sysobjects " &
                              "where id = object_id(N'[dbo].[Items]') and OBJECTPROPERTY(id, N'IsUserTable') = 1)"
        Assert.AreEqual(1, Rows(String.Format(probe, "CODE")).Rows.Count)
        Assert.AreEqual(0, Rows(String.Format(probe, "MAC")).Rows.Count)
        Assert.AreEqual(1, Rows("exec sp_tables Items").Rows.Count)
        Assert.AreEqual(0, Rows("exec sp_tables NIC").Rows.Count)
        Using con As New SqlConnection(Database.Connect("master"))
            Dim t As New DataTable
            Call New SqlDataAdapter("use [" & DB & "] SELECT COUNT(*) FROM Items", con).Fill(t)
            Assert.AreEqual(4, t.Rows(0)(0))
        End Using
    End Sub

    <Test()> Public Sub TransactionsCommitAndRollBack()
        Using con As New SqlConnection(Site)
            con.Open()
            Dim tr As SqlTransaction = con.BeginTransaction()
            Call New SqlCommand("DELETE FROM Items WHERE ItemID = 1", con, tr).ExecuteNonQuery()
            tr.Rollback()
            tr = con.BeginTransaction()
            Call New SqlCommand("UPDATE Items SET Qty = 1 WHERE ItemID = 2", con, tr).ExecuteNonQuery()
            Assert.Throws(Of SqlException)(Sub() Call New SqlCommand("INSERT INTO Items (ItemID, Kind, Name, Active) VALUES (2, 1, N'Two', 1)", con, tr).ExecuteNonQuery())
            Call New SqlCommand("UPDATE Items SET Qty = 2 WHERE ItemID = 3", con, tr).ExecuteNonQuery()
            tr.Commit()
        End Using
        Assert.AreEqual(New String() {"3", "1", "2", "5"}, Column("SELECT Qty FROM Items ORDER BY ItemID"))
    End Sub

    <Test()> Public Sub TheSiteLoginReadsAndWritesWhatTheWizardMade()
        Dim da As New SqlDataAdapter("SELECT Name FROM Items WHERE ItemID = 2", Site)
        Dim t As New DataTable
        da.Fill(t)
        Assert.AreEqual("beta", t.Rows(0)(0))
        Using con As New SqlConnection(Site)
            con.Open()
            Assert.AreEqual(1, New SqlCommand("UPDATE Items SET Name = N'Beta' WHERE ItemID = 2", con).ExecuteNonQuery())
        End Using
        Dim e As SqlException = Assert.Throws(Of SqlException)(Sub() Call New SqlConnection(Site.Replace("Password=cam", "Password=wrong")).Open())
        Assert.AreEqual(18456, e.Number)
    End Sub
End Class
