Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Security

Public Class CAMUser
  Private mID As Integer
  Private mDisplayName As String
  Private mLoginName As String
  Private mEmail As String
  Private mPhone As String
  Private mExpired As Boolean

  ''' <summary>
  ''' Initialize user information based on userID
  ''' </summary>
  ''' <param name="UserID">Integer. UserID to be search for</param>
  ''' <remarks>Attempting to retrieve user information based on parameters: UserID. 
  '''  User information would be held in private fields. Properties within this class 
  ''' would be used for coding reference.</remarks>
  Sub New(ByVal UserID As Integer)
    Dim SQL As String
    SQL = "SELECT * FROM Users WHERE UserID = " & UserID
    BindUser(SQL)
  End Sub

  ''' <summary>
  ''' Initialize user information based on login name
  ''' </summary>
  ''' <param name="LoginName">String. Login name to be search for</param>
  ''' <remarks>Attempting to retrieve user information based on parameters: LoginName. 
  '''  User information would be held in private fields. Properties within this class 
  ''' would be used for coding reference.</remarks>
  Sub New(ByVal LoginName As String)
    Dim SQL As String
    SQL = "SELECT * FROM Users WHERE UserName = '" & Replace(LoginName, "'", "''") & "'"
    BindUser(SQL)
  End Sub

  Private Sub BindUser(ByVal SQL As String)
    Dim ds As DataSet
    Dim dr As DataRow
    Dim dt As DataTable

    Dim h As New Helper

    ds = h.GetDataSet(SQL)
    With ds
      dt = .Tables(0)
      If dt.Rows.Count > 0 Then
        dr = dt.Rows(0)

        mID = CInt(dr("UserID"))
        mDisplayName = CStr(dr("DisplayName"))
        mLoginName = CStr(dr("UserName"))

        mExpired = CBool(dr("Expired"))

        If Not dr.IsNull("Phone") Then mPhone = CStr(dr("Phone"))
        If Not dr.IsNull("Email") Then mEmail = CStr(dr("Email"))

        dr = Nothing
      End If
      dt = Nothing
    End With

  End Sub

  Function ChangePassword(ByVal NewPassword As String, Optional ByVal OldPassword As String = "") As Boolean
    Dim h As New Helper
    Dim s As New Security
    Dim SQL As String
    Dim Encrypted As String
    Dim LoginUserName As String

    If HttpContext.Current.Request.Cookies("user") Is Nothing Then Return False

    LoginUserName = HttpContext.Current.Request.Cookies("user").Value

    If LoginUserName.ToLower = mLoginName.ToLower Then
      If Not s.PasswordValid(mLoginName, OldPassword) Then
        Throw New Exception("Old password mismatch.")
      End If
    End If

    'convert password to one way encrypted
    Encrypted = FormsAuthentication.HashPasswordForStoringInConfigFile(NewPassword, "SHA1")

    'prepare qry
    SQL = "UPDATE Users SET Pwd = '" & Encrypted & "' WHERE UserID = " & CStr(UserID)

    'pass to database
    Return h.Execute(SQL)

  End Function

  ReadOnly Property DisplayName() As String
    Get
      Return mDisplayName
    End Get
  End Property

  ReadOnly Property Email() As String
    Get
      Return mEmail
    End Get
  End Property

  ReadOnly Property Expired() As Boolean
    Get
      Return mExpired
    End Get
  End Property

  ReadOnly Property LoginName() As String
    Get
      Return mLoginName
    End Get
  End Property

  ReadOnly Property Phone() As String
    Get
      Return mPhone
    End Get
  End Property

  ReadOnly Property UserID() As Integer
    Get
      Return mID
    End Get
  End Property
End Class
