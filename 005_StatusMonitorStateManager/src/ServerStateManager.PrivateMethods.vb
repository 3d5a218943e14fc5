' Keeps the server's in-memory test items consistent with the lists derived from them and with the
' state tracker, and publishes every change as an event. ValidateState is the full reconciliation
' pass. Under m_Lock it prunes the work queue, the heartbeat and fire panel maps and the fire test
' set of entries whose items no longer qualify, then rebuilds them from every item. It also counts
' statuses and saves items the tracker lacks; unless ListsOnly is set, it refreshes totals, main
' and relay state, ports and network info. AdjustHBItem, AdjustFirePanelItem and AdjustFireTest
' each keep one derived collection in step with a single item. A change to the heartbeat or fire
' panel map yields a fresh lower-case Guid ID and an items-changed event, either at once or
' deferred to the caller through SkipNewID. Most methods trap exceptions, write them to Trace and
' report failure through a Boolean result instead of throwing.
Imports System.Net.NetworkInformation

Imports StatusMonitor.Enums
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.Trackers
Imports StatusMonitor.Support
Imports StatusMonitor.Support.Common

Partial Public Class ServerStateManager
    Implements IDisposable

#Region "Private Fields"

#End Region

#Region "Events"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns False if any step threw or a tracker or state update reported failure, but
    ''' processing carries on past such failures. StateEventRaised and tParams are outputs filled in
    ''' the Finally block, so a failed pass can still publish what it changed.
    ''' </summary>
    Public Function ValidateState(ByVal ListsOnly As Boolean,
                                  ByVal UDPArgs As PortStateEventArgs,
                                  ByVal HBArgs As PortStateEventArgs,
                                  ByRef StateEventRaised As Boolean,
                                  ByRef tParams As TrackParams) As Boolean

        Dim ItemID As String
        Dim Item As TestServer
        Dim Status As TestStates
        Dim Result As TestResults
        Dim ProcessWork As Boolean
        Dim NeedProcess As Boolean
        Dim NeedHeartbeatID As Boolean
        Dim NeedFirePanelID As Boolean
        Dim NeedState As Boolean
        Dim NeedTs As Boolean
        Dim HBMonitoring As Boolean
        Dim NoFallback As Boolean
        Dim LastStateNum As Integer
        Dim StatusCounts() As Integer
        Dim KeyList As List(Of String)

        Dim AddToWork As LinkedListNode(Of String)

        Dim InWork As HashSet(Of String)
        Dim FoundIDs As HashSet(Of String)
        Dim AddedItems As List(Of TestServer)
        Dim ItemsList As Dictionary(Of String, TestServer).Enumerator
        Dim NetItemList As Dictionary(Of String, NetworkItem).Enumerator

        Dim thisLock As Object

        Try
            ' The result starts True and is only ever cleared, so one failure anywhere in the pass
            ' is enough to report False.
            ValidateState = True

            ' Outputs are reset first so a caller never sees values left over from a previous call
            ' if the lock cannot be entered.
            tParams = Nothing
            StateEventRaised = False

            thisLock = m_Lock

            SyncLock thisLock

                Try
                    InWork = New HashSet(Of String)
                    FoundIDs = New HashSet(Of String)

                    ' ReDim takes an upper bound, so a highest TestStates value of 4 gives five
                    ' slots indexed 0 to 4, one per status value.
                    LastStateNum = DirectCast([Enum].GetValues(GetType(TestStates)), Integer()).Max
                    ReDim StatusCounts(LastStateNum)

                    ' Both heartbeat settings are read once so every UseStandardTest call in this
                    ' pass, in the pruning loop and in the rebuild loop, sees the same values.
                    HBMonitoring = m_Settings.Heartbeat.EnableHB
                    NoFallback = m_Settings.Heartbeat.PingFallback

                    If m_WorkList.Count > 0 Then

                        AddToWork = m_WorkList.First

                        Do Until AddToWork Is Nothing

                            'get next id
                            ProcessWork = False
                            ' The next node is captured before any Remove, because a removed node
                            ' is detached and its Next would be Nothing, which would end the walk
                            ' early.
                            Dim NextWork As LinkedListNode(Of String) = AddToWork.Next
                            ItemID = AddToWork.Value

                            If Not String.IsNullOrWhiteSpace(ItemID) AndAlso
                               m_Items.ContainsKey(ItemID) AndAlso
                               m_Items(ItemID).UseStandardTest(HBMonitoring, NoFallback) Then

                                ' InWork also catches duplicates: a second node with an ID already
                                ' seen is removed, so only the front-most occurrence of each ID
                                ' survives.
                                If Not InWork.Contains(ItemID) Then ProcessWork = True

                            End If

                            If ProcessWork Then
                                InWork.Add(ItemID)
                            Else
                                ' Dropped nodes are those with blank IDs, IDs no longer in
                                ' m_Items, items for which UseStandardTest is now False, and
                                ' repeated IDs.
                                m_WorkList.Remove(AddToWork)
                            End If

                            AddToWork = NextWork

                        Loop

                    End If

                    ' Keys to drop are collected into KeyList and removed after enumeration ends,
                    ' because a Dictionary cannot be modified while its enumerator is in use.
                    If m_HBItems.Count > 0 Then

                        KeyList = New List(Of String)
                        NetItemList = m_HBItems.GetEnumerator

                        Do While NetItemList.MoveNext

                            ProcessWork = False
                            ItemID = NetItemList.Current.Key

                            If Not String.IsNullOrWhiteSpace(ItemID) AndAlso
                               m_Items.ContainsKey(ItemID) AndAlso
                               m_Items(ItemID).TestAllowed AndAlso
                               m_Items(ItemID).IsHeartbeatTest Then

                                ProcessWork = True

                            End If

                            If Not ProcessWork Then KeyList.Add(ItemID)

                        Loop

                        For Each ItemID In KeyList
                            ' Any actual removal forces a new heartbeat ID, which is issued once
                            ' in the Finally block rather than per key.
                            If m_HBItems.Remove(ItemID) Then NeedHeartbeatID = True
                        Next

                    End If

                    If m_FireItems.Count > 0 Then

                        KeyList = New List(Of String)
                        NetItemList = m_FireItems.GetEnumerator

                        Do While NetItemList.MoveNext

                            ProcessWork = False
                            ItemID = NetItemList.Current.Key

                            If Not String.IsNullOrWhiteSpace(ItemID) AndAlso
                               m_Items.ContainsKey(ItemID) AndAlso
                               m_Items(ItemID).TestAllowed AndAlso
                               m_Items(ItemID).IsFirePanelTest Then

                                ProcessWork = True

                            End If

                            If Not ProcessWork Then KeyList.Add(ItemID)

                        Loop

                        For Each ItemID In KeyList
                            If m_FireItems.Remove(ItemID) Then NeedFirePanelID = True
                        Next

                    End If

                    If m_FireTests.Count > 0 Then

                        ' A snapshot is iterated because AdjustFireTest removes IDs from
                        ' m_FireTests inside this loop.
                        KeyList = m_FireTests.ToList

                        For Each ItemID In KeyList

                            ProcessWork = False

                            If m_Items.ContainsKey(ItemID) AndAlso
                               m_Items(ItemID).IsFirePanelTest Then

                                ProcessWork = True

                            End If

                            If Not ProcessWork Then
                                ' Passing False removes the ID and refreshes NumFireTests. A True
                                ' result means the server state changed and must be republished.
                                If AdjustFireTest(ItemID, False) Then NeedState = True
                            End If

                        Next

                    End If

                    ' Second pass over every item: counts statuses, re-adds qualifying items to
                    ' the heartbeat and fire panel maps and the fire test set, queues
                    ' standard-test items not yet queued, and gathers items the tracker does not
                    ' know.
                    If m_Items.Count > 0 Then

                        AddedItems = New List(Of TestServer)

                        ItemsList = m_Items.GetEnumerator

                        Do While ItemsList.MoveNext

                            Try

                                Item = ItemsList.Current.Value
                                ItemID = Item.ItemID
                                Status = Item.Status
                                Result = Item.Result

                                FoundIDs.Add(ItemID)

                                ' Statuses outside 0 to LastStateNum are not counted. The later
                                ' sum check then fails, and the state counts are left untouched
                                ' for this pass.
                                If Status >= 0 And Status <= LastStateNum Then
                                    StatusCounts(Status) += 1
                                End If

                                ' SkipNewID is True so the map changes from all items are
                                ' collected, and each ID is regenerated at most once in the
                                ' Finally block.
                                If AdjustHBItem(Item, True) Then NeedHeartbeatID = True

                                If AdjustFirePanelItem(Item, True) Then NeedFirePanelID = True

                                If AdjustFireTest(Item) Then NeedState = True

                                If Item.UseStandardTest(HBMonitoring, NoFallback) Then

                                    ' InWork holds only IDs that survived pruning, so items
                                    ' already queued keep their place and only newly qualifying
                                    ' items are added.
                                    If Not InWork.Contains(ItemID) Then

                                        ' Items flagged SkipStandardDelay go to the front so they
                                        ' are picked before older entries; all others join the
                                        ' back.
                                        If Item.SkipStandardDelay Then
                                            m_WorkList.AddFirst(ItemID)
                                        Else
                                            m_WorkList.AddLast(ItemID)
                                        End If

                                        NeedProcess = True

                                    End If

                                End If

                                ' An empty or blank hash from the tracker marks an item as not yet
                                ' saved. Such items are persisted in one batch after the loop.
                                If String.IsNullOrWhiteSpace(m_StateTracker.GetTestItemHash(ItemID)) Then
                                    AddedItems.Add(Item)
                                End If
                            Catch ex As Exception
                                ValidateState = False
                                Trace.WriteLine(ex.ToString)
                            End Try
                        Loop

                        If AddedItems.Count > 0 Then
                            m_StateTracker.SaveTestItems(AddedItems, False)
                        End If

                    End If

                    'verify same total
                    If m_Items.Count <> m_StateTracker.TestItemCount Then
                        'remove any extra items from state file
                        If Not m_StateTracker.RemoveExtraTestItems(FoundIDs) Then ValidateState = False
                    End If

                    ' With ListsOnly True only the collections and the tracker are reconciled.
                    ' Totals, counts, main and relay state, ports and network info are left alone,
                    ' though a fire test change can still raise a state event.
                    If Not ListsOnly Then

                        'verify total number of items is current
                        If m_ServerState.TotalItems <> m_Items.Count Then
                            m_ServerState.TotalItems = m_Items.Count
                            NeedState = True
                        End If

                        'verify number of status counts matches number of items
                        If StatusCounts.Sum = m_Items.Count Then
                            'update state counts
                            NeedTs = False
                            ' Counts are pushed only when they account for every item. For
                            ' example, 10 items with one out-of-range status sum to 9, so this
                            ' update is skipped. NeedTs comes back True when UpdateStateCounts
                            ' reports a change.
                            If Not m_ServerState.UpdateStateCounts(StatusCounts, NeedTs) Then ValidateState = False
                            If NeedTs Then NeedState = True
                        End If

                        ' SetMainState may already refresh the relay when the state changed or is
                        ' Failed; RefreshRelayState is still called once more unconditionally.
                        If SetMainState() Then NeedState = True

                        If RefreshRelayState() Then NeedState = True

                        With m_ServerState

                            'update udp port information
                            If Not UDPArgs Is Nothing Then

                                ' Only differing values are written, so an unchanged port or state
                                ' does not trigger a state event; a Nothing argument leaves stored
                                ' values as they are.
                                If .UDPPort <> UDPArgs.Port Then
                                    .UDPPort = UDPArgs.Port
                                    NeedState = True
                                End If

                                If .UDPState <> UDPArgs.State Then
                                    .UDPState = UDPArgs.State
                                    NeedState = True
                                End If

                            End If

                            'update heartbeat port information
                            If Not HBArgs Is Nothing Then

                                If .HBPort <> HBArgs.Port Then
                                    .HBPort = HBArgs.Port
                                    NeedState = True
                                End If
                                If .HBState <> HBArgs.State Then
                                    .HBState = HBArgs.State
                                    NeedState = True
                                End If

                            End If

                        End With

                        ' No state event is requested here because this pass raises its own in the
                        ' Finally block, but NetworkAddressChanged can still fire. The nested
                        ' SyncLock on m_Lock does not block, since Monitor locks are re-entrant on
                        ' the same thread.
                        If RefreshNetworkInfo(False, True) Then NeedState = True

                    End If

                Catch ex As Exception
                    ValidateState = False
                    Trace.WriteLine(ex.ToString)
                Finally

                    ' Runs even after an exception, so changes made before the failure are still
                    ' published. The hash is rebuilt before the clone is taken, and listeners
                    ' receive the clone rather than m_ServerState itself.
                    If NeedState Then
                        'raise server state change event
                        m_StateTracker.BuildStateHash(m_ServerState)
                        RaiseEvent ServerStateRefreshed(Me, m_ServerState.Clone)
                        StateEventRaised = True
                    End If

                    ' The process signal is set before ProcessNowNeeded is raised, so a handler
                    ' reacting to the event sees it already set.
                    If NeedProcess Then
                        'notify the orchestrator of changes
                        SetProcessSignal(True)
                        RaiseEvent ProcessNowNeeded(Me, New EventArgs)
                    End If

                    If NeedHeartbeatID Then SetNewHeartbeatID()

                    If NeedFirePanelID Then SetNewFirePanelID()

                    ' Taken last, after any new heartbeat or fire panel ID has been issued, so it
                    ' is read after every change of this pass.
                    tParams = GetTrackParams()

                End Try

            End SyncLock

        Catch ex As Exception
            ' Covers failures outside the inner Try, such as reading m_Lock.
            ValidateState = False
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Adds each new item to m_Items and returns False if any item failed. NumAdded counts only
    ''' items actually added. Added items are saved, the totals, main state and hash are refreshed,
    ''' and the items are placed in the derived maps and the work list. Heartbeat and fire panel IDs
    ''' are regenerated at most once each, in the outer Finally.
    ''' </summary>
    Private Function AddItemsToActiveList(ByVal NewItems As List(Of TestServer),
                                          ByRef NumAdded As Integer) As Boolean

        Dim HBChg As Boolean
        Dim FPChg As Boolean
        Dim Success As Boolean

        Dim Item As TestServer
        Dim AddedItems As List(Of TestServer)

        Dim i As Integer

        Try

            NumAdded = 0

            Success = True

            HBChg = False

            If NewItems IsNot Nothing AndAlso NewItems.Count > 0 Then

                AddedItems = New List(Of TestServer)

                Try

                    For Each Item In NewItems

                        Try

                            ' Dictionary.Add throws on a duplicate or Nothing key. That item is
                            ' then skipped with Success set False, and the loop continues with the
                            ' next one.
                            m_Items.Add(Item.ItemID, Item)
                            AddedItems.Add(Item)

                            'determine if a fire panel item
                            AdjustFireTest(Item)

                            'update state counts
                            m_ServerState.ChangeStateCount(-1, Item.Status)

                        Catch ex As Exception
                            Success = False
                            Trace.WriteLine(ex.ToString)
                        End Try

                    Next

                Catch ex As Exception
                    Success = False
                    Trace.WriteLine(ex.ToString)
                Finally

                    ' In Finally so items added before an outer failure are still saved, counted
                    ' and queued.
                    If AddedItems.Count > 0 Then

                        'update number added
                        NumAdded = AddedItems.Count

                        'save to state file
                        m_StateTracker.SaveTestItems(AddedItems, False)

                        'update total items count
                        m_ServerState.TotalItems = m_Items.Count

                        'change main state
                        SetMainState()

                        'set state hash
                        m_StateTracker.BuildStateHash(m_ServerState)

                        'add to HB and FP items or update current items
                        'and add to worklist
                        For i = NumAdded - 1 To 0 Step -1
                            ' SkipNewID True defers ID regeneration; HBChg and FPChg carry it to
                            ' the outer Finally so each ID changes once for the whole batch.
                            If AdjustHBItem(AddedItems(i), True) Then HBChg = True
                            If AdjustFirePanelItem(AddedItems(i), True) Then FPChg = True
                            PromoteInWorkList(AddedItems(i))
                        Next

                    End If

                End Try

            End If

            Return Success

        Catch ex As Exception
            Success = False
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            ' Runs whether or not an exception escaped, so listeners learn about map changes made
            ' before a failure.
            If HBChg Then SetNewHeartbeatID()
            If FPChg Then SetNewFirePanelID()
        End Try

    End Function

    ''' <summary>
    ''' Overload that issues a new fire panel ID immediately when the map changes.
    ''' </summary>
    Private Function AdjustFirePanelItem(ByVal Item As TestServer) As Boolean
        Return AdjustFirePanelItem(Item, False)
    End Function

    ''' <summary>
    ''' Keeps m_FireItems holding an entry for the item exactly when TestAllowed and IsFirePanelTest
    ''' are both True. It returns True when an entry was added, removed, or had its address or port
    ''' changed. A Nothing item throws inside the Try and returns False.
    ''' </summary>
    Private Function AdjustFirePanelItem(ByVal Item As TestServer,
                                         ByVal SkipNewID As Boolean) As Boolean

        Dim ItemID As String
        Dim NetItem As NetworkItem = Nothing

        Try

            ItemID = Item.ItemID

            If Not String.IsNullOrWhiteSpace(ItemID) Then

                ' And evaluates both properties, unlike AndAlso.
                If Item.TestAllowed And
                   Item.IsFirePanelTest Then

                    'add or update net info

                    If Not m_FireItems.TryGetValue(ItemID, NetItem) Then
                        'new one
                        NetItem = New NetworkItem(ItemID, Item.PrimaryIP, Item.Port)
                        m_FireItems.Add(ItemID, NetItem)
                        AdjustFirePanelItem = True
                    Else
                        'existing one
                        With NetItem
                            ' An existing entry is updated in place rather than replaced, so other
                            ' references to that NetworkItem see the new address and port.
                            If .IPAddr <> Item.PrimaryIP Then
                                .IPAddr = Item.PrimaryIP
                                AdjustFirePanelItem = True
                            End If
                            If .Port <> Item.Port Then
                                .Port = Item.Port
                                AdjustFirePanelItem = True
                            End If
                        End With
                    End If

                Else

                    'remove item if in list
                    If m_FireItems.Remove(ItemID) Then AdjustFirePanelItem = True

                End If

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' With SkipNewID False, any change immediately yields a new fire panel ID and a
            ' FirePanelItemsChanged event.
            If AdjustFirePanelItem And Not SkipNewID Then SetNewFirePanelID()
        End Try

    End Function

    ''' <summary>
    ''' Returns False for a Nothing item; otherwise membership follows the item's IsFirePanelTest
    ''' flag.
    ''' </summary>
    Private Function AdjustFireTest(ByVal Item As TestServer) As Boolean

        Try

            If Item IsNot Nothing Then
                AdjustFireTest = AdjustFireTest(Item.ItemID, Item.IsFirePanelTest)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' HashSet.Add returns False when the ID is already present, and Remove returns False when it
    ''' is absent, so the result is True only when membership actually changed. For example, adding
    ''' an ID already in the set returns False and leaves NumFireTests as it is.
    ''' </summary>
    Private Function AdjustFireTest(ByVal ItemID As String,
                                    ByVal IsFirePanelTest As Boolean) As Boolean

        Try

            If Not String.IsNullOrWhiteSpace(ItemID) Then

                If IsFirePanelTest Then
                    AdjustFireTest = m_FireTests.Add(ItemID)
                Else
                    AdjustFireTest = m_FireTests.Remove(ItemID)
                End If

                If AdjustFireTest Then
                    ' NumFireTests mirrors the set size and is written only when membership
                    ' changed.
                    m_ServerState.NumFireTests = m_FireTests.Count
                End If

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Overload that issues a new heartbeat ID immediately when the map changes.
    ''' </summary>
    Private Function AdjustHBItem(ByVal Item As TestServer) As Boolean
        Return AdjustHBItem(Item, False)
    End Function

    ''' <summary>
    ''' Keeps m_HBItems holding an entry for the item exactly when TestAllowed and IsHeartbeatTest
    ''' are both True. Unlike the fire panel map, only the primary IP is tracked here, not the port.
    ''' It returns True on add, remove or address change.
    ''' </summary>
    Private Function AdjustHBItem(ByVal Item As TestServer,
                                  ByVal SkipNewID As Boolean) As Boolean

        Dim ItemID As String
        Dim NetItem As NetworkItem = Nothing

        Try

            ItemID = Item.ItemID

            If Not String.IsNullOrWhiteSpace(ItemID) Then

                If Item.TestAllowed And
                   Item.IsHeartbeatTest Then

                    'add or update item

                    If Not m_HBItems.TryGetValue(ItemID, NetItem) Then
                        'new one
                        NetItem = New NetworkItem(ItemID, Item.PrimaryIP)
                        m_HBItems.Add(ItemID, NetItem)
                        AdjustHBItem = True
                    Else
                        'existing one
                        With NetItem
                            If .IPAddr <> Item.PrimaryIP Then
                                .IPAddr = Item.PrimaryIP
                                AdjustHBItem = True
                            End If
                        End With
                    End If

                Else

                    'remove item if in list
                    If m_HBItems.Remove(ItemID) Then AdjustHBItem = True

                End If

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' With SkipNewID False, any change immediately yields a new heartbeat ID and a
            ' HeartbeatItemsChanged event.
            If AdjustHBItem And Not SkipNewID Then SetNewHeartbeatID()
        End Try

    End Function

    ''' <summary>
    ''' Empties every item collection and the tracker's items and zeroes the counts. The process
    ''' signal is cleared first so no work is requested against the lists being emptied. FileResult
    ''' is recorded in the server state.
    ''' </summary>
    Private Sub ClearRuntimeSettings(ByVal FromEdit As Boolean,
                                     ByVal FileResult As ReadResults)
        Try

            SetProcessSignal(False)

            m_Items.Clear()
            m_WorkList.Clear()
            m_HBItems.Clear()
            m_FireItems.Clear()
            m_FireTests.Clear()

            m_StateTracker.ClearTestItems()

            m_ServerState.TotalItems = 0
            m_ServerState.NumFireTests = 0
            m_ServerState.ResetStateCounts()
            m_ServerState.FileResult = FileResult

            SetMainState()
            SetRelayState(False)

            ' The edit backup count is reset only for sessions not started from an edit.
            If Not FromEdit Then ResetEditBackupCount()

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' In Finally so listeners always get a fresh hash and new IDs telling them to drop
            ' their lists, even if clearing failed partway.
            m_StateTracker.BuildStateHash(m_ServerState)
            SetNewHeartbeatID()
            SetNewFirePanelID()
        End Try
    End Sub

    ''' <summary>
    ''' NewItems is always replaced with a new dictionary that has the same keys and a Clone of each
    ''' item. On failure it is cleared, so a caller never receives a partial copy.
    ''' </summary>
    Private Function CloneItems(ByRef NewItems As Dictionary(Of String, TestServer)) As Boolean

        Dim Item As TestServer

        Try
            CloneItems = True

            NewItems = New Dictionary(Of String, TestServer)

            If m_Items IsNot Nothing AndAlso
               m_Items.Count > 0 Then

                With m_Items.GetEnumerator

                    Do While .MoveNext
                        Item = .Current.Value.Clone
                        NewItems.Add(.Current.Key, Item)
                    Loop

                End With

            End If

        Catch ex As Exception
            CloneItems = False
            Trace.WriteLine(ex.ToString)
        Finally
            If Not CloneItems Then NewItems.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Hashes the UTC time, with seven fractional-second digits, together with a random
    ''' non-negative integer using SHA-512. The 64-byte hash is returned as an 88-character Base64
    ''' string; the result is empty if anything throws.
    ''' </summary>
    Private Function GenerateAccessToken() As String

        Dim Result As String = ""

        Try

            'ensure results differ, in case of rapidfire

            System.Threading.Thread.Sleep(5)

            Dim MyTime As DateTime
            Dim MyRanNum As Integer
            Dim RanBytes(3) As Byte
            Dim MyBytes() As Byte
            Dim MyStr As String

            MyTime = DateTime.UtcNow

            Using RanGen As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create
                RanGen.GetBytes(RanBytes)
            End Using
            ' Masking with Integer.MaxValue clears the sign bit, so the number always lies between
            ' 0 and 2147483647.
            MyRanNum = BitConverter.ToInt32(RanBytes, 0) And Integer.MaxValue

            MyStr = Format(MyTime, "MM/dd/yyyy HH:mm:ss.fffffff") _
                  & " [" & MyRanNum & "]"

            MyBytes = System.Text.Encoding.UTF8.GetBytes(MyStr)

            Using myHash As Security.Cryptography.SHA512Managed = New Security.Cryptography.SHA512Managed

                Result = Convert.ToBase64String(myHash.ComputeHash(MyBytes))

            End Using

            Return Result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' Loops until a new lower-case Guid is not already a key in m_Items. There is no exception
    ''' handling here, so failures reach the caller.
    ''' </summary>
    Private Function GenerateItemID() As String
        'generate an id not used yet

        Dim Result As String = ""
        Dim TempID As String

        Do While Result.Length = 0

            TempID = System.Guid.NewGuid.ToString.ToLower

            If Not m_Items.ContainsKey(TempID) Then Result = TempID

        Loop

        Return Result

    End Function

    ''' <summary>
    ''' Forwards the tracker-side signal as InitialTestsComplete.
    ''' </summary>
    Private Sub HandleUnknownCountToZero(ByVal sender As Object,
                                         ByVal e As EventArgs)
        Try
            'pass the event on for outside orchestrator
            '  useful when server starting with no state file

            RaiseEvent InitialTestsComplete(Me, New EventArgs)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the UDP, heartbeat and relay settings into the server state, hooks network change
    ''' notifications and captures the initial network info. Returns False when settings are
    ''' missing. The Finally block rebuilds the hash even on that early Return.
    ''' </summary>
    Private Function InitStateFromSettings() As Boolean

        Try

            If m_Settings Is Nothing Then Return False

            With m_ServerState

                'store udp info
                .UDPPort = m_Settings.Ctrl.UDPPort

                'store HB info
                .HBPort = m_Settings.Heartbeat.ControlPort

                'store relay info
                .RelayManual = m_Settings.Relay.CanDoManualReset

            End With

            'enable network callbacks
            AddHandler NetworkChange.NetworkAddressChanged, AddressOf NetAddressChangedCallback
            ' Handlers are attached before m_NetworkReady is set. The callbacks ignore events
            ' until the flag is True, so a change during the initial refresh below does not
            ' trigger a second one.
            AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf NetAvailChangedCallback

            'capture ipaddress information
            RefreshNetworkInfo(False, False)

            'make network events active
            m_NetworkReady = True

            Return True

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            m_StateTracker.BuildStateHash(m_ServerState)
        End Try

    End Function

    ''' <summary>
    ''' Requests both the state event and the address event, since nothing else publishes a network
    ''' change. RefreshNetworkInfo takes m_Lock itself.
    ''' </summary>
    Private Sub NetAddressChangedCallback(ByVal sender As Object,
                                          ByVal e As EventArgs)
        Try

            'enable only if both network info and current state are ready
            If m_NetworkReady And Not m_Disposed Then RefreshNetworkInfo(True, True)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Handled the same way as an address change: the interface info is re-read and published.
    ''' </summary>
    Private Sub NetAvailChangedCallback(ByVal sender As Object,
                                        ByVal e As NetworkAvailabilityEventArgs)

        Try

            'enable only if both network info and current state are ready
            If m_NetworkReady And Not m_Disposed Then RefreshNetworkInfo(True, True)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a fresh session only if the current config was backed up and the data file removed;
    ''' otherwise Result is returned as created. Success clears runtime state, generates a new
    ''' system ID and returns a clone of the state.
    ''' </summary>
    Private Function PerformNewSession(ByVal FromEdit As Boolean) As StateResult

        Dim Result As New StateResult

        Try

            ' The backup type is 1 for edit-driven sessions and 0 otherwise.
            Dim btype As BackupTypes = CType(If(FromEdit, 1, 0), BackupTypes)

            'make backup of current file if exists
            If CreateBackupConfigFile(btype) Then

                If FileControl.RemoveFile(DataFile) Then

                    ClearRuntimeSettings(FromEdit, ReadResults.Clear_Backup)

                    m_StateTracker.GenerateSystemID()

                    Result.Result = True
                    Result.State = m_ServerState.Clone

                    If Not FromEdit Then
                        'log new session created
                        RaiseLog(Me, New LogEventArgs(LogLevels.Info, LogStyles.LogOnly, "New monitor session created"))
                    End If

                End If

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Reads the configured interface and returns True when NetInfo was set for the first time or
    ''' differed from the new reading. An existing NetInfo object is updated through CopyProperties
    ''' rather than replaced.
    ''' </summary>
    Private Function RefreshNetworkInfo(ByVal WithStateEvent As Boolean,
                                        ByVal WithChangeEvent As Boolean) As Boolean

        Dim NewInfo As NetInterface
        Dim LastIPAddr As String = ""
        Dim NewIPAddr As String = ""
        Dim NewState As ServerState
        Dim NetArgs As NetworkAddressArgs

        Dim thisLock As Object

        Try

            thisLock = m_Lock

            SyncLock thisLock

                Try

                    ' The old address is captured before any update. On the first call it stays
                    ' empty, so any non-empty new address counts as a change.
                    If m_ServerState.NetInfo IsNot Nothing Then LastIPAddr = m_ServerState.NetInfo.IPAddr

                    'get network info given interface id
                    NewInfo = NetworkInfo.GetInterfaceInfo(m_Settings.Network.InterfaceID)

                    If m_ServerState.NetInfo Is Nothing Then
                        RefreshNetworkInfo = True
                        m_ServerState.NetInfo = NewInfo
                    ElseIf Not m_ServerState.NetInfo.Equals(NewInfo) Then
                        'update current info
                        RefreshNetworkInfo = True
                        m_ServerState.NetInfo.CopyProperties(NewInfo)
                    End If

                    If m_ServerState.NetInfo IsNot Nothing Then
                        NewIPAddr = m_ServerState.NetInfo.IPAddr
                    End If

                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    If RefreshNetworkInfo Then

                        'recalc hash
                        m_StateTracker.BuildStateHash(m_ServerState)

                        'raise state changed for new net state
                        If WithStateEvent Then

                            NewState = m_ServerState.Clone

                            RaiseEvent ServerStateRefreshed(Me, NewState)

                        End If

                        ' The address event fires only when the IP string itself changed, not for
                        ' other interface property changes.
                        If WithChangeEvent AndAlso LastIPAddr <> NewIPAddr Then
                            NetArgs = New NetworkAddressArgs(LastIPAddr, NewIPAddr)
                            RaiseEvent NetworkAddressChanged(Me, NetArgs)
                        End If

                    End If
                End Try

            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

    Private Sub SetNewFirePanelID()
        SetNewFirePanelID(False)
    End Sub

    ''' <summary>
    ''' Every call issues a new lower-case Guid even if the list is unchanged, and passes
    ''' FreshStartAll through in the event args.
    ''' </summary>
    Private Sub SetNewFirePanelID(ByVal FreshStartAll As Boolean)

        Try

            m_FirePanelID = Guid.NewGuid.ToString.ToLower
            RaiseEvent FirePanelItemsChanged(Me, New ItemsChangedEventArgs(m_FirePanelID, FreshStartAll))

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Sub SetNewHeartbeatID()
        SetNewHeartbeatID(False)
    End Sub

    ''' <summary>
    ''' Same pattern as the fire panel ID, for the heartbeat list.
    ''' </summary>
    Private Sub SetNewHeartbeatID(ByVal FreshStartAll As Boolean)

        Try

            m_HeartbeatID = Guid.NewGuid.ToString.ToLower
            RaiseEvent HeartbeatItemsChanged(Me, New ItemsChangedEventArgs(m_HeartbeatID, FreshStartAll))

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the main state changed or the relay state changed. The relay is refreshed
    ''' when the main state changed or is Failed, even if Failed was already the state. The hash is
    ''' rebuilt only on a main state change.
    ''' </summary>
    Private Function SetMainState() As Boolean

        Dim thisLock As Object

        Try

            thisLock = m_Lock

            SyncLock thisLock

                'recalculate main state
                SetMainState = m_ServerState.ChangeMainState

                If SetMainState Then m_StateTracker.BuildStateHash(m_ServerState)

                'refresh relay when state changed or failing
                If (SetMainState Or m_ServerState.MainState = TestStates.Failed) AndAlso RefreshRelayState() Then
                    SetMainState = True
                End If

            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

#End Region

End Class
