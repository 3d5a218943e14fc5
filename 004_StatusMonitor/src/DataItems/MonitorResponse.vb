' Snapshot of the monitor's overall state, pause flag, item counts by category, fire test count
' and tool version. Clone gives an independent copy. SettingsMatch compares every field with
' another snapshot, so callers can tell whether anything changed. ShowAlarmCount decides whether
' alarm figures are worth displaying.
Imports StatusMonitor.Enums

Namespace DataItems
Public Class MonitorResponse
  Implements ICloneable

  Public Property MainState As TestStates = TestStates.NotSet
  Public Property Paused As Boolean = False
  Public Property TotalItems As Integer = 0
  Public Property UnknownCount As Integer = 0
  Public Property NormalCount As Integer = 0
  Public Property WarningCount As Integer = 0
  Public Property FailureCount As Integer = 0
  Public Property DisabledCount As Integer = 0
  Public Property AlarmCount As Integer = 0
  Public Property NumFireTests As Integer = 0
  ''' <summary>Current tool version number (Major.Minor.Revision)</summary>
  Public Property ToolVersion As String = ""

  ''' <summary>
  ''' True when fire tests exist or alarms are counted. For example, NumFireTests 0 and AlarmCount 2
  ''' gives True, while both 0 gives False.
  ''' </summary>
  Public ReadOnly Property ShowAlarmCount As Boolean
    Get
      If (NumFireTests > 0) Or (AlarmCount > 0) Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

#Region "Public Methods"

  Private Function ICloneableClone() As Object Implements ICloneable.Clone
    Return Clone()
  End Function
  ''' <summary>
  ''' A memberwise copy is enough, because every field is a value type or a string, so the copy
  ''' shares nothing mutable with the original.
  ''' </summary>
  Public Function Clone() As MonitorResponse
    Return DirectCast(Me.MemberwiseClone(), MonitorResponse)
  End Function

  ''' <summary>Compare all constant data settings between two objects</summary>
  ''' <param name="OtherItem">Object to be compared with current object</param>
  ''' <returns>TRUE=Settings match (exactly all values); FALSE=Difference present</returns>
  Public Function SettingsMatch(OtherItem As MonitorResponse) As Boolean
    Dim Known As Boolean
    Try
      '  Assume that things are mismatched, until we know different...
      Known = False
      ' A Nothing argument counts as a mismatch, so the result is False rather than an exception.
      If OtherItem Is Nothing Then
        Known = True
      ElseIf (MainState <> OtherItem.MainState) Then
        Known = True
      ElseIf (Paused <> OtherItem.Paused) Then
        Known = True
      ElseIf (TotalItems <> OtherItem.TotalItems) Then
        Known = True
      ElseIf (UnknownCount <> OtherItem.UnknownCount) Then
        Known = True
      ElseIf (NormalCount <> OtherItem.NormalCount) Then
        Known = True
      ElseIf (WarningCount <> OtherItem.WarningCount) Then
        Known = True
      ElseIf (FailureCount <> OtherItem.FailureCount) Then
        Known = True
      ElseIf (DisabledCount <> OtherItem.DisabledCount) Then
        Known = True
      ElseIf (AlarmCount <> OtherItem.AlarmCount) Then
        Known = True
      ElseIf (NumFireTests <> OtherItem.NumFireTests) Then
        Known = True
      ElseIf (ToolVersion <> OtherItem.ToolVersion) Then
        Known = True
      End If
      Return (Not Known)
    Catch ex As Exception
      ' Any exception is traced and reported as a mismatch.
      Trace.WriteLine(ex.ToString)
      Return False
    End Try
  End Function

#End Region

End Class
End Namespace
