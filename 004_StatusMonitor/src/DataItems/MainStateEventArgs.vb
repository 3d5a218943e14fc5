' Event payload carrying the monitor's overall and previous state, the pause flag, per-category
' item counts and the fire test count, plus a system ID and a flag telling whether the server
' state was set.
Imports StatusMonitor.Enums

Namespace DataItems
Public Class MainStateEventArgs
  Inherits EventArgs

  Public Property ServerStateSet As Boolean = False
  Public Property SystemID As String = ""
  Public Property MainState As TestStates = TestStates.NotSet
  Public Property LastState As TestStates = TestStates.NotSet
  Public Property Paused As Boolean = False
  Public Property TotalItems As Integer = 0
  Public Property UnknownCount As Integer = 0
  Public Property NormalCount As Integer = 0
  Public Property WarningCount As Integer = 0
  Public Property FailureCount As Integer = 0
  Public Property DisabledCount As Integer = 0
  Public Property AlarmCount As Integer = 0
  Public Property NumFireTests As Integer = 0

End Class
End Namespace
