Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.Support

''' <summary>
''' The console's copy of the service's state: server state, parameters, device types and test
''' items, with tracker hashes made the way the service makes its own, so the proxy's synch can
''' compare them. The proxy's synch and callbacks fill it; the windows bind to its properties and
''' TestItems. Its work runs on the thread that created it (the UI thread), where bound views
''' expect changes.
''' </summary>
Friend Class ClientStateManager
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Captured once, when the object is built, so it must be created on the UI thread; when that
    ''' thread has no context this is Nothing and Run works on the caller's thread instead.
    ''' </summary>
    Private ReadOnly m_Context As SynchronizationContext = SynchronizationContext.Current
    ''' <summary>
    ''' Guards all state touched inside Run; SyncLock is re-entrant on one thread, so an event
    ''' handler raised inside Work may call back into this class without deadlocking.
    ''' </summary>
    Private ReadOnly m_Lock As New Object
    ''' <summary>
    ''' Every change to items, parameters, device types or server state is mirrored here, or the
    ''' hashes the synch compares would no longer match the data held.
    ''' </summary>
    Private ReadOnly m_Tracker As New Trackers.TrackState
    ''' <summary>
    ''' Keyed by ItemID and kept in step with TestItems by PutItem, RemoveItem and ClearItems;
    ''' lookups go through this dictionary, while bindings go through the collection.
    ''' </summary>
    Private ReadOnly m_Items As New Dictionary(Of String, TestClient)
    ''' <summary>The NotifyStamp each item last raised TestItemsFailed with.</summary>
    Private ReadOnly m_Notified As New Dictionary(Of String, String)
    ''' <summary>Replaced, never changed, so readers on other threads see a whole state.</summary>
    Private m_Server As New ServerState
    ''' <summary>
    ''' False after Initialize even though m_Server then holds a blank state, so "no state received
    ''' yet" differs from a state whose counts are all zero.
    ''' </summary>
    Private m_ServerSet As Boolean
    ''' <summary>
    ''' Nothing until SetServerParams; HasServerParams tests it.
    ''' </summary>
    Private m_Params As ServerParams
    ''' <summary>
    ''' Replaced by the very dictionary given to SetDeviceTypes; GetDeviceTypes hands out a new
    ''' dictionary built from each value's Clone.
    ''' </summary>
    Private m_DevTypes As New Dictionary(Of Integer, DeviceType)
    ''' <summary>
    ''' "" means no grouping; passed to each item's RefreshSubnet.
    ''' </summary>
    Private m_NetMask As String = ""
    ''' <summary>
    ''' 0 until SetServiceVersions, and ServiceHasFeature checks features against it.
    ''' </summary>
    Private m_ContractVersion As Integer
    Private m_ServiceVersion As String = ""

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>The main state, the pause or whether a server state is set changed.</summary>
    Public Event MonitorStateChanged(sender As Object, e As MainStateEventArgs)
    ''' <summary>The service reports it could not read its settings file.</summary>
    Public Event ServerStateFailureFound(sender As Object, e As EventArgs)
    ''' <summary>The service notified failures of these items (their NotifyStamp is new).</summary>
    Public Event TestItemsFailed(sender As Object, e As NotifyEventArgs)
    Public Event DeviceTypesChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Changed only inside Run, so when a context was captured its collection-changed notices reach
    ''' bound views on that context's thread.
    ''' </summary>
    Public ReadOnly Property TestItems As New ObservableCollection(Of TestClient)

