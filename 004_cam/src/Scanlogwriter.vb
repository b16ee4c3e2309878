Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Writes a scan log header and then item rows that point to it. Append must succeed before
''' AddItem, because items use the LogID that Append stores.
''' </summary>
Public Class ScanLogWriter
  Private mUser As String = ""
  Private mName As String = ""
  Private mStatus As String = ""
  Private mLogID As Integer
  ''' <summary>
  ''' Holds the text of the last item INSERT so callers can inspect it.
  ''' </summary>
  Private mSQL As String

  ReadOnly Property SQL() As String
    Get
      Return mSQL
    End Get
  End Property

  Property UserName() As String
    Get
      Return mUser
    End Get
    Set(ByVal Value As String)
      mUser = Value
    End Set
  End Property

  Property ComputerName() As String
    Get
      Return mName
    End Get
    Set(ByVal Value As String)
      mName = Value
    End Set
  End Property

  Property Status() As String
    Get
      Return mStatus
    End Get
    Set(ByVal Value As String)
      mStatus = Value
    End Set
  End Property

  Function AddItem(ByVal Description As String, ByVal OldValue As String, ByVal NewValue As String) As Boolean
    Dim mh As New Helper
    Dim SQL As String
    Dim mItemID As Integer

    ' The key comes from a separate MAX-plus-one query run before the insert.
    mItemID = CInt(mh.GetNextID("ScanLogItems", "ItemID", 1, 1))

    SQL = "INSERT INTO ScanLogItems "
    SQL &= "(ItemID, LogID, Description, OldValue, NewValue) "
    SQL &= "VALUES ("

    SQL &= CStr(mItemID) & ", "
    ' mLogID is 0 until Append succeeds, so items added earlier point to LogID 0.
    SQL &= CStr(mLogID) & ", "
    ' Each text is trimmed and its quotes are doubled. Passing Nothing throws on Trim.
    SQL &= "N'" & Description.Trim.Replace("'", "''") & "', "
    SQL &= "N'" & OldValue.Trim.Replace("'", "''") & "', "
    SQL &= "N'" & NewValue.Trim.Replace("'", "''") & "'"
    SQL &= ")"

    mSQL = SQL

    Return mh.Execute(SQL)

  End Function

  Function Append() As Boolean
    Dim mh As New Helper
    Dim SQL As String
    ' This local hides the field, so the field only receives the new ID after the insert runs.
    Dim mLogID As Integer

    mLogID = CInt(mh.GetNextID("ScanLog", "LogID", 1, 1))

    SQL = "INSERT INTO ScanLog "
    SQL &= "(LogID, LogTime, LogBy, ComputerName, Status) "
    SQL &= "VALUES ("

    SQL &= CStr(mLogID) & ", "
    ' The timestamp comes from the web server clock, in a sortable text format.
    SQL &= "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', "
    SQL &= "'" & UserName.Trim.Replace("'", "''") & "', "
    SQL &= "'" & ComputerName.Trim.Replace("'", "''") & "', "
    SQL &= "N'" & Status.Trim.Replace("'", "''") & "'"
    SQL &= ")"

    ' Execute either returns True or throws, so the ID is stored whenever the insert completes.
    If mh.Execute(SQL) Then
      Me.mLogID = mLogID
      Return True
    Else

    End If

  End Function
End Class
