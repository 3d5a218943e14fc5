' Runs the server state manager's monitor identity and data loading, its settings persistence, a
' shared work list of test item IDs that worker threads draw from, and a background results thread
' that applies queued test results to the stored items. The work list, item table, settings and
' the state flags are all guarded by m_Lock; m_ProcessSignal tells workers that the work list has
' something to test, and m_ResultsSignal wakes the results thread. Workers call GetNextTestItem to
' take a clone of the next eligible item, then SetItemComplete, and hand results back through
' AddTestResult. Results are only accepted after StartTestResultsManager has started the results
' thread, and StopTestResultsManager halts it and discards anything still queued. A small XOR and
' Base64 string helper class follows the manager.
Imports System.Threading
Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports StatusMonitor.Support
Imports StatusMonitor.Trackers

Partial Public Class ServerStateManager
    Implements IDisposable

#Region "Private Members"

#End Region

#Region "Internal Methods"

    ''' <summary>
    ''' Returns True only when the stored monitor ID file name is known, the existing ID reads back
    ''' and any needed rewrite succeeds. MonitorID is still set on the False paths: for example, a
    ''' failed read leaves strID empty, Guid.TryParse fails, and a fresh ID is generated and written
    ''' while the result stays False because of the read.
    ''' </summary>
    Private Function InitializeMonitorID() As Boolean

        Dim objGuid As Guid
        Dim objMgr As FileManager

        Try

            InitializeMonitorID = True
            objMgr = New FileManager
            Dim strFile As String
            Dim strID As String
            SyncLock m_Lock

                'Read the existing monitor ID if there is one
                strID = String.Empty
                strFile = FileManager.GetFileName(FileManager.DataFiles.MonitorID)
                If String.IsNullOrWhiteSpace(strFile) Then
                    InitializeMonitorID = False
                Else
                    strFile = IO.Path.Combine(DataPath, strFile)
                    ' A read failure is recorded here but does not stop the code below from
                    ' replacing the ID and writing the new value to the same path.
                    If Not objMgr.ReadMonitorID(strFile, CryptoPhrase, strID) Then InitializeMonitorID = False
                End If

                'Create and save a new monitor ID when the existing one is not valid
                If Guid.TryParse(strID, objGuid) Then
                    MonitorID = strID
                Else
                    ' A new ID is stored in lowercase, so a freshly written file and the in-memory
                    ' value use the same casing.
                    MonitorID = Guid.NewGuid.ToString.ToLower
                    ' With no file name the new ID exists only in memory for this run, so a
                    ' different ID will be generated on the next start.
                    If String.IsNullOrWhiteSpace(strFile) Then
                        InitializeMonitorID = False
                    ElseIf Not objMgr.WriteMonitorID(strFile, CryptoPhrase, MonitorID) Then
                        InitializeMonitorID = False
                    End If
                End If

            End SyncLock

        Catch ex As Exception
            InitializeMonitorID = False
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

    ''' <summary>InitializeVAlertAPI is used to load data from internal and external storage for VAlert API access</summary>
    Private Function InitializeVAlertAPI() As Boolean

        Dim strNew As String
        Dim strOld As String
        Dim strLocal As String
        Dim objMgr As FileManager

        Try

            InitializeVAlertAPI = True
            objMgr = New FileManager
            SyncLock m_Lock

                'Init local and existing values
                strLocal = String.Empty
                ' The collection is rebuilt from empty on every call, so entries loaded by an
                ' earlier call are discarded before the two files are merged again.
                m_VAlertAPI = New VAlertAPI

                'Get existing address filename
                strNew = FileManager.GetFileName(FileManager.DataFiles.VAlertAPI)
                ' No file name means no merge at all; the result is False and m_VAlertAPI stays as
                ' the empty collection created above.
                If strNew.Length = 0 Then
                    InitializeVAlertAPI = False
                Else

                    'Merge existing with current data
                    For intPass As Integer = 1 To 2

                        'Get new list of addresses when on the 2nd interation
                        strOld = strLocal
                        ' Pass 1 merges the copy stored beside the application, pass 2 the copy in
                        ' DataPath, so the DataPath entries are always merged after the
                        ' application copy.
                        If intPass = 1 Then
                            strLocal = IO.Path.Combine(My.Application.Info.DirectoryPath, strNew)
                        Else
                            strLocal = IO.Path.Combine(DataPath, strNew)
                        End If

                        'When a valid file exists, merge it with the current collection
                        If StrComp(strLocal, strOld, CompareMethod.Text) <> 0 Then
                            ' StrComp with text comparison skips pass 2 when DataPath resolves to
                            ' the same path as the application folder regardless of case, so one
                            ' file is never merged twice; a failed merge on either pass makes the
                            ' result False without stopping the other pass.
                            If objMgr.MergeVAlertAPI(strLocal, m_VAlertAPI) = False Then InitializeVAlertAPI = False
                        End If
                    Next
                End If

            End SyncLock

        Catch ex As Exception
            InitializeVAlertAPI = False
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Writes the password file and the settings file to temporary files first and copies them over
    ''' the live files in DataPath only after both writes succeed, so a failed write leaves the live
    ''' files untouched. The password file is handled before the settings file, and the Finally
    ''' block deletes both temporary files on every path.
    ''' </summary>
    Private Function SaveSecureSettings(ByVal SecureVals As SecureSettings) As Boolean

        Const strHdr As String = ""
        Dim strInfoTemp As String = strHdr
        Dim strSettingsTemp As String = strHdr
        Dim strInfoMgr As String
        Dim strSettingsMgr As String

        Try

            'Initialize the function result
            SaveSecureSettings = True
            ' Returning here still runs the Finally block, so the temporary-path variables must
            ' already hold a value.
            If SecureVals Is Nothing Then Return False

            'Save Password
            Dim objMgr As FileManager
            Dim objSettings As ServerSettings

            SyncLock m_Lock

                objMgr = New FileManager()
                ' The new secure values go into a clone, so m_Settings itself is not changed by
                ' this method; only the files on disk are.
                objSettings = m_Settings.Clone()
                objSettings.Secure = SecureVals

                ' GetTempFileName creates each temporary file on disk, which is why the Finally
                ' block removes both whether or not they were written to.
                strInfoTemp = IO.Path.GetTempFileName()
                strSettingsTemp = IO.Path.GetTempFileName()
                strInfoMgr = FileManager.GetFileName(FileManager.DataFiles.MonitorInfo)
                strSettingsMgr = FileManager.GetFileName(FileManager.DataFiles.Settings)

                If SaveSecureSettings Then
                    ' A missing file name for either target marks the save as failed, and each
                    ' later step is gated on the result so nothing is written or copied.
                    If strInfoMgr.Length = 0 Then
                        SaveSecureSettings = False
                    Else
                        strInfoMgr = IO.Path.Combine(DataPath, strInfoMgr)
                    End If
                End If
                If SaveSecureSettings Then
                    If strSettingsMgr.Length = 0 Then
                        SaveSecureSettings = False
                    Else
                        strSettingsMgr = IO.Path.Combine(DataPath, strSettingsMgr)
                    End If
                End If

                'Delete and rewrite files as necessary
                If SaveSecureSettings AndAlso SecureVals.Password.Length > 0 AndAlso objMgr.WritePasswordFile(strInfoTemp, CryptoPhrase, SecureVals.Password) = False Then
                    SaveSecureSettings = False
                End If
                ' The settings file is written from the clone that carries the new secure values,
                ' using m_ServerParams and CryptoPhrase.
                If SaveSecureSettings AndAlso objMgr.WriteSettingsFile(strSettingsTemp, m_ServerParams, CryptoPhrase, objSettings) = False Then
                    SaveSecureSettings = False
                End If

                'Save changes to disk if possible
                If SaveSecureSettings Then

                    'Save password to disk if used otherwise delete old file
                    If SecureVals.Password.Length > 0 Then
                        ' A failed password copy blocks the settings copy below, because that copy
                        ' is also gated on the result.
                        If FileControl.CopyFile(strInfoTemp, strInfoMgr) = False Then
                            SaveSecureSettings = False
                        End If
                    Else
                        ' With no password set, the old password file is removed so it cannot stay
                        ' on disk beside settings that no longer use it.
                        If FileControl.RemoveFile(strInfoMgr) = False Then
                            SaveSecureSettings = False
                        End If
                    End If
                End If

                'Overwrite settings file
                If SaveSecureSettings AndAlso FileControl.CopyFile(strSettingsTemp, strSettingsMgr) = False Then
                    SaveSecureSettings = False
                End If
            End SyncLock

        Catch ex As Exception
            SaveSecureSettings = False
            Trace.WriteLine(ex.ToString)

        Finally
            FileControl.RemoveFile(strInfoTemp)
            FileControl.RemoveFile(strSettingsTemp)
        End Try

    End Function

    ''' <summary>
    ''' Moves an item to the front of the work list so it is tested next. Every queued copy of its
    ''' ID is removed first; the ID is added back only when the item still uses the standard test
    ''' under the current heartbeat settings, and then the process signal is set and
    ''' ProcessNowNeeded is raised while m_Lock is still held. Returns True for any item with a
    ''' valid ID, even when it was only removed.
    ''' </summary>
    Private Function PromoteInWorkList(ByVal Item As TestServer) As Boolean

        Try

            Dim blnPromoted As Boolean = False
            Dim strItemID As String
            Dim blnAllow As Boolean
            Dim blnAlert As Boolean

            SyncLock m_Lock

                'Make sure there is a valid item
                If Item Is Nothing OrElse Not Item.HasValidID Then Return blnPromoted
                Dim blnDone As Boolean = False
                strItemID = Item.ItemID

                'Remove the selected server from the work list regardless if there is more than one copy performing the same function
                While Not blnDone
                    ' LinkedList.Remove(value) deletes only the first matching node, so the loop
                    ' repeats until no copy of the ID is left.
                    If Not m_WorkList.Remove(strItemID) Then blnDone = True
                End While

                'Check if the item uses the standard test
                blnAllow = m_Settings.Heartbeat.EnableHB
                blnAlert = m_Settings.Heartbeat.PingFallback
                ' The same two heartbeat flags decide eligibility here and in GetNextTestItem, so
                ' an item that is not re-added here would also be dropped there.
                If Item.UseStandardTest(blnAllow, blnAlert) Then

                    'Add the target back to the front of the queue
                    m_WorkList.AddFirst(strItemID)
                    SetProcessSignal(True)
                    RaiseEvent ProcessNowNeeded(Me, New EventArgs)
                End If
                blnPromoted = True

            End SyncLock

            Return blnPromoted

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try

    End Function

