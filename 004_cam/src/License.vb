Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Web.Security

''' <summary>
''' Compares the number of computer rows with the total quantity granted by the stored license keys.
''' </summary>
Public Class License
  Private LicCount As Integer
  Private ComCount As Integer

  ReadOnly Property Authorized() As Integer
    Get
      Return LicCount
    End Get
  End Property

  ''' <summary>
  ''' Also stores the count for Used. On any error it returns a very large number, so Validate
  ''' treats the limit as reached unless the keys grant more.
  ''' </summary>
  Private Function GetComputerCount() As Integer
    Dim ds As DataSet
    Dim h As Helper
    Dim SQL As String

    Try
      SQL = "SELECT COUNT(*) FROM Computers"
      h = New Helper
      ds = h.GetDataSet(SQL)

      ComCount = ds.Tables(0).Rows(0).Item(0)

      Return ds.Tables(0).Rows(0).Item(0)
    Catch ex As Exception
      Return 9999999
    End Try
  End Function

  ''' <summary>
  ''' Falls back to "*" when the lookup throws.
  ''' </summary>
  Private Function GetLicense() As String
    Try
      Dim mh As New Helper
      Return mh.GetDefaultValue(Config.LicenseKey)
    Catch ex As Exception
      Return "*"
    End Try
  End Function

  ''' <summary>
  ''' Tries each index from 0 to 5000. For each one it hashes, with MD5, a number derived from the
  ''' index joined either to a fixed suffix or to this server's upper-case machine name. The first
  ''' hash equal to the key gives the quantity, and no match returns 0. The library returns
  ''' upper-case hex, so the comparison is case-sensitive.
  ''' </summary>
  Friend Function GetLicQty(ByVal License As String) As Integer
    Dim box As String
    Dim Server As String = HttpContext.Current.Server.MachineName.ToUpper
    Dim idx As Integer

    Dim NonBox As String
    Dim BoxHash As String


    ' One fixed key is granted the maximum quantity without running the search.
    If License = "D1947BD11C254BD030AC461A7E9F5ABF" Then
      Return 9999999
    End If

    For idx = 0 To 5000
      NonBox = CStr(idx * 11 + 7) & Server
      box = CStr(idx * 11 + 7) & "~\[]"

      BoxHash = FormsAuthentication.HashPasswordForStoringInConfigFile(box, "MD5")
      NonBox = FormsAuthentication.HashPasswordForStoringInConfigFile(NonBox, "MD5")

      If BoxHash = License Or NonBox = License Then
        GetLicQty = idx
        Exit For
      End If
    Next

  End Function

  ReadOnly Property Used() As Integer
    Get
      Return ComCount
    End Get
  End Property

  ''' <summary>
  ''' Sums the quantities of all stored keys. The check passes only while the computer count stays
  ''' strictly below that sum; for example, 10 granted with 10 computers returns False.
  ''' </summary>
  Function Validate() As Boolean
    Dim i As Integer = GetComputerCount()
    Dim lic As LicenseKey
    Dim Licenses As New LicenseKeys()
    Dim count As Integer
    For Each lic In Licenses
      count += GetLicQty(lic.Key)
    Next

    LicCount = count

    If i >= count Then
      Return False
    Else
      Return True
    End If
  End Function
End Class