#Region "Server state properties"

    Public ReadOnly Property ServerStateSet As Boolean
        Get
            Return m_ServerSet
        End Get
    End Property

    Public ReadOnly Property ItemCount As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public ReadOnly Property ServiceVersionString As String
        Get
            ' A blank or whitespace version gives "", so nothing is shown; a version V gives
            ' "Service Version V".
            Return If(String.IsNullOrWhiteSpace(m_ServiceVersion), "", "Service Version " & m_ServiceVersion)
        End Get
    End Property

    ''' <summary>
    ''' These getters read m_Server without the lock; two getters read in a row may come from
    ''' different states if one is replaced between them.
    ''' </summary>
    Public ReadOnly Property Paused As Boolean
        Get
            Return m_Server.Paused
        End Get
    End Property

    Public ReadOnly Property TotalItems As Integer
        Get
            Return m_Server.TotalItems
        End Get
    End Property

    Public ReadOnly Property UnknownCount As Integer
        Get
            Return m_Server.UnknownCount
        End Get
    End Property

    Public ReadOnly Property NormalCount As Integer
        Get
            Return m_Server.NormalCount
        End Get
    End Property

    Public ReadOnly Property WarningCount As Integer
        Get
            Return m_Server.WarningCount
        End Get
    End Property

    Public ReadOnly Property FailureCount As Integer
        Get
            Return m_Server.FailureCount
        End Get
    End Property

    Public ReadOnly Property DisabledCount As Integer
        Get
            Return m_Server.DisabledCount
        End Get
    End Property

    Public ReadOnly Property AlarmCount As Integer
        Get
            Return m_Server.AlarmCount
        End Get
    End Property

    Public ReadOnly Property NumFireTests As Integer
        Get
            Return m_Server.NumFireTests
        End Get
    End Property

    Public ReadOnly Property ShowAlarmCount As Boolean
        Get
            Return m_Server.ShowAlarmCount
        End Get
    End Property

    Public ReadOnly Property FileResult As Enums.ReadResults
        Get
            Return m_Server.FileResult
        End Get
    End Property

    Public ReadOnly Property UDPPort As Integer
        Get
            Return m_Server.UDPPort
        End Get
    End Property

    Public ReadOnly Property UDPState As Enums.PortStates
        Get
            Return m_Server.UDPState
        End Get
    End Property

    Public ReadOnly Property HBPort As Integer
        Get
            Return m_Server.HBPort
        End Get
    End Property

    Public ReadOnly Property HBState As Enums.PortStates
        Get
            Return m_Server.HBState
        End Get
    End Property

    Public ReadOnly Property RelayState As Boolean
        Get
            Return m_Server.RelayState
        End Get
    End Property

    Public ReadOnly Property RelayManual As Boolean
        Get
            Return m_Server.RelayManual
        End Get
    End Property

    Public ReadOnly Property RelayMustReset As Boolean
        Get
            Return m_Server.RelayMustReset
        End Get
    End Property

    Public ReadOnly Property RemoteState As Enums.PortStates
        Get
            Return m_Server.RemoteState
        End Get
    End Property

    Public ReadOnly Property RemotePort As Integer
        Get
            Return m_Server.RemotePort
        End Get
    End Property

    Public ReadOnly Property RemoteConnects As Integer
        Get
            Return m_Server.RemoteConnects
        End Get
    End Property

    Public ReadOnly Property NetInfo As NetInterface
        Get
            Return m_Server.NetInfo
        End Get
    End Property

#End Region