#End Region

#Region "Work Queue Processing Methods"

    ''' <summary>
    ''' Walks the work list from the front and returns a clone of the first eligible item, or
    ''' Nothing. Entries with a blank ID, an ID missing from m_Items, or an item that no longer uses
    ''' the standard test are removed as they are met. IDs listed in ActiveItems are skipped but
    ''' stay where they are. For example, with the list A, B, C where A is active and B eligible: A
    ''' is skipped, B is cloned and moved to the end, giving A, C, B.
    ''' </summary>
    Public Function GetNextTestItem(ByVal ActiveItems() As String) As TestServer

        GetNextTestItem = Nothing
        Dim strItemID As String
        Dim blnMatch As Boolean
        Dim blnStdTest As Boolean
        Dim blnPingFallback As Boolean
        Dim blnFound As Boolean
        Dim objNode As LinkedListNode(Of String)
        Dim objNext As LinkedListNode(Of String)

        SyncLock m_Lock

            'Process all items in the queue
            Try
                If m_WorkList.Count > 0 Then
                    blnStdTest = m_Settings.Heartbeat.EnableHB
                    blnPingFallback = m_Settings.Heartbeat.PingFallback

                    objNode = m_WorkList.First
                    While GetNextTestItem Is Nothing And objNode IsNot Nothing

                        'Check the current work item
                        blnMatch = False
                        ' The next node is saved before any removal, because a node taken out of
                        ' the list no longer links to its neighbour.
                        objNext = objNode.Next
                        strItemID = objNode.Value
                        If Not String.IsNullOrWhiteSpace(strItemID) AndAlso m_Items.ContainsKey(strItemID) AndAlso m_Items(strItemID).UseStandardTest(blnStdTest, blnPingFallback) Then blnMatch = True
                        If Not blnMatch Then
                            ' Items that are no longer tested by this queue are removed for good;
                            ' they return only through PromoteInWorkList or other code that adds
                            ' to the list.
                            m_WorkList.Remove(objNode)

                        Else
                            'Check if the active list has this item
                            If ActiveItems IsNot Nothing AndAlso ActiveItems.Contains(strItemID) Then blnMatch = False
                            ' An item another thread is already testing is left in place and the
                            ' walk moves on to the next node.
                            If blnMatch Then

                                'Return either the object found or skip over an active item
                                m_Items(strItemID).LastWasManual = False
                                ' LastWasManual is cleared on the stored item before cloning, so
                                ' both the stored item and the clone handed to the worker carry
                                ' False; the worker gets a copy rather than the shared object.
                                GetNextTestItem = DirectCast(m_Items(strItemID).Clone, TestServer)

                                'The worklist object needs to be shifted to the end of the line
                                If objNext Is Nothing Then
                                    ' A match on the last node stays where it is; blnFound then
                                    ' makes the Finally block reset the process signal.
                                    blnFound = True
                                Else

                                    'Some parallel processes allow the same object name to be processed by different threads
                                    'The current object must be shifted to the end of the line or two or more threads may process the same object
                                    m_WorkList.Remove(objNode)
                                    ' Moving the ID to the end stops a second thread from picking
                                    ' the same item on its next call and rotates testing through
                                    ' the list.
                                    m_WorkList.AddLast(strItemID)
                                End If
                            End If
                        End If

                        'Set the next item in case this one was skipped
                        If GetNextTestItem Is Nothing Then
                            ' The walk ends once an item is found, so only nodes in front of the
                            ' match can be removed on this call.
                            objNode = objNext
                        End If
                    End While
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)

            Finally
                ' The signal is reset when nothing was eligible or the match was the last node;
                ' after a match that was moved to the end it stays set, so other workers keep
                ' drawing from the list.
                If blnFound Or GetNextTestItem Is Nothing Then SetProcessSignal(False)
            End Try
        End SyncLock

    End Function

    ''' <summary>
    ''' Called by a worker after finishing an item: the process signal is set again while the work
    ''' list has entries and reset once it is empty.
    ''' </summary>
    Public Sub SetItemComplete()

        Try

            SyncLock m_Lock

                If m_WorkList.Count > 0 Then
                    SetProcessSignal(True)
                Else
                    SetProcessSignal(False)
                End If

            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' A True request only sets the signal when the server is not paused, so while paused it leaves
    ''' the signal as it was; a False request always resets it. SyncLock re-enters, so callers that
    ''' already hold m_Lock can call this.
    ''' </summary>
    Private Sub SetProcessSignal(ByVal value As Boolean)

        Try

            SyncLock m_Lock
                If value Then
                    If Not m_ServerState.Paused Then m_ProcessSignal.Set()
                Else
                    m_ProcessSignal.Reset()
                End If
            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region

    Public Function AddTestResult(ByVal Item As BaseTestResult) As Boolean
        ' Accepts the result whether or not the item needs it and leaves it queued until the
        ' results thread next wakes.
        Return AddTestResult(Item, False, False)
    End Function

    Public Function AddTestResult(ByVal Item As BaseTestResult, ByVal MustBeNeeded As Boolean) As Boolean
        ' Same as the full overload without waking the results thread.
        Return AddTestResult(Item, MustBeNeeded, False)
    End Function

    ''' <summary>
    ''' Queues a test result for the results thread and returns True only when it was queued.
    ''' Results are refused while the manager is stopped or its thread is not running. When
    ''' MustBeNeeded is set and the result does not force notification, it is kept only if its item
    ''' is in m_Items and NeedsBaseTestResult accepts it, so a result for an unknown item returns
    ''' False. ProcessNow wakes the results thread at once; otherwise the result waits for the next
    ''' signal or the ten-second wait in ProcessTestResults.
    ''' </summary>
    Public Function AddTestResult(ByVal Item As BaseTestResult, ByVal MustBeNeeded As Boolean, ByVal ProcessNow As Boolean) As Boolean

        Dim blnIsNeeded As Boolean
        Dim objTestItem As TestServer = Nothing

        Try
            If Item Is Nothing OrElse Not (m_ResultsActive And Not m_StopSignal.Stopped) Then Return False
            If m_ResultsThread Is Nothing OrElse Not m_ResultsThread.IsAlive Then Return False

            If Item.ForceNotify Or Not MustBeNeeded Then
                blnIsNeeded = True
            Else

                'Check if the result is from a test that is currently queued
                If m_Items.TryGetValue(Item.ItemID, objTestItem) Then
                    If objTestItem IsNot Nothing Then blnIsNeeded = objTestItem.NeedsBaseTestResult(Item)
                End If
            End If

            'Add result to the queue
            If blnIsNeeded AndAlso (m_ResultsActive And Not m_StopSignal.Stopped) Then
                ' The active and stop flags are checked a second time just before enqueuing, since
                ' the manager can be stopped while the item lookup runs.
                m_ResultsQueue.Enqueue(Item)
                AddTestResult = True
                If ProcessNow Then m_ResultsSignal.Set()
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Wakes the results thread so results queued without ProcessNow are handled without waiting
    ''' for its timeout.
    ''' </summary>
    Public Sub NotifyForTestResults()

        Try
            m_ResultsSignal.Set()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#Region "Internal Methods"

