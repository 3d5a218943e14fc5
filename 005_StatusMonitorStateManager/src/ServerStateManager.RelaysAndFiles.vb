' Keeps the monitor's relay output in step with test results, pause state and relay settings, and
' loads, backs up and saves the list of monitored items in the data files. Each state change
' happens under m_Lock; a change to relay or server state rebuilds the state hash through
' m_StateTracker, and a relay change also raises RelayStateChanged with a snapshot from
' GetRelayStateEventArgs. Loading reads a status file, repairs missing or duplicate item IDs,
' backs up and rewrites the working file when needed, and then rebuilds the items, state counts,
' work list and heartbeat and fire panel IDs. InitializeFromFiles runs the lookup-table and
' settings initialisers before loading the working file, so m_Settings exists when the load reads
' its heartbeat options. Saving clones the items under the lock and writes them, sorted, outside
' it.
Option Compare Text

Imports System.IO
Imports StatusMonitor
Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports StatusMonitor.Support

Partial Public Class ServerStateManager
    Implements IDisposable

    '   Items definitions --

    'Used for general locking to ensure consistency

    '   --- End of Items

#Region "Relay Handling"

    ''' <summary>
    ''' Returns True only when a pending must-reset flag was actually cleared. Only then is the
    ''' state rehashed and RelayStateChanged raised. Both happen while the lock is still held, so
    ''' handlers see the cleared flag. An exception is traced and the Result reached so far is
    ''' returned.
    ''' </summary>
    Private Function ClearMustResetRelay() As Boolean
        Dim Result As Boolean = False

        Try
            Dim RSEventArgs As RelayStateEventArgs

            SyncLock m_Lock
                If m_ServerState.RelayMustReset Then
                    Result = True
                    m_ServerState.RelayMustReset = False
                    m_StateTracker.BuildStateHash(m_ServerState)

                    RSEventArgs = GetRelayStateEventArgs()
                    RaiseEvent RelayStateChanged(Me, RSEventArgs)
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Copies the three relay fields in one locked block so the snapshot is consistent. It is also
    ''' called from methods that already hold m_Lock, which works because SyncLock is re-entrant for
    ''' the thread that owns the lock.
    ''' </summary>
    Public Function GetRelayStateEventArgs() As RelayStateEventArgs
        Dim Result As New RelayStateEventArgs

        SyncLock m_Lock
            Result.RelayState = m_ServerState.RelayState
            Result.MustReset = m_ServerState.RelayMustReset
            Result.RelayManual = m_ServerState.RelayManual
        End SyncLock

        Return Result
    End Function

    ''' <summary>
    ''' The pause check comes first: a paused monitor always drives the relay off, and through
    ''' SetRelayState that sets the must-reset flag when manual reset is allowed. A Disabled main
    ''' state turns the relay on. In the Result state the relay is turned on only when every item is
    ''' normal or disabled. For example, with TotalItems 10, Normal 8 and Disabled 2 the relay goes
    ''' on; with Normal 7 and Disabled 2 SetRelayState is not called and the relay keeps its state.
    ''' Other main states leave it untouched. Returns True only if SetRelayState reported a change.
    ''' </summary>
    Private Function RefreshRelayState() As Boolean
        Dim Result As Boolean

        Try
            Dim TotalItems As Integer

            SyncLock m_Lock
                If m_ServerState.Paused Then
                    Result = SetRelayState(False)
                Else
                    Select Case m_ServerState.MainState
                        Case TestStates.Disabled
                            Result = SetRelayState(True)
                        Case TestStates.Result
                            TotalItems = m_ServerState.TotalItems

                            ' Guards the empty list: with zero items, 0 + 0 = 0 would otherwise
                            ' match and turn the relay on.
                            If TotalItems > 0 Then
                                If m_ServerState.NormalCount + m_ServerState.DisabledCount = TotalItems Then
                                    Result = SetRelayState(True)
                                End If
                            End If
                    End Select
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Clears the must reset relay state (only clears if the reset is currently set)
    ''' </summary>
    ''' <returns>Result object where the result is True if the state was changed</returns>
    Public Function ResetRelay(ByRef WasChanged As Boolean) As StateResult
        Dim Result As New StateResult

        Try
            WasChanged = False

            ' Result.Result is True when the relay is on and either no reset is pending or the
            ' pending reset was cleared. When the relay is off, Result stays False and WasChanged
            ' stays False, so a reset cannot be acknowledged while the relay is still off.
            SyncLock m_Lock
                If m_ServerState.RelayState Then
                    If Not m_ServerState.RelayMustReset Then
                        Result.Result = True
                    Else
                        WasChanged = ClearMustResetRelay()
                        If WasChanged Then
                            Result.Result = True
                        End If
                    End If
                End If

                ' The clone is taken inside the lock so the returned state matches the decision
                ' above. If an exception occurs first, State is left unset.
                Result.State = m_ServerState.Clone
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Turning the relay off copies RelayManual into RelayMustReset, so in manual mode the relay
    ''' must later be acknowledged through ResetRelay. Turning it on keeps the flag as it is.
    ''' Returns True if either the relay state or the must-reset flag changed, and only then
    ''' rehashes and raises one event. Example: relay on, RelayManual True, reset False;
    ''' SetRelayState(False) turns the relay off and sets the reset flag, returns True and raises a
    ''' single event. Calling it with the current state is still useful when the relay is off,
    ''' because RelayManual is applied to the reset flag again.
    ''' </summary>
    Private Function SetRelayState(NewState As Boolean) As Boolean
        Dim Result As Boolean = False

        Try
            Dim OldState As Boolean
            Dim RemainingReset As Boolean
            Dim OldReset As Boolean
            Dim RSEventArgs As RelayStateEventArgs

            SyncLock m_Lock
                OldState = m_ServerState.RelayState
                OldReset = m_ServerState.RelayMustReset
                RemainingReset = OldReset
                If Not NewState Then
                    'set reset = manual mode
                    RemainingReset = m_ServerState.RelayManual
                    m_ServerState.RelayMustReset = RemainingReset
                Else
                    'Keep reset the same
                End If

                m_ServerState.RelayState = NewState

                If OldState <> NewState Then
                    Result = True
                End If

                If OldReset <> RemainingReset Then
                    Result = True
                End If

                If Result Then
                    m_StateTracker.BuildStateHash(m_ServerState)

                    RSEventArgs = GetRelayStateEventArgs()
                    RaiseEvent RelayStateChanged(Me, RSEventArgs)
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Copies the manual-reset setting into RelayManual and rehashes when it differs. It then
    ''' either reapplies the current relay state, so an off relay picks up a must-reset flag, or
    ''' clears any pending reset when manual reset is no longer allowed. Returns True when anything
    ''' relay-related changed.
    ''' </summary>
    Private Function UpdateRelayStateForSettings() As Boolean
        Dim Result As Boolean = False

        Try
            Dim HasRelays As Boolean
            Dim CanDoManualReset As Boolean
            Dim OldCanDoManualReset As Boolean
            Dim RSEventArgs As RelayStateEventArgs

            SyncLock m_Lock
                HasRelays = m_Settings.Relay.HasRelays
                CanDoManualReset = m_Settings.Relay.CanDoManualReset
                OldCanDoManualReset = m_ServerState.RelayManual

                If OldCanDoManualReset <> CanDoManualReset Then
                    m_ServerState.RelayManual = CanDoManualReset
                    m_StateTracker.BuildStateHash(m_ServerState)
                End If

                ' Example: relay off and manual reset switched from False to True gives
                ' SetRelayState(False), which sets RelayMustReset, returns True and raises one
                ' event. With the relay on, SetRelayState(True) changes nothing and returns False,
                ' so the block below raises the event instead.
                If CanDoManualReset Then
                    'The only thing we change really is the ability to reset the relay
                    'manually or not
                    Result = SetRelayState(m_ServerState.RelayState)
                Else
                    Result = ClearMustResetRelay()
                End If

                ' Without this block, listeners would miss a change to RelayManual alone, because
                ' neither branch above reports it as a change.
                If Not Result Then
                    'Still need to see if the Can Do Manual Reset or Not has changed
                    If OldCanDoManualReset <> CanDoManualReset Then
                        Result = True
                        RSEventArgs = GetRelayStateEventArgs()
                        RaiseEvent RelayStateChanged(Me, RSEventArgs)
                    End If
                End If

            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function

