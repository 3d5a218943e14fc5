' Base display fields: an integer display ID and a selection flag.
Namespace DataItems
Public Class DetailsItem
  Public Property DisplayID As Integer = 0
  Public Property IsSelected As Boolean = False
End Class
End Namespace
