' Read access to the server state for other parts of the program, plus one import path that adds
' test items from a file. Every method except IsReservedFile takes m_Lock, and it copies or clones
' whatever it hands back, so callers never hold references into m_Items, m_FireItems, m_HBItems,
' m_ServerState or m_Settings. Exceptions are written to Trace and turned into a fallback value
' (usually Nothing, an empty string for the text getters, False for IsReservedFile).
' ImportCSVDataFile works on a cloned item set. It writes a backup and the working file first, and
' only then rebuilds the state hash and updates the live item list.
Imports StatusMonitor.Enums
Imports StatusMonitor.DataItems
Imports StatusMonitor.Trackers
Imports StatusMonitor.Settings

''' <summary>
'''  Class representing the state of the server with all details and the actual test items and provides methods for updating
'''  items as well as dealing with file operations.
''' </summary>
Partial Public Class ServerStateManager
    Implements IDisposable

#Region "Private Fields"

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Returns a new dictionary with the same keys as m_FireItems and a clone of each value, built
    ''' while holding m_Lock. A missing or empty m_FireItems gives an empty dictionary, and Nothing
    ''' comes back only when an exception was caught.
    ''' </summary>
    Public Function GetFirePanelItems() As Dictionary(Of String, NetworkItem)
        Try
            Dim ItemHash As New Dictionary(Of String, NetworkItem)
            Dim ItemID As String
            Dim Item As NetworkItem
            Dim tempItems As Dictionary(Of String, NetworkItem).Enumerator
            SyncLock m_Lock
                If m_FireItems IsNot Nothing AndAlso m_FireItems.Count > 0 Then
                    tempItems = m_FireItems.GetEnumerator()
                    While tempItems.MoveNext()
                        ItemID = tempItems.Current.Key
                        Item = tempItems.Current.Value.Clone()
                        ItemHash.Add(ItemID, Item)
                    End While
                End If
            End SyncLock
            Return ItemHash
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same copying pattern as GetFirePanelItems, applied to m_HBItems: empty dictionary when there
    ''' is nothing, Nothing only on a caught exception.
    ''' </summary>
    Public Function GetHeartbeatItems() As Dictionary(Of String, NetworkItem)
        Try
            Dim ItemHash As New Dictionary(Of String, NetworkItem)
            Dim ItemID As String
            Dim Item As NetworkItem
            Dim tempItems As Dictionary(Of String, NetworkItem).Enumerator
            SyncLock m_Lock
                If m_HBItems IsNot Nothing AndAlso m_HBItems.Count > 0 Then
                    tempItems = m_HBItems.GetEnumerator()
                    While tempItems.MoveNext()
                        ItemID = tempItems.Current.Key
                        Item = tempItems.Current.Value.Clone()
                        ItemHash.Add(ItemID, Item)
                    End While
                End If
            End SyncLock
            Return ItemHash
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a clone of the stored item, or Nothing when the ID is unknown. A Nothing ItemID
    ''' makes ContainsKey throw, which is caught, so that also yields Nothing. Same behaviour as
    ''' GetTestItem.
    ''' </summary>
    Public Function GetItem(ItemID As String) As TestServer
        Dim Item As TestServer = Nothing
        Try
            SyncLock m_Lock

                If m_Items.ContainsKey(ItemID) Then
                    Item = DirectCast(m_Items(ItemID).Clone(), TestServer)
                End If
            End SyncLock
            Return Item
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps every key in m_Items to the signature held by m_StateTracker, not one computed from the
    ''' item itself. Reading both under m_Lock keeps the key list and the tracker's hashes
    ''' consistent with each other.
    ''' </summary>
    Public Function GetItemHashes() As Dictionary(Of String, String)
        Try
            Dim ItemHash As New Dictionary(Of String, String)
            Dim ItemID, Signature As String
            Dim tempItems As Dictionary(Of String, TestServer).Enumerator
            SyncLock m_Lock
                If m_Items.Count > 0 Then
                    tempItems = m_Items.GetEnumerator()
                    While tempItems.MoveNext()
                        ItemID = tempItems.Current.Key
                        Signature = m_StateTracker.GetTestItemHash(ItemID)
                        ItemHash.Add(ItemID, Signature)
                    End While
                End If
            End SyncLock
            Return ItemHash
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The meaning of StartIndex and Count, and the result for out-of-range values, come entirely
    ''' from m_StateTracker.GetTestItemHashRange; this method only adds the lock and the exception
    ''' fallback.
    ''' </summary>
    Public Function GetItemHashRange(StartIndex As Integer, Count As Integer) As Dictionary(Of String, String)
        Dim ItemHash As Dictionary(Of String, String) = Nothing
        Try
            SyncLock m_Lock
                ItemHash = m_StateTracker.GetTestItemHashRange(StartIndex, Count)
            End SyncLock
            Return ItemHash
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Results follow the order of IDs, and unknown IDs are skipped. Repeated IDs give repeated
    ''' clones, e.g. IDs {"a","x","a"} with only "a" stored returns two separate clones of "a". When
    ''' m_Items is empty the list comes back empty without IDs being read.
    ''' </summary>
    Public Function GetItemsByID(IDs As List(Of String)) As List(Of TestServer)
        Try
            Dim ItemList As New List(Of TestServer)
            Dim Item As TestServer = Nothing
            SyncLock m_Lock
                If m_Items.Count > 0 Then
                    For Each ItemID In IDs
                        If m_Items.ContainsKey(ItemID) Then
                            Item = DirectCast(m_Items(ItemID).Clone(), TestServer)
                            ItemList.Add(Item)
                        End If
                    Next
                End If
            End SyncLock
            Return ItemList
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Empty string when there is no server state, no NetInfo, or an exception was caught.
    ''' </summary>
    Public Function GetLocalIP() As String
        Dim IP As String = ""
        Try
            SyncLock m_Lock
                If m_ServerState IsNot Nothing Then
                    If m_ServerState.NetInfo IsNot Nothing Then
                        IP = m_ServerState.NetInfo.IPAddr
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return IP
    End Function

    ''' <summary>
    ''' Builds a fresh summary from the counters of m_ServerState plus ToolVersion. Returns Nothing
    ''' when no server state exists yet.
    ''' </summary>
    Public Function GetMonitorResponse() As MonitorResponse
        Try
            Dim StateData As MonitorResponse = Nothing
            SyncLock m_Lock
                If m_ServerState IsNot Nothing Then
                    StateData = New MonitorResponse()
                    StateData.Paused = m_ServerState.Paused
                    StateData.MainState = m_ServerState.MainState
                    StateData.TotalItems = m_ServerState.TotalItems
                    StateData.UnknownCount = m_ServerState.UnknownCount
                    StateData.NormalCount = m_ServerState.NormalCount
                    StateData.WarningCount = m_ServerState.WarningCount
                    StateData.FailureCount = m_ServerState.FailureCount
                    StateData.DisabledCount = m_ServerState.DisabledCount
                    StateData.AlarmCount = m_ServerState.AlarmCount
                    StateData.NumFireTests = m_ServerState.NumFireTests
                    StateData.ToolVersion = ToolVersion
                End If
            End SyncLock
            Return StateData
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a clone of NetInfo, or Nothing when the state or NetInfo is missing or the clone
    ''' throws.
    ''' </summary>
    Public Function GetNetInterface() As NetInterface
        Dim NetInf As NetInterface = Nothing
        Try
            SyncLock m_Lock
                If m_ServerState IsNot Nothing AndAlso m_ServerState.NetInfo IsNot Nothing Then
                    NetInf = m_ServerState.NetInfo.Clone()
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return NetInf
    End Function

    ''' <summary>
    ''' Reads the configured interface ID from settings, which can differ from the address reported
    ''' in m_ServerState.NetInfo; empty string when settings are absent.
    ''' </summary>
    Public Function GetNetInterfaceID() As String
        Dim strInterfaceName As String = ""
        Try
            SyncLock m_Lock
                If m_Settings IsNot Nothing AndAlso m_Settings.Network IsNot Nothing Then
                    strInterfaceName = m_Settings.Network.InterfaceID
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return strInterfaceName
    End Function

    ''' <summary>
    ''' Clone of the secure part of the settings, or Nothing when settings or their Secure section
    ''' are missing.
    ''' </summary>
    Public Function GetSecureSettings() As SecureSettings
        Dim SecSettings As SecureSettings = Nothing
        Try
            SyncLock m_Lock
                If m_Settings IsNot Nothing AndAlso m_Settings.Secure IsNot Nothing Then
                    SecSettings = m_Settings.Secure.Clone()
                End If
            End SyncLock
            Return SecSettings
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Clone of m_ServerParams, or Nothing when it is not set.
    ''' </summary>
    Public Function GetServerParams() As ServerParams
        Dim SvrParams As ServerParams = Nothing
        Try
            SyncLock m_Lock
                If m_ServerParams IsNot Nothing Then
                    SvrParams = m_ServerParams.Clone()
                End If
            End SyncLock
            Return SvrParams
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Clone of the whole settings object, Secure included, or Nothing when no settings are loaded.
    ''' </summary>
    Public Function GetServerSettings() As ServerSettings
        Dim Settings As ServerSettings = Nothing
        Try
            SyncLock m_Lock
                If m_Settings IsNot Nothing Then
                    Settings = m_Settings.Clone()
                End If
            End SyncLock
            Return Settings
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Clone of the full server state, or Nothing when none is present.
    ''' </summary>
    Public Function GetServerState() As ServerState
        Dim StateData As ServerState = Nothing
        Try
            SyncLock m_Lock
                If m_ServerState IsNot Nothing Then
                    StateData = m_ServerState.Clone()
                End If
            End SyncLock
            Return StateData
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a cloned state plus clones of the items whose Status is in StateValues. When
    ''' m_ServerState is Nothing the container comes back with State not assigned here and Items
    ''' left as constructed. Items are collected only when the filter is non-empty, items exist and
    ''' the state reports a positive total.
    ''' </summary>
    Public Function GetServerStateWithItems(StateValues As HashSet(Of TestStates)) As StateWithItems(Of TestServer)
        Try
            Dim StateData As New StateWithItems(Of TestServer)
            Dim Item As TestServer
            Dim GetItems As Boolean
            Dim State As TestStates
            SyncLock m_Lock
                If m_ServerState IsNot Nothing Then
                    StateData.State = m_ServerState.Clone()
                    If StateValues IsNot Nothing AndAlso StateValues.Count > 0 AndAlso
                    m_Items.Count > 0 And StateData.State.TotalItems > 0 Then
                        ' Cheap pre-check on the cloned counters before scanning m_Items. For
                        ' example, StateValues {Failure} with a FailureCount of 0 skips the scan
                        ' and returns no items.
                        For Each State In StateValues
                            If StateData.State.GetStateCount(State) > 0 Then
                                GetItems = True
                                Exit For
                            End If
                        Next
                        If GetItems Then
                            Dim ItemsEnumerator = m_Items.GetEnumerator()
                            While ItemsEnumerator.MoveNext()
                                ' Status is read through the TestBase cast, and membership is
                                ' tested against the caller's HashSet for each stored item.
                                State = CType(ItemsEnumerator.Current.Value, TestBase).Status
                                If StateValues.Contains(State) Then
                                    Item = DirectCast(ItemsEnumerator.Current.Value.Clone(), TestServer)
                                    StateData.Items.Add(Item)
                                End If
                            End While
                        End If
                    End If
                End If
            End SyncLock
            Return StateData
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a clone of the item, or Nothing when the ID is absent, is Nothing, or cloning
    ''' throws.
    ''' </summary>
    Public Function GetTestItem(ItemID As String) As TestServer
        Dim Item As TestServer = Nothing
        Try
            SyncLock m_Lock
                If m_Items.ContainsKey(ItemID) Then
                    Item = DirectCast(m_Items(ItemID).Clone(), TestServer)
                End If
            End SyncLock
            Return Item
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Snapshot of the tracker's version and hashes, taken under m_Lock so they describe one
    ''' consistent moment. TotalItems is the live m_Items count, not the TotalItems counter of
    ''' m_ServerState.
    ''' </summary>
    Public Function GetTrackParams() As TrackParams
        Try
            Dim Params As New TrackParams()
            SyncLock m_Lock
                REM Add main changer version to prevent loops
                Params.Version = (CType(m_StateTracker, TrackBase)).Version
                Params.SystemID = m_StateTracker.SystemID
                Params.DeviceHash = m_StateTracker.DeviceHash
                Params.ParamsHash = m_StateTracker.ParamsHash
                Params.StateHash = m_StateTracker.StateHash
                Params.TestHash = m_StateTracker.TestHash
                Params.TotalItems = m_Items.Count
            End SyncLock
            Return Params
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Clone of m_VAlertAPI, or Nothing when it is not set.
    ''' </summary>
    Public Function GetVAlertAPI() As VAlertAPI
        Dim API As VAlertAPI = Nothing
        Try
            SyncLock m_Lock
                If m_VAlertAPI IsNot Nothing Then
                    API = m_VAlertAPI.Clone()
                End If
            End SyncLock
            Return API
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is assigned in four cases: Result False with the current state when the file does
    ''' not read as Valid; Result True with unchanged state when the file yields no tests or none
    ''' pass the checks; Result True with ItemsAdded after a saved import. In a file error state, or
    ''' when CloneItems, the backup or the save fails, this method assigns no result fields.
    ''' </summary>
    Public Function ImportCSVDataFile(TempFileName As String) As FileStateResult
        Dim SvrStateResult As New FileStateResult
        Try
            Dim TestList As List(Of TestServer) = Nothing
            Dim TestItem As TestServer
            Dim ItemsAdded As Integer = 0
            SyncLock m_Lock
                If Not m_ServerState.IsFileErrorState Then
                    Dim Manager = New FileManager()
                    ' TestList starts as Nothing, and the Count check that follows relies on
                    ' ReadImportFile having set it whenever the result is Valid.
                    SvrStateResult.FileResult = Manager.ReadImportFile(TempFileName, m_ServerParams, m_DevTypes, m_ImportMethods, TestList)
                    If SvrStateResult.FileResult <> ReadResults.Valid Then
                        SvrStateResult.Result = False
                        SvrStateResult.State = m_ServerState.Clone()
                    ElseIf TestList.Count = 0 Then
                        SvrStateResult.Result = True
                        SvrStateResult.State = m_ServerState.Clone()
                    Else
                        Dim tempItems As Dictionary(Of String, TestServer) = Nothing
                        ' New items are checked and added against this cloned set, so m_Items
                        ' stays untouched unless the backup and the save both succeed.
                        If Me.CloneItems(tempItems) Then
                            Dim AddList As New List(Of TestServer)
                            Dim MACHashSet As New HashSet(Of String)
                            Dim SigHashSet As New HashSet(Of String)
                            ' Seeds the duplicate sets from existing items: MACs are upper-cased,
                            ' and blank MACs or signatures are not recorded.
                            For Each entry In tempItems
                                TestItem = entry.Value
                                Dim Sig = TestItem.GetSignature()
                                Dim MAC As String = UCase(TestItem.MacAddress)
                                If Not String.IsNullOrWhiteSpace(MAC) AndAlso
                                    Not MACHashSet.Contains(MAC) Then
                                    MACHashSet.Add(MAC)
                                End If
                                If Not String.IsNullOrWhiteSpace(Sig) AndAlso
                                Not SigHashSet.Contains(Sig) Then
                                    SigHashSet.Add(Sig)
                                End If
                            Next
                            ' Each candidate must pass Validate, then have a blank or unused MAC,
                            ' then a non-blank and unused signature, then a usable ID. Sets are
                            ' updated as rows are accepted, so duplicates inside the same file are
                            ' caught too. For example, rows with MAC "aa:bb" and "AA:BB" are both
                            ' upper-cased; the first is accepted and the second rejected.
                            For Each TestItem In TestList
                                Dim bolValid As Boolean = True
                                Dim itemID As String = ""
                                Dim MAC As String = ""
                                Dim NewID As Boolean
                                Dim Sig As String = ""
                                If bolValid AndAlso
                                    Not TestItem.Validate(m_ServerParams, False) Then bolValid = False
                                If bolValid Then
                                    Sig = TestItem.GetSignature()
                                    MAC = UCase(TestItem.MacAddress)
                                End If
                                If bolValid AndAlso Not String.IsNullOrWhiteSpace(MAC) AndAlso
                                MACHashSet.Contains(MAC) Then
                                    bolValid = False
                                End If
                                If bolValid Then
                                    If String.IsNullOrWhiteSpace(Sig) Then
                                        bolValid = False
                                    ElseIf SigHashSet.Contains(Sig) Then
                                        bolValid = False
                                    End If
                                End If
                                If bolValid Then
                                    itemID = TestItem.ItemID
                                    ' An ID that parses as a GUID is kept but rejected if it
                                    ' already exists. Any other ID is replaced by a new lower-case
                                    ' GUID, drawn repeatedly until it is not in tempItems.
                                    NewID = Guid.TryParse(itemID, Nothing)
                                    If NewID Then
                                        If tempItems.ContainsKey(itemID) Then
                                            bolValid = False
                                        End If
                                    Else
                                        Do
                                            itemID = Guid.NewGuid.ToString.ToLower
                                            If Not tempItems.ContainsKey(itemID) Then
                                                TestItem.ItemID = itemID
                                                NewID = True
                                            End If
                                        Loop Until NewID
                                    End If
                                End If
                                If bolValid Then
                                    ' Runtime state is initialised before the item joins tempItems
                                    ' and AddList, and only accepted items are initialised.
                                    TestItem.InitRuntime(True)
                                    tempItems.Add(TestItem.ItemID, TestItem)
                                    AddList.Add(TestItem)
                                    SigHashSet.Add(Sig)
                                    If Not String.IsNullOrWhiteSpace(MAC) Then
                                        MACHashSet.Add(MAC)
                                    End If
                                End If
                            Next
                            ' Nothing passed the checks, so the call succeeds without writing any
                            ' file or changing state.
                            If AddList.Count = 0 Then
                                SvrStateResult.Result = True
                                SvrStateResult.State = m_ServerState.Clone()
                            Else
                                ' AndAlso skips the save when the backup fails. The FileResult,
                                ' hash, active list and result fields below change only when both
                                ' steps succeed.
                                If (CreateBackupConfigFile((BackupTypes.File)) AndAlso
                                    SaveItemsToWorkingFile(tempItems)) Then
                                    m_ServerState.FileResult = ReadResults.Valid
                                    REM Perform a full state hash
                                    m_StateTracker.BuildStateHash(m_ServerState)
                                    AddItemsToActiveList(AddList, ItemsAdded)
                                    ResetEditBackupCount()
                                    SvrStateResult.Result = True
                                    SvrStateResult.ItemsAdded = ItemsAdded
                                    SvrStateResult.State = m_ServerState.Clone()
                                End If
                            End If
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' SyncLock releases m_Lock on the way out, and the result keeps any fields that were
            ' set before the exception.
            Trace.WriteLine(ex.ToString)
        End Try
        Return SvrStateResult
    End Function

    ''' <summary>
    ''' Takes no lock. It passes the name and DataPath to the shared FileManager.IsReservedFile
    ''' check and returns False if that throws.
    ''' </summary>
    Public Function IsReservedFile(FileName As String) As Boolean
        Try
            Return FileManager.IsReservedFile(FileName, DataPath)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return False
    End Function

#End Region


End Class
