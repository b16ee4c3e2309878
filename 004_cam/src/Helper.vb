Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Public Class Helper
  ''' <summary>
  ''' The connection string is read from the appSettings key dsn when the instance is created. Every
  ''' query method opens its own connection from it.
  ''' </summary>
  Private DSN As String = ConfigurationSettings.AppSettings("dsn")

  ''' <summary>
  ''' Add a system log into database
  ''' </summary>
  ''' <param name="Message">The message information of the log</param>
  ''' <param name="UserName">The name of user register the log. If system generated the log this field should be specified as the system name.</param>
  ''' <remarks>Add a system log into database</remarks>
  Sub AddSysLog(ByVal Message As String, ByVal Category As SysLogCategory, ByVal UserName As String)
    ' Any failure while writing the log is swallowed, so logging never interrupts the caller.
    Try
      Dim SysLog As New SysLogWriter
      SysLog.Category = Category
      SysLog.UserName = UserName
      SysLog.Details = Message
      SysLog.Append()
      SysLog = Nothing
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Probes the schema by selecting the column. Success returns True; any exception falls through,
  ''' and the function returns its default value, False.
  ''' </summary>
  Function ComputerSoftwareInstallDateExist() As Boolean
    Dim ds As DataSet
    Dim SQL As String

    Try
      SQL = "SELECT TOP 1 InstallDate FROM ComputerSoftware"
      ds = GetDataSet(SQL)
      Return True
    Catch ex As Exception

    End Try

  End Function

  Function DiskExist() As Boolean
    Dim ds As DataSet
    Dim SQL As String
    Try
      SQL = "SELECT TOP 1 * FROM Disks"
      ds = GetDataSet(SQL)
      Return True
    Catch ex As Exception

    End Try

  End Function

  ''' <summary>
  ''' The connection is closed in Finally even when the command throws. The exception still
  ''' propagates, so True is the only value ever returned.
  ''' </summary>
  Function Execute(ByVal SQL As String) As Boolean
    Dim Cmd As SqlCommand
    Dim Cnn As New SqlConnection(DSN)
    Cmd = New SqlCommand(SQL, Cnn)
    Try
      Cnn.Open()
      Cmd.ExecuteNonQuery()
    Finally
      Cnn.Close()
    End Try
    Return True
  End Function

  ''' <summary>Runs SQL on an open connection inside its transaction, so a rollback undoes it.</summary>
  Function Execute(ByVal SQL As String, ByVal Cnn As SqlConnection, ByVal Trn As SqlTransaction) As Boolean
    Dim Cmd As New SqlCommand(SQL, Cnn, Trn)
    Cmd.ExecuteNonQuery()
    Return True
  End Function

  ''' <summary>
  ''' The outputs are ByRef and are only overwritten when a row exists and the column is non-null,
  ''' so the caller's prior values act as defaults.
  ''' </summary>
  Sub GetComputeRecipients(ByVal ComputerID As Integer, ByRef Recipients As String, ByRef Cc As String)
    Dim ds As DataSet
    Dim dt As DataTable
    Dim dr As DataRow
    Dim SQL As String
    SQL = "SELECT MailTo, Cc FROM Computers WHERE ComputerID = " & CStr(ComputerID)
    ds = GetDataSet(SQL)
    With ds
      dt = .Tables(0)
      With dt.Rows
        If .Count > 0 Then
          dr = .Item(0)

          If Not dr.IsNull("MailTo") Then Recipients = CStr(dr("MailTo"))
          If Not dr.IsNull("Cc") Then Cc = CStr(dr("Cc"))

          dr = Nothing
        End If
      End With
    End With
  End Sub

  ''' <summary>
  ''' Fill opens the connection itself when it is closed and restores that state afterwards. The
  ''' command timeout is 120 seconds.
  ''' </summary>
  Function GetDataSet(ByVal SQL As String) As DataSet
    Dim da As SqlDataAdapter
    Dim Cnn As New SqlConnection(DSN)
    da = New SqlDataAdapter(SQL, Cnn)
    Dim ds As New DataSet
    da.SelectCommand.CommandTimeout = 120
    da.Fill(ds)
    Cnn.Close()

    Return ds
  End Function

  Function GetDefaultValue(ByVal Config As Config) As String
    Dim SQL As String
    Dim ds As DataSet
    Dim DefaultValue As String

    ' CStr of the enum yields its numeric value, which is used as the row ID.
    SQL = "SELECT DefaultValue FROM Defaults WHERE ID = " & CStr(Config)
    ds = GetDataSet(SQL)
    With ds.Tables(0).Rows
      If .Count > 0 Then
        ' Returns Nothing when no row matches. A NULL DefaultValue would fail the implicit String
        ' conversion.
        DefaultValue = .Item(0).Item(0)
      End If
    End With

    Return DefaultValue
  End Function

  Function GetDSN() As String
    Return Me.DSN
  End Function

  ''' <summary>
  ''' Returns MAX plus Increment, or StartID for an empty table. For example, a maximum of 41 with
  ''' increment 1 gives 42. The result type is Object because no As clause is given.
  ''' </summary>
  Function GetNextID(ByVal TableName As String, ByVal IDField As String, Optional ByVal StartID As Integer = 1, Optional ByVal Increment As Integer = 1)
    Dim SQL As String
    Dim ds As DataSet
    Dim dr As DataRow
    SQL = "SELECT MAX(" & IDField & ") AS ID FROM " & TableName
    ds = GetDataSet(SQL)
    If ds.Tables.Count > 0 Then
      If ds.Tables(0).Rows.Count > 0 Then
        dr = ds.Tables(0).Rows(0)
        If dr.IsNull(0) Then
          Return StartID
        Else
          Return dr.Item(0) + Increment
        End If
      Else
        Return StartID
      End If
    Else
      Return StartID
    End If
  End Function

  Function LicensedSofwareColumnExist() As Boolean
    Dim ds As DataSet
    Dim SQL As String

    Try
      SQL = "SELECT TOP 1 LicSoftwareID FROM ComputerSoftware"
      ds = GetDataSet(SQL)
      Return True
    Catch ex As Exception

    End Try
  End Function

  ''' <summary>
  ''' Unlike the try/catch probes, this queries the SQL Server system catalog for a MAC column on
  ''' the user table dbo.NIC. It answers from the row count, so a missing column returns False
  ''' instead of throwing.
  ''' </summary>
  Function NicMacColumnExist() As Boolean
    Dim ds As DataSet
    Dim SQL As String

    SQL = "select * from syscolumns "
    SQL &= "where name = 'MAC' AND "
    SQL &= "id in ("
    SQL &= "select id from dbo.sysobjects "
    SQL &= "where id = object_id(N'[dbo].[NIC]') and "
    SQL &= "OBJECTPROPERTY(id, N'IsUserTable') = 1"
    SQL &= ")"

    ds = GetDataSet(SQL)

    Return ds.Tables(0).Rows.Count > 0
  End Function

  Function SaveConfig(ByVal Config As Config, ByVal NewValue As String) As Boolean
    Dim SQL As String

    SQL = "UPDATE Defaults SET "
    ' The value is trimmed, its single quotes are doubled, and the N prefix makes it a Unicode
    ' literal.
    SQL &= "DefaultValue = N'" & NewValue.Trim.Replace("'", "''") & "' "
    SQL &= "WHERE ID = " & CStr(Config)
    ' Returns True even when no Defaults row matches, because Execute ignores the affected row
    ' count.
    Return Execute(SQL)
  End Function

  Sub SetIndex(ByVal DropDownList As DropDownList, ByVal Value As Object)
    Dim Li As ListItem
    For Each Li In DropDownList.Items()
      ' Every item is assigned, so earlier selections are cleared, and items with equal values all
      ' end up selected.
      Li.Selected = Li.Value = Value
    Next
  End Sub

End Class
