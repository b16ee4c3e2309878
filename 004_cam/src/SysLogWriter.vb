''' <summary>
''' Writes one row to the SysLog table. The caller sets Category, Details and optionally UserName,
''' then calls Append, which takes the next LogID from Helper, resolves the acting user, runs an
''' INSERT and returns Helper.Execute's result. The logged name is the display name of a CAMUser
''' built from the "user" cookie, or from "System" when there is no cookie. The UserName property is
''' used only when that display name is empty.
''' </summary>
Public Class SysLogWriter
    ' provide applications interface to write to CAM SysLog with specific category

    Private mCatID As SysLogCategory
    Private mUser As String = ""
    Private mDetails As String = ""

    Public Function Append() As Boolean
        Dim SysLogID As Integer
        Dim objHelp As New Helper
        SysLogID = objHelp.GetNextID("SysLog", "LogID", 1, 1)

        Dim strSQL As String
        Dim User As CAMUser
        Dim strUser As String
        If System.Web.HttpContext.Current.Request.Cookies("user") Is Nothing Then
            strUser = "System"
        Else
            strUser = System.Web.HttpContext.Current.Request.Cookies("user").Value
        End If
        User = New CAMUser(strUser)
        If User.DisplayName = "" Then
            strUser = UserName
        Else
            strUser = User.DisplayName
        End If
        strSQL = "INSERT INTO SysLog "
        strSQL &= "(LogID, LogDate, LogTime, UserName, CatID, Details) "
        strSQL &= "VALUES ("
        strSQL &= SysLogID & ", "
        ' LogDate holds only the day, while LogTime holds the full date and time.
        strSQL &= "'" & Date.Today.ToString("yyyy-MM-dd") & "', "
        strSQL &= "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', "
        strSQL &= "N'" & Replace(strUser, "'", "''") & "', "
        ' The enum is concatenated as its numeric value.
        strSQL &= Category & ", "
        strSQL &= "N'" & Details.Trim.Replace("'", "''") & "'"
        strSQL &= ")"

        Return objHelp.Execute(strSQL)
    End Function

    ' properties
    Public Property Category() As SysLogCategory
        Get
            Return mCatID
        End Get
        Set(ByVal Value As SysLogCategory)
            mCatID = Value
        End Set
    End Property
    Public Property Details() As String
        Get
            Return mDetails
        End Get
        Set(ByVal Value As String)
            mDetails = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return mUser
        End Get
        Set(ByVal Value As String)
            mUser = Value
        End Set
    End Property

End Class