#End Region


    ''' <summary>
    ''' Restarts the edit backup rotation so that the next Edit backup is written to the main edit
    ''' backup name.
    ''' </summary>
    Private Sub ResetEditBackupCount()
        Try
            m_EditBackupCount = 0
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Passes no original name, so in the Case Else branch of the overload the main file backup
    ''' name is never swapped for the secondary one.
    ''' </summary>
    Private Function CreateBackupConfigFile(BackupType As BackupTypes) As Boolean
        Dim Result As Boolean

        Try
            Result = CreateBackupConfigFile(BackupType, "")
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)

            Result = Result
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Copies the working data file into DataPath under a backup name chosen by BackupType. An
    ''' empty DataFile gives False. A missing or zero-length working file gives True without
    ''' copying, because there is nothing to preserve and callers can go on. Only a successful copy
    ''' returns True.
    ''' </summary>
    Private Function CreateBackupConfigFile(BackupType As BackupTypes, OrigFileName As String) As Boolean
        Dim Result As Boolean

        Try
            Dim WorkPath As String
            Dim BackupName As String
            Dim Source As String
            Dim Dest As String

            Result = False

            WorkPath = DataFile     'this is the main file name, backup name is created from this

            If WorkPath.Length > 0 Then
                'First, see if the file exists or if it has data in it
                If Not System.IO.File.Exists(WorkPath) Then
                    Result = True
                Else
                    If My.Computer.FileSystem.GetFileInfo(WorkPath).Length = 0 Then
                        Result = True
                    Else
                        'File exists

                        Select Case BackupType
                            Case BackupTypes.Edit
                                ' Edit backups rotate. With NUM_BACKUP_EDITS = N, counter 0 writes
                                ' the main edit name and counters 1 to N write the secondary name.
                                ' After the copy made at counter N, the counter drops to 0, so the
                                ' sequence is main, N secondary copies, then main again. The
                                ' counter moves only after a successful copy.
                                If m_EditBackupCount > 0 Then
                                    BackupName = FileManager.GetFileName(FileManager.DataFiles.EditBackupSec)
                                Else
                                    BackupName = FileManager.GetFileName(FileManager.DataFiles.EditBackupMain)
                                End If
                            Case BackupTypes.Upgrade
                                BackupName = FileManager.GetFileName(FileManager.DataFiles.UpgradeBackup)
                            Case Else
                                BackupName = FileManager.GetFileName(FileManager.DataFiles.FileBackupMain)
                                ' When the file being loaded has the same file name as the main
                                ' file backup, the secondary name is used so the working file is
                                ' not copied onto a file of that name. Only names are compared,
                                ' not folders. An error here is swallowed and the main name is
                                ' kept.
                                Try
                                    If Not String.IsNullOrWhiteSpace(BackupName) AndAlso
                                               Not String.IsNullOrWhiteSpace(OrigFileName) Then
                                        Dim TempName As String
                                        TempName = IO.Path.GetFileName(OrigFileName)

                                        ' Option Compare Text makes StrComp compare without regard
                                        ' to case here, so names that differ only in letter case
                                        ' still match.
                                        If StrComp(BackupName, TempName) = 0 Then
                                            'Use the secondary - the file being backed up matches the primary filename
                                            BackupName = FileManager.GetFileName(FileManager.DataFiles.FileBackupSec)
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                        End Select

                        ' An empty name from FileManager means no copy is made and Result stays
                        ' False.
                        If BackupName.Length > 0 Then
                            Dim FileObj As New FileManager

                            Source = WorkPath
                            Dest = IO.Path.Combine(DataPath, BackupName)

                            ' The copy is attempted only when DataPath exists or can be created.
                            If FileControl.EnsurePathExists(DataPath) Then
                                'file exists and can be copied
                                If FileControl.CopyFile(Source, Dest) Then
                                    Result = True
                                    If BackupType = BackupTypes.Edit Then
                                        If m_EditBackupCount >= NUM_BACKUP_EDITS Then
                                            m_EditBackupCount = 0
                                        Else
                                            m_EditBackupCount += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)

            Result = Result
        End Try

        Return Result
    End Function

    Public Function LoadItemsFromFile(FileName As String, OrigFileName As String) As FileStateResult
        ' An external file is loaded with IsFromWorking False and SaveAsWorking True. Its items
        ' therefore become the new working file once the backup of the current working file
        ' succeeds.
        Return LoadItemsFromGivenFile(FileName, OrigFileName, False, True)
    End Function

    '   OrigFileName can be empty, it is used to determine which standard backup name to use
    '   based on the loaded file name (it cannot be the same)
    Private Function LoadItemsFromGivenFile(FileName As String, OrigFileName As String, IsFromWorking As Boolean, SaveAsWorking As Boolean) As FileStateResult
        Dim NewItems As List(Of TestServer) = Nothing
        Dim Result As New FileStateResult
        Dim DupIDFile As Dictionary(Of String, TestServer) = Nothing
        Dim Key As String
        Dim NewTypeCounts() As Integer
        Dim TestState As TestStates

        ' Flow: read the file, repair IDs, then under the lock optionally back up and rewrite the
        ' working file. Only after that are the runtime items rebuilt from NewItems. A failed read
        ' or save returns an error before the current items are touched.
        Try
            Dim FileVersion As Integer
            Dim FileMgr As New FileManager
            Dim RResult As ReadResults
            Dim SaveFile As Boolean
            Dim EnableHB As Boolean
            Dim PingFB As Boolean
            Dim CountsChanged As Boolean

            ' ReadStatusFile fills NewItems and FileVersion. Any result other than OK is returned
            ' as FileResult, and the loaded items are left alone.
            RResult = FileMgr.ReadStatusFile(FileName, m_ServerParams, FileVersion, NewItems)

            If RResult = ReadResults.OK Then
                Dim WorkSet As New HashSet(Of String)
                Dim WorkList As New List(Of TestServer)

                DupIDFile = New Dictionary(Of String, TestServer)

                If NewItems.Count > 0 Then
                    Dim CurrItem As TestServer

                    'build a hashset to check for duplicate IDs and find
                    'unused ID items
                    For Each CurrItem In NewItems
                        Key = CurrItem.ItemID
                        If Not String.IsNullOrWhiteSpace(Key) Then
                            WorkSet.Add(Key)
                        End If
                    Next

                    'run through the items, use the working set to test for added IDs
                    'to see we don't duplicate an existing ID
                    Dim Done As Boolean
                    Dim NewGuid As Guid
                    Dim ItemID As String
                    For Each CurrItem In NewItems
                        ' An ID that fails to parse as a GUID is replaced, whether it is
                        ' empty or blank or not a GUID, as is a GUID already used by an earlier
                        ' item. Any other valid GUID keeps its text as read.
                        Done = Guid.TryParse(CurrItem.ItemID, NewGuid) AndAlso
                                   Not DupIDFile.ContainsKey(CurrItem.ItemID)

                        'if we get a dup GUID (or empty), keep making new
                        'GUIDs until we get one that is not in use
                        Do Until Done
                            ' A replacement ID is a new lower-case GUID, regenerated until it is
                            ' absent from WorkSet, and it forces SaveAsWorking so the repaired IDs
                            ' are persisted. Example: if two items share one GUID, the first
                            ' passes because it is not yet in DupIDFile, and the second fails
                            ' ContainsKey and gets a new ID. DupIDFile uses the default ordinal
                            ' string comparer, which Option Compare Text does not affect, so IDs
                            ' that differ only in case are treated as distinct.
                            NewGuid = Guid.NewGuid
                            ItemID = NewGuid.ToString.ToLower
                            If Not WorkSet.Contains(ItemID) Then
                                SaveAsWorking = True        'if we fix a dup, we need to save.  (very rare)
                                CurrItem.ItemID = ItemID
                                WorkSet.Add(ItemID)
                                Done = True
                            End If
                        Loop

                        'Make a list of all items, in original form, for persistent
                        'saving (the NewItems list is changed below)
                        DupIDFile.Add(CurrItem.ItemID, CurrItem)
                    Next

                End If

                'Flag, if true, we try to save the working file when loading (if new from another app/instance)
                If IsFromWorking Then
                    ' When the working file itself is loaded, SaveAsWorking starts False and
                    ' becomes True only through an ID repair. A file version below 5 sets only
                    ' SaveFile, which selects an Upgrade backup below.
                    If SaveAsWorking Then
                        SaveFile = True
                    Else
                        If FileVersion < 5 Then
                            SaveFile = True
                        End If
                    End If
                End If

                SyncLock m_Lock
                    Dim CanSaveWork As Boolean = True   'only save if both steps pass - create backup, save file

                    EnableHB = m_Settings.Heartbeat.EnableHB
                    PingFB = m_Settings.Heartbeat.PingFallback

                    ' The backup is made before the working file is overwritten; reversing the
                    ' order would lose the previous working contents. A backup failure blocks the
                    ' load only when the working file is going to be rewritten. The rewrite saves
                    ' DupIDFile, which holds every read item under its final ID. Any failure skips
                    ' the whole rebuild, leaving the current items in place, and returns
                    ' UnknownError.
                    If SaveAsWorking Or SaveFile Then
                        If CanSaveWork Then
                            Dim BType As BackupTypes

                            '  *** CANNOT backup folder because it will contain the
                            '      backup file name and contents!!!
                            BType = If(SaveFile, BackupTypes.Upgrade, BackupTypes.File)
                            If Not CreateBackupConfigFile(BType, OrigFileName) Then
                                If SaveAsWorking Then
                                    CanSaveWork = False
                                End If
                            End If
                        End If

                        If CanSaveWork Then
                            If SaveAsWorking Then
                                If Not SaveItemsToWorkingFile(DupIDFile) Then
                                    CanSaveWork = False
                                End If
                            End If
                        End If
                    End If

                    If Not CanSaveWork Then
                        Result.FileResult = ReadResults.UnknownError
                    Else
                        Try
                            Try
                                ' These two calls run before the add loop, so the reset and the
                                ' new system ID come before any new item is added to m_Items.
                                ClearRuntimeSettings(False, ReadResults.None)
                                m_StateTracker.GenerateSystemID()

                                If NewItems.Count > 0 Then
                                    Dim CurrItem As TestServer
                                    Dim ItemKey As String
                                    ' MaxTypeCount is the largest TestStates value; ReDim gives
                                    ' that as the upper bound, so each defined status has a slot.
                                    ' The cast assumes an Integer-based enum. The range check
                                    ' below skips statuses outside NoTest to MaxTypeCount for
                                    ' counting, but those items are still loaded.
                                    Dim MaxTypeCount As Integer = DirectCast([Enum].GetValues(GetType(TestStates)), Integer()).Max()

                                    ReDim NewTypeCounts(MaxTypeCount)

                                    Try
                                        For Each CurrItem In NewItems
                                            ' Each item has its own Try, so one bad item is traced
                                            ' without stopping the rest. If m_Items.Add throws,
                                            ' for example on a key already present, the item never
                                            ' reaches WorkList, and the count check below reports
                                            ' UnknownError.
                                            Try
                                                ItemKey = CurrItem.ItemID
                                                TestState = CurrItem.Status

                                                m_Items.Add(ItemKey, CurrItem)

                                                WorkList.Add(CurrItem)

                                                If TestState >= TestStates.NoTest And
                                                       TestState <= MaxTypeCount Then
                                                    NewTypeCounts(TestState) += 1
                                                End If

                                                AdjustFireTest(CurrItem)
                                                AdjustHBItem(CurrItem, True)
                                                AdjustFirePanelItem(CurrItem, True)

                                                ' Only items that use the standard test under the
                                                ' current heartbeat and ping-fallback settings are
                                                ' queued on m_WorkList for processing.
                                                If CurrItem.UseStandardTest(EnableHB, PingFB) Then
                                                    m_WorkList.AddLast(ItemKey)
                                                End If
                                            Catch ex As Exception
                                                Trace.WriteLine(ex.ToString)
                                            End Try
                                        Next
                                    Catch ex As Exception
                                        Trace.WriteLine(ex.ToString)
                                    Finally
                                        ' In Finally so that the tracker, the state counts and the
                                        ' processing signals are updated even if the loop aborts.
                                        ' WorkList holds only the items actually added, not
                                        ' everything read.
                                        m_StateTracker.SaveTestItems(WorkList, True)

                                        'do the count before looking for undefined states
                                        m_ServerState.UpdateStateCounts(NewTypeCounts, CountsChanged)

                                        ' A non-empty work list sets the process signal and raises
                                        ' ProcessNowNeeded, so processing starts at once instead
                                        ' of waiting.
                                        If m_WorkList.Count > 0 Then
                                            'work list should be empty when starting but just in case it isn't, set the process signal
                                            SetProcessSignal(True)
                                            RaiseEvent ProcessNowNeeded(Me, New EventArgs)
                                        End If

                                        ' New heartbeat and fire panel IDs are issued only when
                                        ' items of those kinds were loaded.
                                        If m_HBItems.Count > 0 Then
                                            SetNewHeartbeatID(True)
                                        End If

                                        If m_FireItems.Count > 0 Then
                                            SetNewFirePanelID(True)
                                        End If
                                    End Try
                                End If

                                ' Example: 20 items read and 19 added gives UnknownError, but the
                                ' 19 items stay loaded.
                                If NewItems.Count = WorkList.Count Then
                                    Result.Result = True
                                    Result.FileResult = ReadResults.OK
                                Else
                                    Result.FileResult = ReadResults.UnknownError
                                End If
                            Catch ex As Exception
                                Trace.WriteLine(ex.ToString)

                                Result.FileResult = ReadResults.UnknownError
                            End Try
                        Finally
                            ' Runs even after an error, so TotalItems, FileResult, the main state
                            ' and the hash describe what is actually in m_Items. The log line
                            ' appears only when SaveAsWorking was set.
                            m_ServerState.TotalItems = m_Items.Count

                            m_ServerState.FileResult = Result.FileResult
                            SetMainState()
                            m_StateTracker.BuildStateHash(m_ServerState)

                            Result.ItemsAdded = m_Items.Count
                            Result.State = m_ServerState.Clone

                            If SaveAsWorking Then
                                Common.RaiseLog(Me, New LogEventArgs(LogLevels.Always, LogStyles.M, "New monitor session loaded from saved file"))
                            End If
                        End Try
                    End If
                End SyncLock
            Else
                'Failed to read file, not load it
                Result.FileResult = RResult
            End If
        Catch ex As Exception
            ' A failure after Result.Result was set to True keeps the successful FileResult.
            Trace.WriteLine(ex.ToString)
            If Not Result.Result Then
                Result.FileResult = ReadResults.UnknownError
            End If
        End Try

        Return Result
    End Function

    Private Function LoadItemsFromWorkingFile() As ReadResults
        Dim Result As New FileStateResult

        Try
            ' The working file is passed as its own original name, so in the Case Else backup
            ' branch the main backup name is compared with the working file's name.
            Result = LoadItemsFromGivenFile(DataFile, DataFile, True, False)
        Catch ex As Exception
            Result.FileResult = ReadResults.UnknownError
            Trace.WriteLine(ex.ToString)
        Finally
            ' Repeats the state update even when the inner call threw before its own Finally, so a
            ' failed start-up load still shows in FileResult and the main state. Only FileResult
            ' is returned; InitializeFromFiles tests it with IsFileErrorState.
            SyncLock m_Lock
                m_ServerState.FileResult = Result.FileResult
                SetMainState()
                m_StateTracker.BuildStateHash(m_ServerState)
            End SyncLock
        End Try

        Return Result.FileResult
    End Function

    Public Function SaveItemsToFile(FileName As String, ReplaceReadOnly As Boolean) As Boolean
        Dim Result As Boolean
        Dim ItemSet As Dictionary(Of String, TestServer) = Nothing

        Try
            Result = True

            'keeping state lock time to a minimum, first clone all the items
            'then save them after the lock is released
            SyncLock m_Lock
                If Not CloneItems(ItemSet) Then
                    Result = False
                End If
            End SyncLock

            'now save the cloned set
            If Result AndAlso
                       Not SaveItemsToGivenFile(FileName, ReplaceReadOnly, ItemSet) Then
                Result = False
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Result = False
        End Try

        Return Result
    End Function

    Private Function SaveItemsToGivenFile(FileName As String, ReplaceReadOnly As Boolean, ItemSet As Dictionary(Of String, TestServer)) As Boolean
        Dim Result As Boolean

        Try
            ' Items are written in the order given by TestBaseSorter with m_DevTypes, not in
            ' dictionary order. A Nothing ItemSet throws here and the method returns False.
            Dim Comparer As New StatusMonitor.Support.TestBaseSorter
            Dim ItemList As List(Of TestServer)
            Dim FileMgr As FileManager

            Comparer.DevTypes = m_DevTypes
            ItemList = ItemSet.Values.ToList
            ItemList.Sort(Comparer)

            FileMgr = New FileManager
            Result = FileMgr.WriteStatusFile(FileName, ReplaceReadOnly, ItemList)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Result = False
        End Try

        Return Result
    End Function

    Private Function SaveItemsToWorkingFile(ItemSet As Dictionary(Of String, TestServer)) As Boolean
        Dim Result As Boolean

        Try
            Dim FileName As String = DataFile

            ' Called during a load while m_Lock is held, with the repaired DupIDFile set rather
            ' than clones of m_Items, so the working file matches what is about to be loaded.
            Result = SaveItemsToGivenFile(FileName, True, ItemSet)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Result = False
        End Try

        Return Result
    End Function

