Namespace DataItems
''' <summary>
''' ClearFlags starts as Nothing, so handlers must check it before reading any flag.
''' </summary>
Public Class ClearItemEventArgs
  Inherits EventArgs

  ''' <summary>Unique identifier for request</summary>
  Public Property RequestID As String = ""

  ''' <summary>Unique identifier for item to be cleared</summary>
  Public Property ItemID As String = ""
  ''' <summary>
  ''' One or more boolean flags for active alarm clear
  ''' (Alarm ID is discovered from conditions)
  ''' </summary>
  Public Property ClearFlags As List(Of Boolean) = Nothing

End Class
End Namespace
