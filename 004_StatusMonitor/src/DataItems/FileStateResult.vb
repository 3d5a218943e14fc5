' Adds a file read outcome and an added-item count to a state result.
Imports StatusMonitor.Enums

Namespace DataItems
Public Class FileStateResult
  Inherits StateResult

  Public Property ItemsAdded As Integer = 0
  Public Property FileResult As ReadResults = ReadResults.NotSet

End Class
End Namespace