#Region "State"

    ''' <summary>Empties the state: no server state, parameters, device types or items.</summary>
    Public Function Initialize() As Boolean
        ' Version 0 and an empty SystemID.
        Return Initialize(0, "")
    End Function

    ''' <summary>Empties the state for the service configuration Version / SystemID.</summary>
    Public Function Initialize(Version As Integer, SystemID As String) As Boolean
        ' ClearItems also empties the tracker's items; replacing with IsSet False builds the state
        ' hash from Nothing and, if a state had been set, raises MonitorStateChanged because the
        ' set flag changes.
        Return Run(Function()
                       m_Tracker.Initialize(Version)
                       m_Tracker.SystemID = SystemID
                       m_Params = Nothing
                       m_DevTypes = New Dictionary(Of Integer, DeviceType)
                       ClearItems()
                       ReplaceServerState(New ServerState, False)
                       Return True
                   End Function)
    End Function

    Public Function SetServerState(State As ServerState) As Boolean
        ' Nothing is rejected before any switch of thread; m_Server gets State.Clone rather than
        ' the caller's object.
        If State Is Nothing Then Return False
        Return Run(Function()
                       ReplaceServerState(State.Clone, True)
                       Return True
                   End Function)
    End Function

    ''' <summary>A new session on the service: its items are gone, State is its state.</summary>
    Public Sub ClearTestItems(State As ServerState)
        Run(Function()
                ClearItems()
                ' A Nothing State keeps the current server state; the items and their notify
                ' stamps are still dropped, so later failures notify again.
                If State IsNot Nothing Then ReplaceServerState(State.Clone, True)
                Return True
            End Function)
    End Sub

    Public Sub SetServiceVersions(ContractVersion As Integer, ServiceVersion As String)
        ' Runs outside Run and without the lock, so PropertyChanged is raised on the caller's
        ' thread.
        m_ContractVersion = ContractVersion
        m_ServiceVersion = ServiceVersion
        OnPropertyChanged(NameOf(ServiceVersionString))
    End Sub

    Public Function ServiceHasFeature(Feature As Enums.FeatureTypes) As Boolean
        ' Before SetServiceVersions this checks against contract version 0.
        Return VersionInfo.HasFeature(m_ContractVersion, Feature)
    End Function

    Public Function GetTrackParams() As Trackers.TrackParams
        ' TotalItems here is the count of held items, not the server state's TotalItems.
        Return Run(Function() New Trackers.TrackParams With {
                       .Version = m_Tracker.Version, .SystemID = m_Tracker.SystemID, .DeviceHash = m_Tracker.DeviceHash,
                       .ParamsHash = m_Tracker.ParamsHash, .StateHash = m_Tracker.StateHash, .TestHash = m_Tracker.TestHash,
                       .TotalItems = m_Items.Count})
    End Function

    Public Function GetMainStateEventArgs(Optional LastState As Enums.TestStates = Enums.TestStates.NotSet) As MainStateEventArgs
        ' m_Server is read once, so every field comes from the same state even if it is replaced
        ' meanwhile; ReplaceServerState passes the previous main state as LastState.
        Dim State As ServerState = m_Server
        Return New MainStateEventArgs With {
            .ServerStateSet = m_ServerSet, .SystemID = m_Tracker.SystemID, .MainState = State.MainState, .LastState = LastState,
            .Paused = State.Paused, .TotalItems = State.TotalItems, .UnknownCount = State.UnknownCount,
            .NormalCount = State.NormalCount, .WarningCount = State.WarningCount, .FailureCount = State.FailureCount,
            .DisabledCount = State.DisabledCount, .AlarmCount = State.AlarmCount, .NumFireTests = State.NumFireTests}
    End Function

    Public ReadOnly Property HasServerParams As Boolean
        Get
            Return m_Params IsNot Nothing
        End Get
    End Property

    Public Function SetServerParams(Params As ServerParams) As Boolean
        Return Run(Function()
                       m_Params = Params
                       ' The result is the tracker's; if building the hash throws, Run gives False
                       ' while m_Params may already be set.
                       Return m_Tracker.BuildParamsHash(Params)
                   End Function)
    End Function

    ''' <summary>A copy, or Nothing before the first synch.</summary>
    Public Function GetServerParams() As ServerParams
        ' Read into a local so a replacement between the test and Clone cannot leave Clone called
        ' on Nothing.
        Dim Params As ServerParams = m_Params
        Return If(Params Is Nothing, Nothing, Params.Clone)
    End Function

    Public Function SetDeviceTypes(Types As Dictionary(Of Integer, DeviceType)) As Boolean
        Return Run(Function()
                       m_DevTypes = Types
                       ' Raised under the lock before the hash is built; a handler calling
                       ' GetDeviceTypes re-enters on the same thread and already sees the new
                       ' types.
                       RaiseEvent DeviceTypesChanged(Me, EventArgs.Empty)
                       Return m_Tracker.BuildDeviceHash(Types)
                   End Function)
    End Function

    ''' <summary>Copies, which the caller may change.</summary>
    Public Function GetDeviceTypes() As Dictionary(Of Integer, DeviceType)
        Return Run(Function() m_DevTypes.ToDictionary(Function(Pair) Pair.Key, Function(Pair) Pair.Value.Clone))
    End Function

    ''' <summary>Items grouped by subnet use this mask ("" for none).</summary>
    Public Sub SetGroupNetMask(NetMask As String)
        Run(Function()
                ' Nothing is treated as "" (no grouping).
                m_NetMask = If(NetMask, "")
                For Each Item As TestClient In m_Items.Values
                    ' Every held item re-derives its subnet from the new mask.
                    Item.RefreshSubnet(m_NetMask)
                Next
                Return True
            End Function)
    End Sub

    Public Sub ClearGroupNetMask()
        SetGroupNetMask("")
    End Sub

