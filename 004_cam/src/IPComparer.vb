Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Tests a client address against stored network ranges by comparing leading bits held as strings
''' of 0 and 1.
''' </summary>
Public Class IPComparer
  Private mUserIP As NetAddress
  ''' <summary>
  ''' SiteID is only filled when the caller passes -1, and then it takes the SiteID of the first
  ''' matching row in table order. Any other value is left untouched.
  ''' </summary>
  Public Function Compare(ByVal ClientIP As NetAddress, ByVal IPRanges As DataSet, Optional ByRef SiteID As Integer = 0) As Boolean
    Dim Range As String
    Dim Mask As String
    Dim UserIP As String
    Dim Row As DataRow
    Dim NetworkID As NetAddress
    Dim SubnetMask As NetAddress

    Dim Net As String
    Dim Node As String

    Dim ff As New Helper
    mUserIP = ClientIP

    'convert target ip to binary
    UserIP = Num2Binary(mUserIP.Octet1)
    UserIP &= Num2Binary(mUserIP.Octet2)
    UserIP &= Num2Binary(mUserIP.Octet3)
    UserIP &= Num2Binary(mUserIP.Octet4)

    For Each Row In IPRanges.Tables(0).Rows

      NetworkID = New NetAddress
      NetworkID.Octet1 = Row("IP1")
      NetworkID.Octet2 = Row("IP2")
      NetworkID.Octet3 = Row("IP3")
      NetworkID.Octet4 = Row("IP4")

      SubnetMask = New NetAddress
      SubnetMask.Octet1 = Row("Mask1")
      SubnetMask.Octet2 = Row("Mask2")
      SubnetMask.Octet3 = Row("Mask3")
      SubnetMask.Octet4 = Row("Mask4")

      'convert ip addr to binary
      Range = Num2Binary(NetworkID.Octet1)
      Range &= Num2Binary(NetworkID.Octet2)
      Range &= Num2Binary(NetworkID.Octet3)
      Range &= Num2Binary(NetworkID.Octet4)

      'convert mask to binary
      Mask = Num2Binary(SubnetMask.Octet1)
      Mask &= Num2Binary(SubnetMask.Octet2)
      Mask &= Num2Binary(SubnetMask.Octet3)
      Mask &= Num2Binary(SubnetMask.Octet4)

      'calc net id length
      While Mask.EndsWith("0")
        Mask = Mask.Substring(0, Mask.Length - 1)
      End While

      'Get network and node octet
      Node = UserIP.Substring(0, Mask.Length)
      Net = Range.Substring(0, Mask.Length)

      If Net.Equals(Node) Then
        If SiteID = -1 Then SiteID = Row("SiteID")
        Return True
      End If

    Next

    Return False

  End Function

  ''' <summary>
  ''' Builds eight characters with the most significant bit first; for example, 5 gives 00000101.
  ''' The function's own name serves as the accumulator.
  ''' </summary>
  Public Function Num2Binary(ByVal Octet As Byte) As String
    Dim i As Integer
    For i = 7 To 0 Step -1
      If (Octet And Math.Pow(2, i)) Then Num2Binary &= "1" Else Num2Binary &= "0"
    Next
  End Function

End Class