#Region "Results Queue Manager"

    ''' <summary>
    ''' Drains the results queue in batches. Each batch runs under m_Lock and applies results to
    ''' their stored items until the queue is empty, a stop is signalled, MAX_RESULTS_NOTIFY changed
    ''' items have been collected, or MAX_RESULTS_PROCESS results have been dequeued. The batch's
    ''' changes are then raised as a single TestResultMultiChanged event after the lock is released,
    ''' and the outer loop starts the next batch.
    ''' </summary>
    Private Sub ProcessResultsQueue()
        Const EMPTY As String = ""

        Dim strItemID As String
        Dim blnDone As Boolean
        Dim blnNotifyNeeded As Boolean
        Dim blnItemChanged As Boolean
        Dim blnStateChanged As Boolean
        Dim blnHasRelayFailure As Boolean
        Dim intMultiNotifyCount As Integer
        Dim intMultiQueueCount As Integer
        Dim intNotifyNeeded As Integer
        Dim intNotifyAllowed As Integer
        Dim blnEverNotified As Boolean

        Dim blnLastNotify As Boolean
        Dim blnItemCompare As Boolean
        Dim blnHasStandardTest As Boolean
        Dim blnHasPingFallback As Boolean
        Dim enmOldStatus As TestStates
        Dim enmNewStatus As TestStates
        Dim enmOldFlag As TestResults
        Dim enmNewFlag As TestResults
        Dim objTestItem As TestServer
        Dim objQueueItem As BaseTestResult
        Dim objMultiArgs As TestResultMultiArgs
        Dim objEventArgs As TestResultEventArgs
        Dim objOldEventData As FirePanelData

        Try

            'Loop until stop is signalled or the queue is empty
            While Not blnDone

                'Setup for the current cycle
                blnNotifyNeeded = False
                ' These flags and counters belong to one batch, so each batch reports and limits
                ' only its own results.
                blnHasRelayFailure = False
                blnStateChanged = False
                intMultiNotifyCount = 0
                intMultiQueueCount = 0

                'Stop checks
                If m_StopSignal.Stopped Then
                    blnDone = True
                ElseIf m_ResultsQueue.Count = 0 Then
                    blnDone = True

                Else

                    SyncLock m_Lock

                        'Set a basic argument object just in case
                        objMultiArgs = New TestResultMultiArgs
                        ' The arguments object is created before any result is read, so the
                        ' end-of-batch code always has a list to inspect even if nothing is added
                        ' to it.
                        objMultiArgs.RequestID = EMPTY
                        objMultiArgs.LiveTestResult = True
                        blnHasStandardTest = m_Settings.Heartbeat.EnableHB
                        blnHasPingFallback = m_Settings.Heartbeat.PingFallback
                        While Not blnDone

                            Try
                                'Get current item status
                                blnItemCompare = False
                                blnLastNotify = False
                                blnItemChanged = False
                                objTestItem = Nothing
                                objQueueItem = Nothing

                                'Stop checks
                                If m_StopSignal.Stopped Then
                                    blnDone = True
                                ElseIf m_ResultsQueue.Count = 0 Then
                                    blnDone = True

                                Else
                                    'Get the next item in the queue
                                    objQueueItem = m_ResultsQueue.Dequeue()
                                    ' Every dequeued entry counts toward MAX_RESULTS_PROCESS,
                                    ' including empty entries and results that are ignored below.
                                    intMultiQueueCount += 1

                                    'Make sure there is a valid item
                                    If objQueueItem IsNot Nothing Then
                                        strItemID = objQueueItem.ItemID

                                        'The item ID is known, find the item in the list of items
                                        If m_Items.TryGetValue(strItemID, objTestItem) Then

                                            'Check if the item is active and can be updated
                                            If objTestItem.TestAllowed AndAlso Not objTestItem.UseStandardTest(blnHasStandardTest, blnHasPingFallback) AndAlso objTestItem.NeedsBaseTestResult(objQueueItem) Then

                                                ' Only items that are allowed to run, are not
                                                ' covered by the standard test and still need this
                                                ' result are updated; any other result is dropped
                                                ' without changing its item.
                                                Try
                                                    'Store the state for item specific notification
                                                    enmOldStatus = objTestItem.Status
                                                    enmOldFlag = objTestItem.Result
                                                    blnEverNotified = objTestItem.EverNotified
                                                    ' The old status, result, notified flag and fire
                                                    ' panel data are captured before the new result is
                                                    ' applied, so every change check below compares
                                                    ' against them.
                                                    objOldEventData = objTestItem.FirePanelParams

                                                    'Clear the work thread items
                                                    objTestItem.Result = objQueueItem.Result
                                                    objTestItem.MonitorParams = Nothing
                                                    objTestItem.ExtSuperParams = Nothing
                                                    objTestItem.FirePanelParams = objQueueItem.FirePanelParams
                                                    objTestItem.LastWasManual = False
                                                    objTestItem.LastChecked = DateTime.Now
                                                    ' Status is read again after the new result and fire
                                                    ' panel data are applied, and the old and new pairs
                                                    ' decide whether the item changed.
                                                    enmNewStatus = objTestItem.Status
                                                    enmNewFlag = objTestItem.Result

                                                    'Check for changes
                                                    If enmOldFlag <> enmNewFlag Then blnItemChanged = True
                                                    If enmOldStatus <> enmNewStatus Then
                                                        blnItemChanged = True
                                                        blnStateChanged = True
                                                        ' The server state's per-status counts are moved
                                                        ' from the old status to the new one, keeping its
                                                        ' totals in step with the stored items.
                                                        m_ServerState.ChangeStateCount(enmOldStatus, enmNewStatus)
                                                    End If

                                                    'Check firepanel data
                                                    If Not blnItemChanged AndAlso Not objTestItem.FirePanelParamsMatch(objOldEventData) Then
                                                        ' Fire panel data is compared only when nothing else
                                                        ' has changed, since one difference is enough to
                                                        ' mark the item.
                                                        blnItemChanged = True
                                                    End If

                                                    'Check notify flags
                                                    If objTestItem.NotifyRequired() = False Then
                                                        ' When no notification is required the failure
                                                        ' tracking starts over; clearing a notify stamp
                                                        ' counts as a change so the tracker saves it.
                                                        objTestItem.FailCount = 0
                                                        objTestItem.FailNotified = False
                                                        If objTestItem.NotifyStamp <> String.Empty Then
                                                            objTestItem.NotifyStamp = String.Empty
                                                            blnItemChanged = True
                                                        End If
                                                        'Reset the 'EverNotified' flags when a good status occurs
                                                        If enmNewStatus = TestStates.Good Then objTestItem.EverNotified = False

                                                    Else
                                                        'Reset the fail and fail Notified count on new results states
                                                        If enmOldStatus <> enmNewStatus OrElse enmOldFlag <> enmNewFlag Then
                                                            ' A new status or result clears FailNotified so the
                                                            ' new failing state can notify again; FailCount is
                                                            ' kept when the old status was Unknown, so failures
                                                            ' counted before an Unknown state carry on.
                                                            objTestItem.FailNotified = False
                                                            If enmOldStatus <> TestStates.Unknown Then
                                                                objTestItem.FailCount = 0
                                                            End If
                                                        End If

                                                        'Check for notification
                                                        If objTestItem.FailNotified = False Then
                                                            blnNotifyNeeded = True
                                                            ' FailCount rises by one per failing result but
                                                            ' never past FailsBeforeNotify: with a limit of 2 it
                                                            ' goes 0, 1, 2 and then stays at 2.
                                                            intNotifyNeeded = objTestItem.FailCount
                                                            intNotifyAllowed = m_Settings.Ctrl.FailsBeforeNotify
                                                            If intNotifyNeeded < intNotifyAllowed Then intNotifyNeeded += 1
                                                            objTestItem.FailCount = intNotifyNeeded

                                                            'Special case for two-fail items
                                                            'Firepanel needs two cycles to check that the device has failed
                                                            If Not objQueueItem.ForceNotify AndAlso
                                                           objTestItem.IsFirePanelTest AndAlso
                                                           enmNewFlag = TestResults.FirePanel Then
                                                                ' Only a fire panel result without ForceNotify waits
                                                                ' for the count: with a limit of 2 the first failure
                                                                ' gives a count of 1 and is suppressed, and the
                                                                ' second reaches 2 and notifies. Other failing tests
                                                                ' notify on their first unnotified failure whatever
                                                                ' the count.
                                                                If intNotifyNeeded < intNotifyAllowed Then blnNotifyNeeded = False
                                                            End If
                                                        End If

                                                        If blnNotifyNeeded Then
                                                            'Set the notify flag
                                                            blnEverNotified = True
                                                            blnItemChanged = True
                                                            objTestItem.FailNotified = True
                                                            objTestItem.EverNotified = True
                                                            objTestItem.SetLastNotified(DateTime.Now)
                                                            If objTestItem.Status <> TestStates.OutOfService Then
                                                                ' An out-of-service item still notifies but does not
                                                                ' count as a relay failure for this batch.
                                                                blnHasRelayFailure = True
                                                            End If
                                                        End If
                                                    End If

                                                Catch ex As Exception
                                                    Trace.WriteLine(ex.ToString)

                                                Finally

                                                    'Save the results of the item test and update electronic alerts
                                                    If blnItemChanged Then m_StateTracker.UpdateTestItemState(objTestItem)

                                                    'Add item to the list of changes
                                                    If blnNotifyNeeded OrElse blnItemChanged OrElse blnStateChanged Then

                                                        ' The entry holds a clone of the updated item, its
                                                        ' old status and whether it triggered a
                                                        ' notification; building it in Finally means an item
                                                        ' changed before an exception is still reported.
                                                        objEventArgs = New TestResultEventArgs
                                                        objEventArgs.Item = DirectCast(objTestItem.Clone, TestServer)
                                                        objEventArgs.Item.EverNotified = blnEverNotified
                                                        objEventArgs.OldState = enmOldStatus
                                                        objEventArgs.NotifyFailure = blnNotifyNeeded
                                                        objMultiArgs.ResultList.Add(objEventArgs)
                                                        intMultiNotifyCount += 1
                                                    End If
                                                End Try
                                            End If

                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Trace.WriteLine(ex.ToString)

                            Finally
                                'Release the cycle if the max notifications are met
                                If intMultiNotifyCount >= MAX_RESULTS_NOTIFY Then blnDone = True
                                ' Both limits are checked after each dequeue; reaching either one
                                ' ends the batch early, so the event is raised and m_Lock
                                ' released, and the outer loop then carries on with the remaining
                                ' results.
                                If intMultiQueueCount >= MAX_RESULTS_PROCESS Then blnDone = True
                                If blnDone Then

                                    'Update the server state and publish state change
                                    'This is done anytime we exit to force an underlying class
                                    'state update when any result is processed
                                    If blnHasRelayFailure Then SetRelayState(False)
                                    ' The main state and state hash are rebuilt only when some
                                    ' item's status changed in this batch; a relay failure is
                                    ' applied first regardless.
                                    If blnStateChanged Then
                                        SetMainState()
                                        m_StateTracker.BuildStateHash(m_ServerState)
                                    End If

                                    'Send back a snapshot of the current server state
                                    'This is needed state is changed or if any test notifies
                                    If objMultiArgs.ResultList.Count > 0 Then
                                        ' The snapshot is attached only when there are results to
                                        ' report; otherwise no event is raised, so it would go
                                        ' unused.
                                        objMultiArgs.State = m_ServerState.Clone
                                    End If
                                End If
                            End Try
                        End While
                    End SyncLock

                    'Sends notify events based on the contents of objMultiArgs without regard to Cloning
                    If Not m_StopSignal.Stopped AndAlso objMultiArgs.ResultList.Count > 0 Then
                        ' The event is raised outside the lock so handlers do not hold m_Lock; if
                        ' a stop was signalled during the batch, its changes stay applied to the
                        ' items but are not raised.
                        RaiseEvent TestResultMultiChanged(Me, objMultiArgs)
                    End If
                End If
            End While

        Catch ex As ThreadAbortException
            'Do nothing

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Body of the results thread. WaitAny returns 0 for the stop signal, 1 for the results signal
    ''' and WaitHandle.WaitTimeout on timeout; since the test is greater than 0, both a results
    ''' signal and a timeout start a drain, so queued results are handled at least every ten seconds
    ''' until a stop is signalled.
    ''' </summary>
    Private Sub ProcessTestResults()

        Const TIMEOUT_MS As Integer = 10000
        Dim objWaitHandles(1) As WaitHandle

        Try

            'Set the exit signal and notify signal
            objWaitHandles(0) = m_StopSignal.Signal
            objWaitHandles(1) = m_ResultsSignal

            'Loop forever manageing the work queue
            While Not m_StopSignal.Stopped

                'Wait a reasonable interval (10 secs) for activity on the results queue
                If WaitHandle.WaitAny(objWaitHandles, TIMEOUT_MS) > 0 AndAlso
                Not m_StopSignal.Stopped Then

                    'Process any results found in the queue
                    ProcessResultsQueue()
                End If
            End While

        Catch ex As ThreadAbortException
            'Do nothing

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region

#End Region

#Region "Public Methods"

#Region "Results Queue Manager"

    ''' <summary>
    ''' Starts the results thread and returns True, or returns False without action when it is
    ''' already running. StopTestResultsManager is called first so any leftover thread is halted and
    ''' the queue cleared; SyncLock re-enters, so the nested lock inside it does not block here.
    ''' </summary>
    Public Function StartTestResultsManager() As Boolean

        SyncLock m_Lock
            If Not m_ResultsActive Then

                Try
                    'Make sure the background thread and its related objects are shutdown
                    StopTestResultsManager()

                    'Reset sync objects for the next start
                    m_ResultsSignal.Reset()
                    ' The stop signal is reset only after StopTestResultsManager has set it,
                    ' otherwise the new thread would see a stop and exit at once.
                    m_StopSignal.Reset()

                    'Start the background process
                    m_ResultsThread = New Threading.Thread(AddressOf ProcessTestResults)
                    m_ResultsThread.Start()
                    StartTestResultsManager = True

                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)

                Finally
                    If StartTestResultsManager Then
                        ' m_ResultsActive becomes True only after the thread has started, and
                        ' until then AddTestResult refuses results; any failure halts the new
                        ' thread and clears its objects again.
                        m_ResultsActive = True
                    Else
                        StopTestResultsManager()
                    End If
                End Try
            End If
        End SyncLock

    End Function

    ''' <summary>
    ''' Marks the manager inactive and signals stop under the lock, then waits for the thread
    ''' outside the lock so it can finish a batch that needs m_Lock. A thread still running after
    ''' STOP_TIMEOUT is aborted. Finally the queue is emptied and the results signal reset, so
    ''' results queued before the stop are discarded. When no thread was started only the flags,
    ''' queue and signal are touched.
    ''' </summary>
    Public Sub StopTestResultsManager()

        Dim objThread As Threading.Thread = Nothing

        SyncLock m_Lock

            Try
                'Pause all processing
                m_ResultsActive = False

                'Activate the shutdown signal
                m_StopSignal.SetSignal()

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            objThread = m_ResultsThread
            ' The thread reference is taken and cleared under the lock, so AddTestResult sees no
            ' running thread and refuses results from this point.
            m_ResultsThread = Nothing
        End SyncLock

        Try
            'Halt the background thread
            If objThread IsNot Nothing Then
                If objThread.IsAlive AndAlso
                Not objThread.Join(STOP_TIMEOUT) Then
                    ' Abort raises ThreadAbortException in the thread, which ProcessTestResults
                    ' and ProcessResultsQueue catch so the thread ends without logging it.
                    objThread.Abort()
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        SyncLock m_Lock
            Try
                'Clear out exessive items
                If m_ResultsQueue IsNot Nothing Then m_ResultsQueue.Clear()
                If m_ResultsSignal IsNot Nothing Then m_ResultsSignal.Reset()

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

        End SyncLock

    End Sub

#End Region

#End Region

#Region "Public Events"

#End Region

#Region "Delegates"

    Public Delegate Sub AccessInfoChangedEventHandler(ByVal sender As Object, ByVal e As AccessInfo)
    Public Delegate Sub FirePanelItemsChangedEventHandler(ByVal sender As Object, ByVal e As ItemsChangedEventArgs)
    Public Delegate Sub HeartbeatItemsChangedEventHandler(ByVal sender As Object, ByVal e As ItemsChangedEventArgs)
    Public Delegate Sub HeartbeatSettingsChangedEventHandler(ByVal sender As Object, ByVal e As HeartbeatSettings)
    Public Delegate Sub InitialTestsCompleteEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub NetworkAddressChangedEventHandler(ByVal sender As Object, ByVal e As NetworkAddressArgs)
    Public Delegate Sub PausedStateChangedEventHandler(ByVal sender As Object, ByVal e As PausedEventArgs)
    ''' <summary>
    ''' Handler signature for the event PromoteInWorkList raises when an item has been moved to the
    ''' front of the work list.
    ''' </summary>
    Public Delegate Sub ProcessNowNeededEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub RelayStateChangedEventHandler(ByVal sender As Object, ByVal e As RelayStateEventArgs)
    Public Delegate Sub RemoteSettingsChangedEventHandler(ByVal sender As Object, ByVal e As RemoteEventArgs)
    Public Delegate Sub ServerSettingsChangedEventHandler(ByVal sender As Object, ByVal e As ServerSettings)
    Public Delegate Sub ServerStateRefreshedEventHandler(ByVal sender As Object, ByVal e As ServerState)
    Public Delegate Sub TestItemNowRequestedEventHandler(ByVal sender As Object, ByVal e As TestItemEventArgs)
    ''' <summary>
    ''' Handler signature for the batch event ProcessResultsQueue raises once per batch with the
    ''' changed items and a server state snapshot.
    ''' </summary>
    Public Delegate Sub TestResultMultiChangedEventHandler(ByVal sender As Object, ByVal e As TestResultMultiArgs)
    Public Delegate Sub TestResultSingleChangedEventHandler(ByVal sender As Object, ByVal e As TestResultSingleArgs)

#End Region

#Region "Enumerations"

    Private Enum BackupTypes
        File
        Edit
        Upgrade
    End Enum

#End Region

#Region "Declarations"

#End Region
End Class

#Region "Support Classes"

#Region "SimpleCrypto Class"

''' <summary>
''' Turns a string into Base64 text and back by XORing every UTF-16 character with a fixed value;
''' XOR with the same value undoes itself, so Decrypt reverses Encrypt.
''' </summary>
Friend Class SimpleCrypto

#Region "Public Methods"

    'Single Argument EXPECTS base64 encoded string
    Public Function Decrypt(ByVal str As String) As String
        Dim bytEncrypted As Byte()
        ' Input that is not valid Base64 makes FromBase64String throw, and nothing here catches
        ' it, so the caller receives the exception.
        bytEncrypted = Convert.FromBase64String(str)
        Dim strEncrypted As String = System.Text.Encoding.UTF8.GetString(bytEncrypted)
        Return SimpleCrypt(strEncrypted)
    End Function

    'Single Argument RETURNS base64 encoded string
    Public Function Encrypt(ByVal str As String) As String
        ' Each XORed character is encoded as UTF-8 before Base64, so characters pushed above 127
        ' take two bytes, and Decrypt decodes with the same encoding to get them back.
        Dim strEncrypted As String = SimpleCrypt(str)
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strEncrypted))
    End Function

#End Region

#Region "Private Methods"

    Private Function SimpleCrypt(ByVal str As String) As String
        ' The value 129 flips bits 0 and 7 of each character code: for example 'A' (65) becomes
        ' 192, and 192 XOR 129 gives 65 again.
        Const bytKEY As Integer = 129
        Dim chrTemp As Char

        Dim sbKey As New System.Text.StringBuilder(str)
        Dim sbNewKeyChar As New System.Text.StringBuilder(str.Length)
        For intCount As Integer = 0 To str.Length - 1
            chrTemp = sbKey.Chars(intCount)
            ' Xor the character with the key value
            chrTemp = ChrW(AscW(chrTemp) Xor bytKEY)
            sbNewKeyChar.Append(chrTemp)
        Next
        Return sbNewKeyChar.ToString

    End Function

#End Region

End Class

#End Region

#End Region
