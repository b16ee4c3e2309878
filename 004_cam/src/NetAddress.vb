Imports Microsoft.VisualBasic

''' <summary>
''' Holds the four octets of an IPv4 address as Bytes. Assigning a value outside 0-255 throws an
''' overflow instead of wrapping.
''' </summary>
Public Class NetAddress
  Private mOctet1 As Byte
  Private mOctet2 As Byte
  Private mOctet3 As Byte
  Private mOctet4 As Byte

  ReadOnly Property FullAddress() As String
    Get
      Return CStr(Octet1) & "." & CStr(Octet2) & "." & CStr(Octet3) & "." & CStr(Octet4)
    End Get
  End Property

  ''' <summary>
  ''' Leaves all octets at 0, for callers that then fill them one by one.
  ''' </summary>
  Sub New()

  End Sub

  Sub New(ByVal Octet1 As Byte, ByVal Octet2 As Byte, ByVal Octet3 As Byte, ByVal Octet4 As Byte)
    Me.mOctet1 = Octet1
    Me.mOctet2 = Octet2
    Me.mOctet3 = Octet3
    Me.mOctet4 = Octet4
  End Sub

  Public Property Octet1() As Byte
    Get
      Return mOctet1
    End Get
    Set(ByVal Value As Byte)
      mOctet1 = Value
    End Set
  End Property

  Public Property Octet2() As Byte
    Get
      Return mOctet2
    End Get
    Set(ByVal Value As Byte)
      mOctet2 = Value
    End Set
  End Property

  Public Property Octet3() As Byte
    Get
      Return mOctet3
    End Get
    Set(ByVal Value As Byte)
      mOctet3 = Value
    End Set
  End Property

  Public Property Octet4() As Byte
    Get
      Return mOctet4
    End Get
    Set(ByVal Value As Byte)
      mOctet4 = Value
    End Set
  End Property
End Class
