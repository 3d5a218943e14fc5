' Describes a network endpoint by item ID, IP address text and an optional port; Clone returns a
' memberwise copy.
Namespace DataItems
Public Class NetworkItem
  Implements ICloneable
  Public Property ItemID As String = ""
  Public Property IPAddr As String = ""
  ''' <summary>Added port support for TCP connections 1/10/2017</summary>
  Public Property Port As Integer

  Public Sub New()
  End Sub
  ''' <summary>
  ''' Port stays 0 when this overload is used.
  ''' </summary>
  Public Sub New(IDVal As String, AddrVal As String)
    ItemID = IDVal
    IPAddr = AddrVal
  End Sub
  Public Sub New(IDVal As String, AddrVal As String, PortVal As Integer)
    ItemID = IDVal
    IPAddr = AddrVal
    Port = PortVal
  End Sub

  Private Function ICloneableClone() As Object Implements System.ICloneable.Clone
    Return Clone()
  End Function
  Public Function Clone() As NetworkItem
    Return DirectCast(Me.MemberwiseClone(), NetworkItem)
  End Function

End Class
End Namespace