#End Region

#Region "Items"

    Public Function GetItem(ItemID As String) As TestClient
        Return Run(Function()
                       Dim Item As TestClient = Nothing
                       ' Item stays Nothing when the ID is not held; a Nothing ID makes
                       ' TryGetValue throw, which Run traces, so the result is Nothing too.
                       m_Items.TryGetValue(ItemID, Item)
                       Return Item
                   End Function)
    End Function

    Public Function GetAllItems() As List(Of TestClient)
        ' A snapshot list; later changes to TestItems do not reach it.
        Return Run(Function() TestItems.ToList)
    End Function

    ''' <summary>The tracker hash of each item by ID.</summary>
    Public Function GetItemHashes() As Dictionary(Of String, String)
        ' Keys are read under the lock, so the result matches one moment of the held set.
        Return Run(Function() m_Items.Keys.ToDictionary(Function(ID) ID, Function(ID) m_Tracker.GetTestItemHash(ID)))
    End Function

    ''' <summary>
    ''' True when the item's hash differs from CurrHash; NewHash and Item are then its hash and the
    ''' item ("" and Nothing for an item not held).
    ''' </summary>
    Public Function GetItemForHashChange(ItemID As String, CurrHash As String, ByRef NewHash As String, ByRef Item As TestClient) As Boolean
        ' The lambda fills these locals, which are read after Run returns; Hash stays "" when the
        ' item is not held or Run fails.
        Dim Found As TestClient = Nothing
        Dim Hash As String = ""
        Run(Function()
                If m_Items.TryGetValue(ItemID, Found) Then Hash = m_Tracker.GetTestItemHash(ItemID)
                Return True
            End Function)
        NewHash = Hash
        Item = Found
        ' A case-sensitive compare, where VB's StrComp treats Nothing as ""; e.g. an item not held
        ' with CurrHash "abc" returns True with NewHash "" and Item Nothing.
        Return StrComp(CurrHash, Hash, CompareMethod.Binary) <> 0
    End Function

    ''' <summary>Adds or updates Items; ClearFirst drops every item held before.</summary>
    Public Function SaveTestItems(Items As List(Of TestClient), ClearFirst As Boolean) As Boolean
        Return Run(Function()
                       ' With ClearFirst every held item, stamp and tracker item goes before the
                       ' new ones are added; Nothing items or ones without a valid ID are not
                       ' held, but the whole list still goes to the tracker.
                       If ClearFirst Then ClearItems()
                       For Each Item As TestClient In Items
                           If Item IsNot Nothing AndAlso Item.HasValidID Then PutItem(Item)
                       Next
                       OnPropertyChanged(NameOf(ItemCount))
                       ' The return is the tracker's result; the held items have already changed
                       ' even when it is False.
                       Return m_Tracker.SaveTestItems(Items, ClearFirst)
                   End Function)
    End Function

    Public Function RemoveTestItems(IDs As List(Of String)) As Boolean
        Return Run(Function()
                       For Each ID As String In IDs
                           ' Nothing or unknown IDs are skipped by RemoveItem.
                           RemoveItem(ID)
                       Next
                       OnPropertyChanged(NameOf(ItemCount))
                       Return m_Tracker.RemoveTestItems(IDs)
                   End Function)
    End Function

    ''' <summary>Raises TestItemsFailed for items whose failure notice is new.</summary>
    Public Sub CheckForNewFailures()
        Run(Function()
                FindNewFailures()
                Return True
            End Function)
    End Sub

    Public Function AddTestItemResult(Result As TestStateResult(Of TestClient)) As Boolean
        ' Checked before Run, so a bad result gives False without touching state.
        If Result Is Nothing OrElse Result.Item Is Nothing OrElse Not Result.Item.HasValidID Then Return False
        Return Run(Function()
                       ' PutItem returns the held instance, possibly an older one now updated, and
                       ' that instance is what the tracker hashes, not Result.Item.
                       m_Tracker.SaveTestItem(PutItem(Result.Item))
                       OnPropertyChanged(NameOf(ItemCount))
                       ' The server state is replaced after the item is saved, and FindNewFailures
                       ' runs last so it sees the item's new NotifyStamp.
                       If Result.State IsNot Nothing Then ReplaceServerState(Result.State.Clone, True)
                       FindNewFailures()
                       Return True
                   End Function)
    End Function

    ''' <summary>
    ''' Updates a held item from Result: only its runtime state when StateOnly. False when the item
    ''' is not held.
    ''' </summary>
    Public Function UpdateTestItemResult(Result As TestStateResult(Of TestClient), Optional StateOnly As Boolean = False) As Boolean
        ' No HasValidID check here; a Nothing ItemID makes TryGetValue throw, which Run turns into
        ' False.
        If Result Is Nothing OrElse Result.Item Is Nothing Then Return False
        Return Run(Function()
                       Dim Item As TestClient = Nothing
                       If Not m_Items.TryGetValue(Result.Item.ItemID, Item) Then Return False
                       ' StateOnly copies runtime state only and leaves the subnet alone; a full
                       ' copy is followed by RefreshSubnet, as in PutItem.
                       If StateOnly Then
                           Item.CopyRuntimeState(Result.Item)
                       Else
                           Item.CopyProperties(Result.Item, True)
                           Item.RefreshSubnet(m_NetMask, True)
                       End If
                       ' Both branches re-save the whole item in the tracker, unlike
                       ' UpdateTestMultiResult, which calls UpdateTestItemState.
                       m_Tracker.SaveTestItem(Item)
                       If Result.State IsNot Nothing Then ReplaceServerState(Result.State.Clone, True)
                       FindNewFailures()
                       Return True
                   End Function)
    End Function

    ''' <summary>True once the item is no longer held.</summary>
    Public Function RemoveTestItemResult(Result As TestStateResult(Of TestClient)) As Boolean
        If Result Is Nothing OrElse Result.Item Is Nothing Then Return False
        Return Run(Function()
                       ' The item and its recorded notify stamp go; the result is True also when
                       ' the ID was never held.
                       RemoveItem(Result.Item.ItemID)
                       m_Tracker.RemoveTestItem(Result.Item.ItemID)
                       OnPropertyChanged(NameOf(ItemCount))
                       If Result.State IsNot Nothing Then ReplaceServerState(Result.State.Clone, True)
                       Return Not m_Items.ContainsKey(Result.Item.ItemID)
                   End Function)
    End Function

    ''' <summary>New results of several held items, with the server state they led to.</summary>
    Public Sub UpdateTestMultiResult(Result As TestMultiResult)
        If Result Is Nothing Then Return
        Run(Function()
                ' Reused across the loop; TryGetValue sets it for each ID, and Nothing or unknown
                ' IDs are skipped without a trace.
                Dim Item As TestClient = Nothing
                For Each Params As ResultParams In Result.Items
                    If Params IsNot Nothing AndAlso Params.ItemID IsNot Nothing AndAlso m_Items.TryGetValue(Params.ItemID, Item) Then
                        Item.CopyRuntimeState(Params)
                        m_Tracker.UpdateTestItemState(Item)
                    End If
                Next
                If Result.State IsNot Nothing Then ReplaceServerState(Result.State.Clone, True)
                FindNewFailures()
                Return True
            End Function)
    End Sub

#End Region

#Region "Private"

    ''' <summary>
    ''' Runs Work under the lock on the creating thread's context (at once when called there, or
    ''' when there is none). A failure is traced and gives T's default.
    ''' </summary>
    Private Function Run(Of T)(Work As Func(Of T)) As T
        ' Send blocks until the callback has run, so Result is set before it is returned; it keeps
        ' T's default when Work throws.
        Dim Result As T
        Dim Locked As SendOrPostCallback =
            Sub(State As Object)
                Try
                    SyncLock m_Lock
                        Result = Work()
                    End SyncLock
                Catch ex As Exception
                    ' The exception is not passed on, so callers see False, Nothing or 0 rather
                    ' than an error.
                    Trace.WriteLine(ex.ToString)
                End Try
            End Sub
        If m_Context Is Nothing Then Locked(Nothing) Else m_Context.Send(Locked, Nothing)
        Return Result
    End Function

    ''' <summary>
    ''' Announces each state property whose value changed; MonitorStateChanged follows a change of
    ''' main state, pause or set, ServerStateFailureFound a newly failed settings file read.
    ''' </summary>
    Private Sub ReplaceServerState(State As ServerState, IsSet As Boolean)
        ' The previous state and set flag are kept to compare against the new ones.
        Dim Last As ServerState = m_Server
        Dim WasSet As Boolean = m_ServerSet
        m_Server = State
        m_ServerSet = IsSet
        ' An unset state hashes as Nothing, so a blank state does not count as data for the synch.
        m_Tracker.BuildStateHash(If(IsSet, State, Nothing))
        ' Each public ServerState property raises PropertyChanged under its own name, relying on
        ' this class exposing matching names; e.g. FailureCount 3 then 4, with nothing else
        ' changed, raises only FailureCount.
        For Each Prop As Reflection.PropertyInfo In GetType(ServerState).GetProperties
            If Not Equals(Prop.GetValue(Last), Prop.GetValue(State)) Then OnPropertyChanged(Prop.Name)
        Next
        If WasSet <> IsSet Then OnPropertyChanged(NameOf(ServerStateSet))
        ' E.g. Paused going from True to False with the same main state raises the event, with
        ' LastState set to the previous main state.
        If WasSet <> IsSet OrElse Last.MainState <> State.MainState OrElse Last.Paused <> State.Paused Then
            RaiseEvent MonitorStateChanged(Me, GetMainStateEventArgs(Last.MainState))
        End If
        ' Fires only on entering a file error while set; staying in error stays quiet, but after
        ' Initialize (WasSet False) an error state fires again.
        If IsSet AndAlso State.IsFileErrorState AndAlso Not (WasSet AndAlso Last.IsFileErrorState) Then
            RaiseEvent ServerStateFailureFound(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>Adds Item, or copies it into the item held with its ID; returns the held item.</summary>
    Private Function PutItem(Item As TestClient) As TestClient
        Dim Held As TestClient = Nothing
        ' An existing instance is kept and updated in place so bindings to it stay valid; a new
        ' item is stored as the given instance in both collections.
        If m_Items.TryGetValue(Item.ItemID, Held) Then
            Held.CopyProperties(Item, True)
        Else
            Held = Item
            m_Items.Add(Item.ItemID, Item)
            TestItems.Add(Item)
        End If
        ' Both paths refresh with True, so a new item gets its subnet before anyone reads it.
        Held.RefreshSubnet(m_NetMask, True)
        Return Held
    End Function

    Private Sub RemoveItem(ItemID As String)
        Dim Held As TestClient = Nothing
        If ItemID IsNot Nothing AndAlso m_Items.TryGetValue(ItemID, Held) Then
            m_Items.Remove(ItemID)
            ' Forgetting the stamp lets a re-added item with the same stamp notify again.
            m_Notified.Remove(ItemID)
            TestItems.Remove(Held)
        End If
    End Sub

    Private Sub ClearItems()
        m_Items.Clear()
        m_Notified.Clear()
        TestItems.Clear()
        ' The tracker's items are cleared here too, so every caller of ClearItems resets the item
        ' hashes with the items.
        m_Tracker.ClearTestItems()
        OnPropertyChanged(NameOf(ItemCount))
    End Sub

    Private Sub FindNewFailures()
        Dim Args As New NotifyEventArgs
        Dim Stamp As String = Nothing
        For Each Item As TestClient In m_Items.Values
            ' A stamp counts when it is non-empty and either unrecorded or different: item A with
            ' "s1" is reported, "s1" again is skipped, "s2" is reported; an empty stamp leaves the
            ' record as it is.
            If Not String.IsNullOrEmpty(Item.NotifyStamp) AndAlso Not (m_Notified.TryGetValue(Item.ItemID, Stamp) AndAlso Stamp = Item.NotifyStamp) Then
                m_Notified(Item.ItemID) = Item.NotifyStamp
                Args.Items.Add(Item)
            End If
        Next
        ' One event per call lists every new failure; none is raised when nothing is new.
        If Args.Items.Count > 0 Then RaiseEvent TestItemsFailed(Me, Args)
    End Sub

    Private Sub OnPropertyChanged(Name As String)
        ' Raised on the calling thread; inside Run that is the captured context's thread.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

#End Region

End Class
