Imports Microsoft.VisualBasic

''' <summary>
''' Holds one permitted network as an address plus a subnet mask. Both are created lazily, so
''' callers set octets straight through the read-only properties.
''' </summary>
Public Class AcceptedIPRange
  Private mIP As NetAddress
  Private mMask As NetAddress
  ReadOnly Property IP() As NetAddress
    Get
      ' Because of lazy creation this getter never returns Nothing, which lets the loader below
      ' assign Range.IP.Octet1 without building the address first.
      If mIP Is Nothing Then
        mIP = New NetAddress()
      End If
      Return mIP
    End Get
  End Property

  ReadOnly Property SubnetMask() As NetAddress
    Get
      If mMask Is Nothing Then
        mMask = New NetAddress()
      End If
      Return mMask
    End Get
  End Property

End Class

Public Class AcceptedIPRanges : Inherits CollectionBase
#Region " Collection Members "

  Function Item(ByVal Index As Integer) As AcceptedIPRange
    Return List(Index)
  End Function
#End Region

  ''' <summary>
  ''' Loads every IPRanges row in ascending octet order. Each column value is implicitly converted
  ''' to Byte, so a NULL or a value outside 0-255 makes that conversion fail.
  ''' </summary>
  Friend Sub New()
    Dim dr As DataRow
    Dim h As New Helper

    Dim SQL As String

    Dim Range As AcceptedIPRange

    Dim ds As DataSet

    SQL = "SELECT * FROM IPRanges ORDER BY IP1, IP2, IP3, IP4"

    ds = h.GetDataSet(SQL)

    For Each dr In ds.Tables(0).Rows
      Range = New AcceptedIPRange()
      Range.IP.Octet1 = dr("IP1")
      Range.IP.Octet2 = dr("IP2")
      Range.IP.Octet3 = dr("IP3")
      Range.IP.Octet4 = dr("IP4")

      Range.SubnetMask.Octet1 = dr("Mask1")
      Range.SubnetMask.Octet2 = dr("Mask2")
      Range.SubnetMask.Octet3 = dr("Mask3")
      Range.SubnetMask.Octet4 = dr("Mask4")

      List.Add(Range)

    Next

  End Sub
End Class
