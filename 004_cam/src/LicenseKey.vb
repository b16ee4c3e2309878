Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web

Public Class LicenseKey
  ''' <summary>
  ''' Declared Friend so the collection loader can set it, while other code only reads Key.
  ''' </summary>
  Friend mKey As String
  Sub New()
  End Sub
  ReadOnly Property Key() As String
    Get
      Return mKey
    End Get
  End Property
End Class

Public Class LicenseKeys : Inherits CollectionBase
#Region " Collection Members "

    Function Item(ByVal Index As Integer) As LicenseKey
      Return List(Index)
    End Function
#End Region

  ''' <summary>
  ''' Creates one key for each Lic row, in the order the query returns them. A NULL License value
  ''' fails the String conversion.
  ''' </summary>
  Sub New()
    Dim dr As DataRow
    Dim h As New Helper

    Dim SQL As String

    Dim Key As LicenseKey

    Dim ds As DataSet

    SQL = "SELECT * FROM Lic"

    ds = h.GetDataSet(SQL)

    For Each dr In ds.Tables(0).Rows
      Key = New LicenseKey
      Key.mKey = dr("License")

      List.Add(Key)
    Next

  End Sub
End Class
