' ServerState keeps one counter per test state and derives a single MainState from those counters
' by a fixed priority. It also carries network, relay, remote and file-read status. Callers change
' the counters either one item at a time with ChangeStateCount or all at once with
' UpdateStateCounts. They then call ChangeMainState, which recomputes MainState and reports
' whether it moved. Both counter methods raise UnknownCountToZero when the Unknown counter drops
' to zero. Clone gives a copy whose NetInfo is a separate object. StateResult wraps a ServerState
' together with a success flag and a request ID.
Imports System.ComponentModel
Imports MonitorContracts

Namespace DataItems
    ''' <summary>
    ''' Inherits EventArgs, so a state snapshot can be raised directly as an event argument.
    ''' </summary>
    Public Class ServerState
        Inherits EventArgs
        Implements ICloneable

        'exposed data

        Public Property MainState As Enums.TestStates = Enums.TestStates.Unknown
        Public Property Paused As Boolean = False
        ''' <summary>
        ''' The counter methods never change this value, yet ChangeMainState compares NormalCount
        ''' against it and treats zero as a special case, so callers must keep it current.
        ''' </summary>
        Public Property TotalItems As Integer = 0

        Public Property UnknownCount As Integer = 0
        Public Property NormalCount As Integer = 0
        Public Property WarningCount As Integer = 0
        Public Property FailureCount As Integer = 0
        Public Property DisabledCount As Integer = 0
        Public Property AlarmCount As Integer = 0

        Public Property NumFireTests As Integer = 0
        ''' <summary>
        ''' Read through IsFileErrorState, and only affects MainState when TotalItems is 0.
        ''' </summary>
        Public Property FileResult As Enums.ReadResults = Enums.ReadResults.Success

        'network states
        Public Property UDPPort As Integer = CTRL_DEF_UDP_PORT
        Public Property UDPState As Enums.PortStates = Enums.PortStates.None
        Public Property HBPort As Integer = 4099
        Public Property HBState As Enums.PortStates = Enums.PortStates.None

        'relay states
        Public Property RelayState() As Boolean = False
        Public Property RelayManual As Boolean = False
        Public Property RelayMustReset As Boolean = False

        'remote states
        Public Property RemoteState As Enums.PortStates = Enums.PortStates.None
        Public Property RemotePort As Integer = 0
        Public Property RemoteConnects As Integer = 0

        'network info
        Public Property NetInfo As New Settings.NetInterface

        'events
        Public Event UnknownCountToZero(ByVal sender As Object, ByVal e As EventArgs)

        'support

        Public ReadOnly Property ShowAlarmCount As Boolean
            Get
                ' True when either count is positive; for example, NumFireTests 1 with AlarmCount
                ' 0 gives True.
                If (Me.NumFireTests > 0) Or (Me.AlarmCount > 0) Then Return True
                Return False
            End Get
        End Property

        Public ReadOnly Property IsFileErrorState As Boolean
            Get
                If Support.FileValidation.IsFileErrorState(Me.FileResult) Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The interface member forwards to the typed Clone, so both paths return the same kind of
        ''' copy.
        ''' </summary>
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        Public Function Clone() As ServerState
            ' MemberwiseClone copies every field, including the event's handler list, so handlers
            ' attached to the original also run on the copy. NetInfo would be shared, so it is
            ' replaced by its own clone.
            Dim copy As ServerState = CType(Me.MemberwiseClone, ServerState)
            'child ref objects
            If (Me.NetInfo IsNot Nothing) Then
                copy.NetInfo = Me.NetInfo.Clone
            End If
            Return copy
        End Function

        ''' <summary>
        ''' Returns True only when the recomputed MainState differs from the value it had on entry.
        ''' </summary>
        Public Function ChangeMainState() As Boolean
            Dim rval As Boolean = False
            Dim oldstate As Enums.TestStates = Me.MainState
            Try
                'check for system conditions
                If Me.TotalItems = 0 Then
                    'special state
                    If Me.IsFileErrorState Then
                        Me.MainState = Enums.TestStates.Failure
                    Else
                        Me.MainState = Enums.TestStates.Unknown
                    End If
                Else
                    'main state determined by priority
                    If Me.AlarmCount > 0 Then
                        Me.MainState = Enums.TestStates.Alarm
                    ElseIf Me.FailureCount > 0 Then
                        Me.MainState = Enums.TestStates.Failure
                    ElseIf Me.WarningCount > 0 Then
                        Me.MainState = Enums.TestStates.Warning
                    ElseIf Me.DisabledCount > 0 Then
                        Me.MainState = Enums.TestStates.Disabled
                    ElseIf Me.UnknownCount > 0 Then
                        Me.MainState = Enums.TestStates.Unknown
                    ElseIf Me.NormalCount = Me.TotalItems Then
                        Me.MainState = Enums.TestStates.Normal
                    Else
                        Me.MainState = Enums.TestStates.Unknown
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' The comparison sits in Finally, so the change flag is still set correctly when
                ' an exception stops the evaluation partway.
                If (oldstate <> Me.MainState) Then rval = True
            End Try
            Return rval
        End Function

        ''' <summary>
        ''' Moves one item from OldState to NewState. For example, Unknown 3 and Normal 0 with
        ''' (Unknown, Normal) gives Unknown 2 and Normal 1, and the call returns True. Equal states
        ''' change nothing and return True.
        ''' </summary>
        Public Function ChangeStateCount(ByVal OldState As Enums.TestStates, ByVal NewState As Enums.TestStates) As Boolean
            Dim rval As Boolean = True
            Dim FireUnknownCountToZero As Boolean = False
            Try
                If (OldState <> NewState) Then
                    Dim newcount As Integer
                    Dim jsonvals As Integer
                    ' An old state that is negative or not defined skips the decrement, so only
                    ' the new state is counted.
                    If (OldState >= 0) AndAlso ([Enum].IsDefined(GetType(Enums.TestStates), OldState)) Then
                        jsonvals = Me.GetStateCount(OldState)
                        ' A counter already at 0 is not lowered; the call returns False but still
                        ' goes on to increment the new state.
                        If (jsonvals <= 0) Then
                            rval = False
                        Else
                            newcount = CInt((jsonvals - 1))
                            If (Me.SetStateCount(OldState, newcount) = False) Then
                                rval = False
                            Else
                                If (OldState = Enums.TestStates.Unknown) AndAlso (newcount = 0) Then
                                    FireUnknownCountToZero = True
                                End If
                            End If
                        End If
                    End If
                    If (NewState >= 0) AndAlso ([Enum].IsDefined(GetType(Enums.TestStates), NewState)) Then
                        jsonvals = Me.GetStateCount(NewState)
                        ' Incrementing a counter at Integer.MaxValue would overflow, so it is left
                        ' unchanged and the call reports False.
                        If (jsonvals >= Integer.MaxValue) Then
                            rval = False
                        Else
                            newcount = CInt((jsonvals + 1))
                            If (Me.SetStateCount(NewState, newcount) = False) Then
                                rval = False
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                rval = False
                Trace.WriteLine(ex.ToString)
            Finally
                If (FireUnknownCountToZero = True) Then
                    RaiseEvent UnknownCountToZero(Me, New EventArgs)
                End If
            End Try
            Return rval
        End Function

        ''' <summary>
        ''' Any value outside the six listed states returns 0.
        ''' </summary>
        Public Function GetStateCount(ByVal StateVal As Enums.TestStates) As Integer
            Dim rval As Integer = 0
            Select Case StateVal
                Case Enums.TestStates.Unknown
                    rval = Me.UnknownCount
                Case Enums.TestStates.Normal
                    rval = Me.NormalCount
                Case Enums.TestStates.Warning
                    rval = Me.WarningCount
                Case Enums.TestStates.Failure
                    rval = Me.FailureCount
                Case Enums.TestStates.Disabled
                    rval = Me.DisabledCount
                Case Enums.TestStates.Alarm
                    rval = Me.AlarmCount
            End Select
            Return rval
        End Function

        ''' <summary>
        ''' Only the six counters are cleared; TotalItems, MainState and NumFireTests are untouched,
        ''' and no event is raised.
        ''' </summary>
        Public Sub ResetStateCounts()
            Me.UnknownCount = 0
            Me.NormalCount = 0
            Me.WarningCount = 0
            Me.FailureCount = 0
            Me.DisabledCount = 0
            Me.AlarmCount = 0
        End Sub

        ''' <summary>
        ''' Rejects negative counts and unlisted states by returning False, and in both cases no
        ''' counter changes.
        ''' </summary>
        Private Function SetStateCount(ByVal StateVal As Enums.TestStates, ByVal count As Integer) As Boolean
            Dim rval As Boolean = False
            If (count >= 0) Then
                rval = True
                Select Case StateVal
                    Case Enums.TestStates.Unknown
                        Me.UnknownCount = count
                    Case Enums.TestStates.Normal
                        Me.NormalCount = count
                    Case Enums.TestStates.Warning
                        Me.WarningCount = count
                    Case Enums.TestStates.Failure
                        Me.FailureCount = count
                    Case Enums.TestStates.Disabled
                        Me.DisabledCount = count
                    Case Enums.TestStates.Alarm
                        Me.AlarmCount = count
                    Case Else
                        rval = False
                End Select
            End If
            Return rval
        End Function

        ''' <summary>
        ''' Entry i of the array is the new count for the state whose numeric value is i, and
        ''' indexes that are not defined states are ignored. AnyChanged is True only if at least one
        ''' counter really changed. A negative entry makes the result False, while the remaining
        ''' entries are still applied.
        ''' </summary>
        Public Function UpdateStateCounts(ByVal StateCounts() As Integer, ByRef AnyChanged As Boolean) As Boolean
            Dim rval As Boolean = True
            Dim FireUnknownCountToZero As Boolean = False
            Dim ndx As Integer
            Try
                AnyChanged = False
                FireUnknownCountToZero = False
                If (StateCounts IsNot Nothing) AndAlso (StateCounts.Length > 0) Then
                    Dim bound As Integer = StateCounts.GetUpperBound(0)
                    For ndx = 0 To bound
                        ' Each entry has its own Try, so one failing entry does not stop the rest
                        ' from being applied.
                        Try
                            'valid state
                            If [Enum].IsDefined(GetType(Enums.TestStates), ndx) Then
                                Dim newcount As Integer = StateCounts(ndx)
                                Dim oldcount As Integer = Me.GetStateCount(CType(ndx, Enums.TestStates))
                                If (oldcount <> newcount) Then
                                    'update state count
                                    If (Me.SetStateCount(CType(ndx, Enums.TestStates), newcount) = False) Then
                                        rval = False
                                    Else
                                        'not validated, only one reference
                                        AnyChanged = True
                                        ' Fires only on a drop from a positive count to 0; a
                                        ' counter that was already 0 stays silent.
                                        If (ndx = Enums.TestStates.Unknown) AndAlso ((oldcount > 0) And (newcount = 0)) Then
                                            FireUnknownCountToZero = True
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            rval = False
                            Trace.WriteLine(ex.ToString)
                        End Try
                    Next
                End If
            Catch ex As Exception
                rval = False
                Trace.WriteLine(ex.ToString)
            Finally
                ' The event is raised at most once per call, however many entries changed.
                If (FireUnknownCountToZero = True) Then
                    RaiseEvent UnknownCountToZero(Me, New EventArgs)
                End If
            End Try
            Return rval
        End Function
    End Class

    ''' <summary>
    ''' Shared outcome type: Result starts False, and State holds the related ServerState, if one is
    ''' assigned. TestMultiResult extends it with a list of items.
    ''' </summary>
    Public Class StateResult
        Inherits EventArgs

        'exposed data
        Public Property Result As Boolean = False
        Public Property RequestID As String = ""
        Public Property State As ServerState = Nothing

        'construction
        Sub New()
        End Sub
    End Class
End Namespace