#Region "Initialization Functions"
    Public Function InitializeFromFiles() As Boolean
        Dim Result As Boolean

        Try
            ' Every step runs even after an earlier one fails, and any failure makes the overall
            ' result False. InitializeServerSettings always leaves m_Settings set before the
            ' working-file load reads its heartbeat options.
            Result = True

            If Not InitializeMonitorID() Then
                Result = False
            End If

            If Not InitializeDeviceTypes() Then
                Result = False
            End If

            If Not InitializeImportMethods() Then
                Result = False
            End If

            If Not InitializeVAlertAPI() Then
                Result = False
            End If

            If Not InitializeServerSettings() Then
                Result = False
            End If

            If FileValidation.IsFileErrorState(LoadItemsFromWorkingFile()) Then
                Result = False
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Result = False
        End Try

        Return Result
    End Function

    Private Function InitializeServerSettings() As Boolean
        Dim Result As Boolean

        Dim FileName As String
        Dim FileMgr As FileManager
        Dim UsePass As String = ""
        Dim LoadPass As String = ""

        Try
            Result = True

            FileMgr = New FileManager

            ' The password file and the settings file are each read in their own Try, so a failure
            ' in one does not skip the other. Both are read from DataPath with CryptoPhrase.
            SyncLock m_Lock
                Try
                    FileName = FileManager.GetFileName(FileManager.DataFiles.MonitorInfo)
                    If FileName.Length = 0 Then
                        Result = False
                    Else
                        FileName = IO.Path.Combine(DataPath, FileName)

                        If FileMgr.ReadPasswordFile(FileName, CryptoPhrase, LoadPass) Then
                            UsePass = LoadPass
                        Else
                            Result = False
                        End If
                    End If
                Catch ex As Exception
                    Result = False
                    Trace.WriteLine(ex.ToString)
                End Try

                Try
                    FileName = FileManager.GetFileName(FileManager.DataFiles.Settings)
                    If FileName.Length = 0 Then
                        Result = False
                    Else
                        FileName = IO.Path.Combine(DataPath, FileName)
                        If Not FileMgr.ReadSettingsFile(FileName, m_ServerParams, CryptoPhrase, m_Settings) Then
                            Result = False
                        End If
                    End If
                Catch ex As Exception
                    Result = False
                    Trace.WriteLine(ex.ToString)
                Finally
                    ' Runs even after a failed read. It creates default settings if none were
                    ' loaded, applies the loaded password (or UsePass's initial value), validates
                    ' against m_ServerParams and applies the settings to the state. A False result
                    ' therefore still leaves usable settings in place.
                    If m_Settings Is Nothing Then
                        m_Settings = New ServerSettings
                    End If

                    m_Settings.Secure.Password = UsePass
                    m_Settings.Secure.UseCurrent = False    'use last, not current

                    'now we validate the settings to ensure correctness for all settings
                    m_Settings.Validate(m_ServerParams)
                    InitStateFromSettings()
                End Try
            End SyncLock
        Catch ex As Exception
            Result = False
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function

    Private Function InitializeDeviceTypes() As Boolean
        Dim Result As Boolean = False
        Dim FileName As String

        Try
            SyncLock m_Lock
                Try
                    ' The existing dictionary is cleared and refilled rather than replaced. Device
                    ' types are read from the application folder, not DataPath.
                    If m_DevTypes Is Nothing Then
                        m_DevTypes = New Dictionary(Of Integer, DeviceType)
                    Else
                        m_DevTypes.Clear()
                    End If

                    'Read the file and fill the list
                    FileName = FileManager.GetFileName(FileManager.DataFiles.DeviceTypes)
                    If FileName.Length > 0 Then
                        FileName = IO.Path.Combine(My.Application.Info.DirectoryPath, FileName)
                        Dim FileObj As New FileManager
                        If FileObj.ReadDeviceTypes(FileName, m_ServerParams, m_DevTypes) Then
                            Result = True
                        End If
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    ' The device hash is rebuilt even when reading fails, so it matches whatever
                    ' the dictionary holds, whether empty or partly filled. Result is True only
                    ' when the read succeeds.
                    m_StateTracker.BuildDeviceHash(m_DevTypes)
                End Try
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function

    Private Function InitializeImportMethods() As Boolean
        Dim Result As Boolean = False
        Dim FileName As String

        Try
            SyncLock m_Lock
                ' Same pattern as device types, from the application folder, but with no inner Try
                ' and no hash. An exception goes to the outer Catch and may leave the dictionary
                ' partly filled.
                If m_ImportMethods Is Nothing Then
                    m_ImportMethods = New Dictionary(Of Integer, ImportMethodData)
                Else
                    m_ImportMethods.Clear()
                End If

                FileName = FileManager.GetFileName(FileManager.DataFiles.ImportMethods)
                If FileName.Length > 0 Then
                    FileName = IO.Path.Combine(My.Application.Info.DirectoryPath, FileName)
                    Dim FileObj As New FileManager
                    If FileObj.ReadImportMethods(FileName, m_ServerParams, m_ImportMethods) Then
                        Result = True
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function


#End Region


End Class
