Option Compare Binary
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Threading
Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports StatusMonitor.StateManager

'''-------------------------------------------------------------------------------------------------
''' <summary>   Manages connecting to the remote fire panel and getting information </summary>
'''
''' <remarks>   10/16/2020 </remarks>
'''-------------------------------------------------------------------------------------------------
Friend Class FirePanelManager : Implements IDisposable

#Region "Fields"

    Private Const LOCAL_TEST_METHOD As TestMethods = TestMethods.FirePanel
    Private Const STOP_TICKS As Integer = 5

    Private m_Active As Boolean = False
    Private m_Disposed As Boolean = False
    Private m_NewSettings As Boolean = False
    Private m_FreshStartAll As Boolean = False
    Private m_MainLock As Object
    Private m_StopCount As Integer = 0
    Private m_TickCount As Integer = 0

    Private m_LocalIP As String
    Private m_TrackerID As String = ""
    Private m_State As ServerStateManager
    Private m_Timer As Timers.Timer
    Private m_MainSettings As FirePanelSettings
    Private m_TimerSettings As FirePanelSettings
    Private m_TestItems As Dictionary(Of String, FirePanelTest)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new FirePanelManager instance
    ''' </summary>
    ''' <param name="StateObj">Holds the state object to use</param>
    Public Sub New(ByVal StateObj As ServerStateManager)
        Dim Success As Boolean = False

        Try
            Success = True
            Me.m_State = StateObj
            Me.m_MainLock = New Object()
            Me.m_TimerSettings = Nothing
            Me.m_MainSettings = New FirePanelSettings()

            Me.m_LocalIP = System.Net.IPAddress.Any.ToString
            Me.m_TestItems = New Dictionary(Of String, FirePanelTest)

            If Not Me.CreateTimer() Then Success = False

        Catch ex As Exception
            Success = False
            Trace.WriteLine(ex.ToString)
        Finally
            ' Also reached when CreateTimer returns False because a timer already exists.
            If Not Success Then RaiseLog(Me, New LogEventArgs(LogLevels.Warning, LogStyles.FullStack, "Unexpected errors creating fire panel manager"))
        End Try
    End Sub

#End Region

#Region "Properties"

    ''' <summary>   Gets a value indicating whether the manager active </summary>
    ''' <value> true if active, false if not </value>
    Public ReadOnly Property Active() As Boolean
        Get
            Return Me.m_Active
        End Get
    End Property

    ''' <summary>   Gets the local I/P address to attach to </summary>
    ''' <value> a string containing the local I/P address we use </value>
    Public ReadOnly Property LocalIP() As String
        Get
            Return Me.m_LocalIP
        End Get
    End Property

#End Region

#Region "IDisposable Support"

    ''' <summary>   Dispose(Boolean) called on dispose to clean up object </summary>
    ''' <param name="disposing">    true if disposing </param>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not Me.m_Disposed Then
                Me.m_Disposed = True
                If disposing Then
                    ' m_Disposed is set before the lock, so a tick already in progress exits
                    ' its loops early. The timer is destroyed first so no new tick starts
                    ' while the items are disposed.
                    SyncLock Me.m_MainLock
                        Me.DestroyTimer()
                        Me.StopManager(True)
                    End SyncLock
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>   Dispose called to clean up object manager </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>   Starts or restarts the manager </summary>
    ''' <returns>   true if it succeeds, false if it fails </returns>
    Public Function StartManager() As Boolean
        SyncLock Me.m_MainLock
            Return Me.StartManager(Me.m_LocalIP, Me.m_MainSettings)
        End SyncLock
    End Function

    ''' <summary>   Starts or restarts the manager using the specified I/P address </summary>
    ''' <param name="IPAddr">   the local ip address to use when connecting </param>
    ''' <returns>   true if it succeeds, false if it fails </returns>
    Public Function StartManager(ByVal IPAddr As String) As Boolean
        SyncLock Me.m_MainLock
            Return Me.StartManager(IPAddr, Me.m_MainSettings)
        End SyncLock
    End Function

    ''' <summary>   Starts or restarts the manager using the specified settings </summary>
    ''' <returns>   true if it succeeds, false if it fails </returns>
    Public Function StartManager(ByVal FireValues As FirePanelSettings) As Boolean
        SyncLock Me.m_MainLock
            Return Me.StartManager(Me.m_LocalIP, FireValues)
        End SyncLock
    End Function

    ''' <summary>   Starts or restarts the manager using the specified I/P address and settings </summary>
    ''' <returns>   true if it succeeds, false if it fails </returns>
    Public Function StartManager(ByVal IPAddr As String, ByVal FireValues As FirePanelSettings) As Boolean
        Dim Success As Boolean = False
        Dim DoReset As Boolean = False
        Dim OldAddress As String

        SyncLock Me.m_MainLock
            Success = True
            If FireValues Is Nothing Then
                Success = False
                ' Returns False without touching the timer or the active flag. Leaving the
                ' SyncLock releases the lock.
                Exit Function
            End If

            Try
                OldAddress = Me.m_LocalIP
                ' A blank address falls back to IPAddress.Any, which is 0.0.0.0.
                If String.IsNullOrWhiteSpace(IPAddr) Then IPAddr = Net.IPAddress.Any.ToString
                Me.m_LocalIP = IPAddr

                ' Values are copied into the existing settings object, so the reference stays
                ' the same. m_NewSettings tells the timer to take a new copy.
                If Not Me.m_MainSettings.Equals(FireValues) Then
                    If Me.m_MainSettings.CopyProperties(FireValues) Then
                        Me.m_NewSettings = True 'reconfig it ?
                    Else
                        Success = False
                    End If
                End If

                ' A restart happens only when the manager was inactive or the local address
                ' changed, and it closes every connection. A settings-only change on a running
                ' manager is picked up by the timer through m_NewSettings.
                If Success AndAlso (Not Me.m_Active Or (IPAddr <> OldAddress)) Then
                    DoReset = True
                    Me.StopManager()
                End If

            Catch ex As Exception
                Success = False
                Trace.WriteLine(ex.ToString)
            Finally
                If Success Then
                    Me.m_Active = True
                Else
                    ' On failure the timer is still enabled, but without a fresh start.
                    ' Because the manager is inactive, it then posts Fail results at
                    ' STOP_TICKS and stops itself.
                    Me.StopManager()
                    DoReset = False
                End If
                Me.ResetTimer(True, DoReset)
            End Try
        End SyncLock

        Return Success
    End Function

    ''' <summary>   Stops the manager and clears connections if active </summary>
    Public Sub StopManager()
        Me.StopManager(False)
    End Sub

    ''' <summary>   Stops the manager and clears connections if active </summary>
    ''' <param name="ForDispose">   true if we are shutting down for object dispose </param>
    Public Sub StopManager(ByVal ForDispose As Boolean)
        Dim TmpItem As FirePanelTest
        Dim TestEnum As Dictionary(Of String, FirePanelTest).Enumerator

        'set to this thread to avoid possible dead lock here
        SyncLock Me.m_MainLock
            Try
                Me.m_Active = False
                TestEnum = Me.m_TestItems.GetEnumerator
                Do While TestEnum.MoveNext
                    Try
                        TmpItem = TestEnum.Current.Value
                        If ForDispose Then
                            TmpItem.Dispose()
                        Else
                            TmpItem.CloseConnection()
                        End If
                    Catch ex As Exception
                        Trace.WriteLine(ex.ToString)
                    End Try
                Loop
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                If ForDispose Then
                    ' Items are discarded only on dispose. A normal stop just closes
                    ' connections and keeps the items for a restart.
                    Me.m_TestItems.Clear()
                End If
            End Try
        End SyncLock
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>   Creates a timer for status updates </summary>
    ''' <returns>   true if it succeeds, false if it fails </returns>
    Private Function CreateTimer() As Boolean
        Dim Success As Boolean = True

        Try
            SyncLock Me.m_MainLock
                If Me.m_Timer IsNot Nothing Then
                    Success = False
                Else
                    Me.m_Timer = New Timers.Timer()
                    Me.m_Timer.AutoReset = True
                    ' 1000 ms is the tick. STOP_TICKS is counted in these ticks.
                    Me.m_Timer.Interval = 1000
                    AddHandler Me.m_Timer.Elapsed, AddressOf HandleTimerEvent

                    '*****************************************************************************
                    'Add any watch events here for runtime options
                    AddHandler Me.m_State.PausedStateChanged, AddressOf HandlePausedStateChanged
                    ' These subscriptions live as long as the timer. DestroyTimer removes
                    ' them, so a disposed manager no longer receives m_State events.
                    AddHandler Me.m_State.TestItemNowRequested, AddressOf HandleTestItemNowRequested
                    AddHandler Me.m_State.FirePanelItemsChanged, AddressOf HandleFirePanelItemsChanged
                    '*****************************************************************************
                End If
            End SyncLock
            Return Success

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>   Destroys the timer if active </summary>
    Private Sub DestroyTimer()
        Try
            SyncLock Me.m_MainLock
                If Me.m_Timer IsNot Nothing Then
                    Me.m_Timer.Enabled = False

                    '*****************************************************************************
                    'Remove any watch events here for runtime options
                    RemoveHandler Me.m_State.FirePanelItemsChanged, AddressOf HandleFirePanelItemsChanged
                    RemoveHandler Me.m_State.TestItemNowRequested, AddressOf HandleTestItemNowRequested
                    RemoveHandler Me.m_State.PausedStateChanged, AddressOf HandlePausedStateChanged
                    '*****************************************************************************

                    RemoveHandler Me.m_Timer.Elapsed, AddressOf HandleTimerEvent
                    Me.m_Timer.Dispose()
                    Me.m_Timer = Nothing
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>  Call this to update when there are changes in the items </summary>
    ''' <param name="sender">   Identifies the sender of the event </param>
    ''' <param name="e">        Provides information about the event </param>
    Private Sub HandleFirePanelItemsChanged(ByVal sender As Object, ByVal e As ItemsChangedEventArgs)
        Try
            Me.ResetTimer(True, e.FreshStartAll)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>   Event handler. Called by m_State for paused state changed events. </summary>
    ''' <param name="sender">   Identifies the sender of the event </param>
    ''' <param name="e">        Provides information about the event </param>
    Private Sub HandlePausedStateChanged(ByVal sender As Object, ByVal e As PausedEventArgs)
        Try
            ' Pausing does not stop the timer directly. Resuming re-spreads all items so they
            ' do not all fire at once.
            If Not e.Paused Then Me.ResetTimer(True, True)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>   Event handler. Called by m_State for test item now requested events. </summary>
    ''' <param name="sender">   Identifies the sender of the event </param>
    ''' <param name="e">        Provides information about the item requested </param>
    Private Sub HandleTestItemNowRequested(ByVal sender As Object, ByVal e As TestItemEventArgs)
        Dim Item As FirePanelTest = Nothing

        Try
            ' Unknown IDs are ignored. A known item is tested on the next pass regardless of
            ' its interval.
            If Me.m_TestItems.TryGetValue(e.ItemID, Item) Then
                Item.TestNow = True
                Me.ResetTimer(True)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>   Method called for timer events </summary>
    ''' <param name="source">   Event source. </param>
    ''' <param name="e">        Elapsed event information. </param>
    '''-------------------------------------------------------------------------------------------------
    Private Sub HandleTimerEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        If Me.m_Disposed Then Exit Sub

        Try
            ' Elapsed runs on pool threads and can overlap when a pass takes longer than the
            ' 1000 ms tick. Only the caller that raises the count from 0 to 1 does the work.
            ' The Finally decrement always runs, so the count returns to zero for the next
            ' tick.
            If Interlocked.Increment(Me.m_TickCount) = 1 Then
                ' m_TimerSettings is Nothing until the first tick, so the first pass always
                ' takes a copy.
                If Me.m_NewSettings Or Me.m_TimerSettings Is Nothing Then
                    SyncLock Me.m_MainLock
                        Me.m_NewSettings = False
                        ' A changed SendInterval invalidates the current spacing, so every
                        ' item is spread again on this tick.
                        If Me.m_TimerSettings IsNot Nothing AndAlso Me.m_TimerSettings.SendInterval <> Me.m_MainSettings.SendInterval Then
                            Me.m_FreshStartAll = True
                        End If
                        ' The timer works from its own copy. StartManager can rewrite
                        ' m_MainSettings under the lock while a pass is running.
                        Me.m_TimerSettings = Me.m_MainSettings.Clone 'Note if we need to call poll order changed then do that here and reset tick count too, but this routine sets it here for us. 
                    End SyncLock
                End If

                '************************************************************
                'Set this to the correct method for this manager
                'This logic is to count the number of ticks we have gone
                'through where we show nothing active to kill the timer
                If Me.m_Active AndAlso Me.m_TestItems.Count > 0 AndAlso Not Me.m_State.Paused Then
                    ' The stop count counts consecutive idle ticks: inactive, no items, or
                    ' paused. Any busy tick resets it to zero.
                    Interlocked.Exchange(Me.m_StopCount, 0)
                Else
                    Interlocked.Increment(Me.m_StopCount)
                End If
                '************************************************************

                Me.SynchTestList()
                SyncLock Me.m_MainLock
                    If Me.m_FreshStartAll Then Me.PrepareForFreshStart()
                    Me.ProcessTestItems()
                End SyncLock

                '************************************************************
                'Insert common code here to stop the timer if number of
                'stop events is more than our threshold
                'Set this to the correct method for this manager
                If Me.m_StopCount >= STOP_TICKS Then
                    SyncLock Me.m_MainLock
                        ' Checked again under the lock because ResetTimer on another thread
                        ' may have zeroed the count since the first check.
                        If Me.m_StopCount >= STOP_TICKS Then
                            If Not Me.m_Active OrElse Me.m_TestItems.Count = 0 OrElse Me.m_State.Paused Then
                                ' This disables the timer after STOP_TICKS idle ticks, about 5
                                ' seconds. It runs again only after StartManager, an item
                                ' change, an unpause or a test-now request.
                                Me.ResetTimer(False)
                            End If
                        End If
                    End SyncLock
                End If
                '************************************************************
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Interlocked.Decrement(Me.m_TickCount)
        End Try
    End Sub

    ''' <summary>   Sets the enabled state of the timer handler </summary>
    ''' <param name="Enabled">  true if enabled, false if not </param>
    Private Sub ResetTimer(ByVal Enabled As Boolean)
        Me.ResetTimer(Enabled, False)
    End Sub

    ''' <summary>   Sets the enabled state of the timer handler </summary>
    ''' <param name="Enabled">  true if enabled, false if not </param>
    Private Sub ResetTimer(ByVal Enabled As Boolean, ByVal FreshStartAll As Boolean)
        Try
            SyncLock Me.m_MainLock
                ' Once disposed, the timer is never re-enabled here, even if events from
                ' m_State still arrive.
                If Me.m_Disposed Then Exit Sub
                ' Every reset gives the timer a new run of STOP_TICKS idle ticks before it
                ' shuts itself off.
                Interlocked.Exchange(Me.m_StopCount, 0)
                If Enabled Then
                    If FreshStartAll Then Me.m_FreshStartAll = True
                End If
                If Me.m_Timer IsNot Nothing Then Me.m_Timer.Enabled = Enabled
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>   Call this to prepare the timer for a fresh start on all active items </summary>
    Private Sub PrepareForFreshStart()
        Me.PrepareForFreshStart(Nothing)
    End Sub

    ''' <summary>   Call this to prepare the timer for a fresh start on all active items or a set of specified items </summary>
    ''' <param name="SpecificItems">    (Optional) The specific items to act on </param>
    Private Sub PrepareForFreshStart(ByVal SpecificItems As HashSet(Of String))
        Dim ItemID As String
        Dim Index As Integer
        Dim TestCount As Integer
        Dim Interval As Integer
        Dim ItemCount As Integer = 0
        Dim FullShot As Boolean
        Dim ItemList As Dictionary(Of String, FirePanelTest).Enumerator
        Dim PingItem As FirePanelTest
        Dim SecondsOut As Integer
        Dim ReqDate As DateTime
        Dim Process As Boolean

        Try
            ItemCount = 0
            FullShot = Me.m_FreshStartAll
            TestCount = Me.m_TestItems.Count
            If TestCount > 0 And Not Me.m_Disposed Then
                SecondsOut = Me.m_TimerSettings.SendInterval
                ' Same 10-second default as ProcessTestItems, so spacing and due checks agree.
                If SecondsOut <= 0 Then SecondsOut = 10
                ' Spreads the tests across one send interval. For example, 60 seconds and 4
                ' items gives 15000 ms between item start times. Math.Max keeps it at least 1
                ' ms when there are more items than milliseconds, such as 10 seconds and 20000
                ' items.
                Interval = (SecondsOut * 1000) \ TestCount
                Interval = Math.Max(Interval, 1)

                ReqDate = DateTime.UtcNow
                ' Backdating by a full interval makes slot 0 due on the next pass. Slot 1
                ' comes due one Interval later, and so on.
                ReqDate = ReqDate.AddSeconds(-SecondsOut)

                ItemList = Me.m_TestItems.GetEnumerator
                Do While ItemList.MoveNext And Not Me.m_Disposed
                    Try
                        Process = True
                        ItemID = ItemList.Current.Key
                        PingItem = ItemList.Current.Value

                        ' A partial fresh start touches only the listed IDs. A Nothing or
                        ' empty set means every item.
                        If Not FullShot AndAlso SpecificItems IsNot Nothing AndAlso SpecificItems.Count > 0 AndAlso Not SpecificItems.Contains(ItemID) Then
                            Process = False
                        End If

                        If Process Then
                            PingItem.InitRuntime()
                            PingItem.LastSend = ReqDate.AddMilliseconds(Index * Interval)
                            ItemCount += 1
                        End If
                    Catch ex As Exception
                        Trace.WriteLine(ex.ToString)
                    Finally
                        ' The index advances in Finally even for skipped or failing items.
                        ' Each item therefore keeps its slot by dictionary order, not by how
                        ' many items were processed.
                        Index += 1
                    End Try
                Loop
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' The flag is cleared only after a full fresh start, or after a partial one that
            ' covered every item. If a pass throws partway through, the flag stays set and the
            ' next tick tries again.
            If FullShot Or (TestCount > 0 And TestCount = ItemCount) Then
                SyncLock Me.m_MainLock
                    Me.m_FreshStartAll = False
                End SyncLock
            End If
        End Try
    End Sub

    Private Sub ProcessTestItems()
        Dim ItemID As String
        Dim SendSeconds As Long
        Dim StopValue As Integer
        Dim SendInterval As Integer
        Dim Timeout As Integer
        Dim ItemList As Dictionary(Of String, FirePanelTest).Enumerator
        Dim PingItem As FirePanelTest
        Dim BaseResult As BaseTestResult
        Dim SendChanges As Boolean

        Try
            If Me.m_TestItems.Count <= 0 Then Exit Sub

            SendInterval = Me.m_TimerSettings.SendInterval
            If SendInterval <= 0 Then SendInterval = 10 'send once every 10 seconds on async stuff

            ' DeviceTimeout is in seconds and is passed on in milliseconds. Zero or negative
            ' defaults to 5000 ms.
            Timeout = Me.m_TimerSettings.DeviceTimeout * 1000
            If Timeout <= 0 Then Timeout = 5000 '5 seconds

            ItemList = Me.m_TestItems.GetEnumerator
            Do While ItemList.MoveNext And Not Me.m_Disposed

                Try
                    ' Snapshot taken per item. Another thread may reset the count during the
                    ' pass.
                    StopValue = Me.m_StopCount
                    ItemID = ItemList.Current.Key
                    PingItem = ItemList.Current.Value

                    '**********************************************************
                    If Me.m_State.Paused Then
                        'If the server is on an idle state, then shut down all trackers
                        PingItem.InitRuntime()
                        PingItem.CloseConnection()
                        '**********************************************************
                    ElseIf Me.m_Active = False Then
                        ' While inactive, Fail is recorded only on the tick where the stop
                        ' count reaches STOP_TICKS. The count is incremented before this pass,
                        ' and the timer is disabled right after it, so the failures are posted
                        ' once.
                        If StopValue >= STOP_TICKS Then
                            PingItem.InitRuntime()
                            BaseResult = New BaseTestResult(ItemID, LOCAL_TEST_METHOD, TestResults.Fail, True)
                            If Me.m_State.AddTestResult(BaseResult) Then SendChanges = True
                        End If
                        '**********************************************************
                    Else
                        If PingItem.ActiveTask IsNot Nothing AndAlso PingItem.ActiveTask.IsCompleted Then
                            Try
                                ' A result is taken only from a task that ran to completion
                                ' and is still valid. Faulted or canceled tasks yield no
                                ' result. The Finally still disposes and clears them, so the
                                ' item can start again when it is next due.
                                If PingItem.TestIsValid And PingItem.ActiveTask.Status = TaskStatus.RanToCompletion Then
                                    PingItem.InitRuntime()
                                    BaseResult = PingItem.ActiveTask.Result
                                    ' A completed test that returns no result counts as Fail.
                                    If BaseResult Is Nothing Then _
                                        BaseResult = New BaseTestResult(ItemID, LOCAL_TEST_METHOD, TestResults.Fail)

                                    ' StopManager or Dispose may have run while the task was
                                    ' in flight. A late result is then dropped.
                                    If Me.m_Active And Not Me.m_Disposed AndAlso Me.m_State.AddTestResult(BaseResult, True) Then SendChanges = True
                                End If
                            Catch ex As Exception
                            Finally
                                PingItem.ActiveTask.Dispose()
                                PingItem.ActiveTask = Nothing
                            End Try
                        End If

                        Try
                            ' Math.Abs means a LastSend an interval or more in the future also
                            ' counts as due. If the difference cannot be computed, the item is
                            ' treated as due.
                            SendSeconds = Math.Abs(DateAndTime.DateDiff(DateInterval.Second, PingItem.LastSend, Date.UtcNow))
                        Catch ex As Exception
                            SendSeconds = SendInterval
                        End Try

                        ' At most one test is in flight per item. TestNow bypasses the
                        ' interval but still waits for a running task.
                        If (SendSeconds >= SendInterval Or PingItem.TestNow) And PingItem.ActiveTask Is Nothing Then
                            ' A test that cannot start is recorded as an immediate Fail
                            ' instead of waiting for a timeout.
                            If Me.m_Active And Not Me.m_Disposed AndAlso Not PingItem.StartNewTest(Me.m_LocalIP, Timeout) Then
                                PingItem.InitRuntime()
                                BaseResult = New BaseTestResult(ItemID, LOCAL_TEST_METHOD, TestResults.Fail)
                                If Me.m_State.AddTestResult(BaseResult, True) Then SendChanges = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                End Try
            Loop

            ' A single notification covers every result added in this pass.
            If SendChanges And Not Me.m_Disposed Then
                Me.m_State.NotifyForTestResults()
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>   Call this to get the list of items to process. </summary>
    ''' <returns>   true if it succeeds, false if it fails </returns>
    Private Function SynchTestList() As Boolean
        Dim PingItem As FirePanelTest
        Dim CurrentKey As String
        Dim ItemID As String
        Dim Remote As String
        Dim Port As Integer
        Dim NewID As String
        Dim Success As Boolean = True
        Dim ItemList As Dictionary(Of String, NetworkItem)
        Dim ItemEnum As Dictionary(Of String, NetworkItem).Enumerator
        Dim KeyList As Dictionary(Of String, FirePanelTest).Enumerator
        Dim MyItem As KeyValuePair(Of String, FirePanelTest)
        Dim RemoveList As List(Of String)
        Dim NewItems As HashSet(Of String)

        Try
            NewID = Me.m_State.FirePanelID
            ' The item list is rebuilt only when FirePanelID differs from the last one
            ' applied. Otherwise this returns immediately.
            If StrComp(Me.m_TrackerID, NewID) = 0 OrElse Me.m_Disposed Then Return Success

            ItemList = Me.m_State.GetFirePanelItems
            NewItems = New HashSet(Of String)
            If Me.m_Disposed Then Return Success

            ' The item list is changed under the lock, so StartManager, StopManager and Dispose never
            ' meet it half changed. The state manager's calls above stay outside the lock: it raises
            ' events that take this lock while it holds its own.
            SyncLock Me.m_MainLock
                Try
                    'this clears out old ones when changing between tracker groups
                    If Me.m_TestItems.Count > 0 Then
                        ' Keys are gathered first and removed afterward, because the dictionary
                        ' cannot change while it is being enumerated.
                        RemoveList = New List(Of String)
                        KeyList = Me.m_TestItems.GetEnumerator
                        Do While KeyList.MoveNext And Not Me.m_Disposed
                            MyItem = KeyList.Current
                            CurrentKey = MyItem.Key
                            If Not ItemList.ContainsKey(CurrentKey) Then
                                RemoveList.Add(CurrentKey)
                            End If
                        Loop
                        For Each CurrentKey In RemoveList
                            Try
                                PingItem = Nothing
                                If Me.m_TestItems.TryGetValue(CurrentKey, PingItem) Then
                                    Me.m_TestItems.Remove(CurrentKey)
                                    If PingItem IsNot Nothing Then PingItem.Dispose()
                                End If
                            Catch ex As Exception
                                Success = False
                                Trace.WriteLine(ex.ToString)
                            End Try
                        Next
                    End If

                    If ItemList.Count > 0 Then
                        ItemEnum = ItemList.GetEnumerator
                        Do While ItemEnum.MoveNext And Not Me.m_Disposed
                            Try
                                With ItemEnum.Current.Value
                                    ItemID = .ItemID
                                    Remote = .IPAddr
                                    Port = .Port
                                End With

                                PingItem = Nothing
                                ' Entries with a blank ID are skipped and never get a test.
                                If Not String.IsNullOrWhiteSpace(ItemID) Then
                                    If Me.m_TestItems.TryGetValue(ItemID, PingItem) Then
                                        ' An existing item whose remote changed is retargeted in
                                        ' place. It is not replaced, so its dictionary entry stays
                                        ' the same.
                                        If Not PingItem.Client.RemoteMatches(Remote, Port) Then
                                            PingItem.Client.SetConnectValues(Remote, Port, Me.m_LocalIP)
                                            PingItem.InitRuntime() 'close current connection and reset runtime flags
                                        End If
                                    Else
                                        PingItem = New FirePanelTest(ItemID, Remote, Port, Me.m_LocalIP)
                                        Me.m_TestItems.Add(ItemID, PingItem)
                                        NewItems.Add(ItemID)
                                    End If
                                End If
                            Catch ex As Exception
                                Success = False
                                Trace.WriteLine(ex.ToString)
                            End Try
                        Loop
                    End If
                Catch ex As Exception
                    Success = False
                    Trace.WriteLine(ex.ToString)
                Finally
                    ' The ID is saved only if every step succeeded. Any failure makes the next
                    ' tick sync again.
                    If Success Then Me.m_TrackerID = NewID 'save current master group
                    ' This runs even after a failure, so items that were added still get staggered
                    ' start times.
                    If NewItems.Count > 0 Then Me.PrepareForFreshStart(NewItems)
                End Try
            End SyncLock

        Catch ex As Exception
            Success = False
            Trace.WriteLine(ex.ToString)
        End Try

        Return Success
    End Function

#End Region

End Class
