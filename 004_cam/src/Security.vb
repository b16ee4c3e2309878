Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Web.Security

''' <summary>
''' Checks credentials and permissions against the Users, RoleMembers and Permissions tables, taking
''' the current user from the "user" cookie.
''' </summary>
Public Class Security

  Function Authenticate(ByVal UserName As String, ByVal Password As String) As Boolean
    Dim SQL As String
    Dim ds As DataSet
    Dim h As Helper

    Dim Encrypted As String

    'convert password to one way encrypted
    Encrypted = FormsAuthentication.HashPasswordForStoringInConfigFile(Password, "SHA1")

    h = New Helper

    ' The password is compared as its SHA1 hash. The user name has its quotes doubled but, unlike
    ' in PasswordValid, is not trimmed.
    SQL = "SELECT Expired FROM Users WHERE UserName = '" & Replace(UserName, "'", "''") & "' AND Pwd = '" & Encrypted & "'"
    ds = h.GetDataSet(SQL)

    With ds.Tables(0)
      If .Rows.Count > 0 Then
        ' Correct credentials on an expired account throw instead of returning False, so callers
        ' must catch the exception to tell the two cases apart.
        If CBool(.Rows(0).Item(0)) Then Throw New Exception("User account expired")
        Return True
      Else
        Return False
      End If
    End With

  End Function

  Function GetPermission(ByVal Task As Task) As Boolean
    Dim SQL As String
    Dim LoginUser As String
    Dim h As Helper
    Dim mUser As CAMUser
    Dim dt As DataTable

    ' No cookie means no permission. Otherwise the cookie value is resolved to a user through
    ' CAMUser.
    If HttpContext.Current.Request.Cookies("user") Is Nothing Then Return False

    LoginUser = HttpContext.Current.Request.Cookies("user").Value

    mUser = New CAMUser(LoginUser)
    h = New Helper

    SQL = "SELECT TaskID "
    SQL &= "FROM RoleMembers INNER JOIN "
    SQL &= "Permissions ON RoleMembers.RoleID = Permissions.RoleID "
    ' Permission holds when any role the user belongs to grants the task. CStr turns the Task enum
    ' into its numeric ID.
    SQL &= "WHERE MemberID = " & CStr(mUser.UserID) & " AND TaskID = " & CStr(Task)

    dt = h.GetDataSet(SQL).Tables(0)

    Return dt.Rows.Count > 0

  End Function

  Function IsExpired() As Boolean
    Dim mUser As CAMUser
    Dim LoginUser As String

    ' Unlike GetPermission, a missing cookie throws here, because expiry cannot be answered for an
    ' unknown user.
    If HttpContext.Current.Request.Cookies("user") Is Nothing Then Throw New Exception("Unknown status due to user not yet log on to system.")
    LoginUser = HttpContext.Current.Request.Cookies("user").Value
    mUser = New CAMUser(LoginUser)

    Return mUser.Expired
  End Function

  Function IsUserInRole(ByVal UserID As Integer, ByVal RoleID As Integer) As Boolean
    Dim ds As DataSet
    Dim h As Helper

    Dim SQL As String

    SQL = "SELECT RoleID FROM RoleMembers WHERE "
    SQL &= "RoleID = " & CStr(RoleID) & " AND "
    SQL &= "MemberID = " & CStr(UserID)

    h = New Helper
    ds = h.GetDataSet(SQL)

    Return ds.Tables(0).Rows.Count > 0

  End Function

  ''' <summary>
  ''' Uses the same hash comparison as Authenticate but trims the name and ignores expiry. It
  ''' returns only whether a matching row exists.
  ''' </summary>
  Function PasswordValid(ByVal UserName As String, ByVal Password As String) As Boolean
    Dim Encrypted As String
    Dim SQL As String
    Dim h As Helper
    Dim ds As DataSet

    'convert password to one way encrypted
    Encrypted = FormsAuthentication.HashPasswordForStoringInConfigFile(Password, "SHA1")

    'prepare qry
    SQL = "SELECT UserID FROM Users WHERE "
    SQL &= "UserName = '" & UserName.Trim.Replace("'", "''") & "' AND "
    SQL &= "Pwd = '" & Encrypted & "'"

    'check against database
    h = New Helper
    ds = h.GetDataSet(SQL)

    Return ds.Tables(0).Rows.Count > 0

  End Function
End Class
