' Keeps the shared dictionary of test items (m_Items) and the server-wide state consistent with
' the working configuration file, and tears down event hooks and signals on disposal. Every public
' member takes m_Lock around its work on m_Items, m_ServerState and m_Settings. The add,
' range-add, method-change and edit paths share one order: copy the items with CloneItems, change
' the copy, write a backup, save the copy to the working file, and only then change the live
' items. After that they update the state tracker, the state counts, the main state and the state
' hash, and adjust heartbeat, fire-panel and work-list entries. FinalizeStandardResult applies a
' test result gathered outside the lock to the live item without writing any file. The read
' members hand back Clone copies built under the lock.
Imports StatusMonitor.Support
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.Trackers
Imports Enums
Imports System.Net.NetworkInformation
Partial Public Class ServerStateManager : Implements IDisposable

    ''' <summary>
    ''' Cleanup runs once, because m_Disposed is set before anything else, and the event and signal
    ''' teardown runs only when disposing is True. Any exception in the teardown is discarded, so a
    ''' failing step stops the remaining steps without reaching the caller.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not Me.m_Disposed Then
                Me.m_Disposed = True
                If disposing Then
                    Me.m_NetworkReady = False
                    ' Delegate equality compares target and method, so a new delegate to the same
                    ' callback removes the handler that was added earlier.
                    RemoveHandler NetworkChange.NetworkAddressChanged, New System.Net.NetworkInformation.NetworkAddressChangedEventHandler(AddressOf NetAddressChangedCallback)
                    RemoveHandler NetworkChange.NetworkAvailabilityChanged, New NetworkAvailabilityChangedEventHandler(AddressOf NetAvailChangedCallback)
                    If Me.m_ServerState IsNot Nothing Then
                        ' The UnknownCountToZero handler can only be detached when a server state
                        ' object exists.
                        RemoveHandler Me.m_ServerState.UnknownCountToZero, New ServerState.UnknownCountToZeroEventHandler(AddressOf Me.HandleUnknownCountToZero)
                    End If
                    ' The results manager is stopped before the signals below are disposed.
                    Me.StopTestResultsManager()
                    ' Each signal is disposed and then set to Nothing, so the IsNot Nothing checks
                    ' pass over it on any later run of this block.
                    If Me.m_ProcessSignal IsNot Nothing Then Me.m_ProcessSignal.Dispose() : Me.m_ProcessSignal = Nothing
                    If Me.m_ResultsSignal IsNot Nothing Then Me.m_ResultsSignal.Dispose() : Me.m_ResultsSignal = Nothing
                    If Me.m_StopSignal IsNot Nothing Then Me.m_StopSignal.Dispose() : Me.m_StopSignal = Nothing
                End If
            End If
        Catch ex As Exception
            ' Discard!
        End Try
    End Sub
    ''' <summary>
    ''' Runs the disposing path and suppresses finalization; any exception is discarded.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            ' Discard!
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the secure settings allow remote access. The event args are read
    ''' under the lock, and RemoteSettingsChanged is raised after the lock is released.
    ''' </summary>
    Public Function ActivateRemote() As Boolean
        Dim retBool As Boolean
        Try
            Dim myArgs As RemoteEventArgs
            SyncLock Me.m_Lock
                myArgs = Me.m_Settings.Secure.GetRemoteEventArgs
            End SyncLock
            If myArgs.AllowRemote Then
                retBool = True
                RaiseEvent RemoteSettingsChanged(Me, myArgs)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retBool
    End Function
    ''' <summary>
    ''' Returns Result False with no item or state when Item is Nothing, the config file is in an
    ''' error state, the ID already exists, validation fails, or the backup or save fails. On
    ''' success the live dictionary, counts and hash all include the new item.
    ''' </summary>
    Public Function AddTestItem(ByVal Item As TestServer) As TestStateResult(Of TestServer)
        Dim itemID As String
        Dim retParams As New TestStateResult(Of TestServer)
        Dim myDictionary As Dictionary(Of String, TestServer) = Nothing
        Try
            If Item IsNot Nothing Then
                ' Runtime fields are initialised before the lock is taken and before validation.
                Item.InitRuntime(True)
                SyncLock Me.m_Lock
                    If Not Me.m_ServerState.IsFileErrorState Then
                        ' A valid caller-supplied ID is kept; otherwise a new one is generated. An
                        ' ID that is already present rejects the add rather than replacing the
                        ' existing item.
                        If Item.HasValidID Then itemID = Item.ItemID Else itemID = Me.GenerateItemID()
                        If Not Me.m_Items.ContainsKey(itemID) Then
                            Item.ItemID = itemID
                            ' Validation comes before CloneItems, so an invalid item never causes
                            ' the copy; the item is first added only to the copy that will be
                            ' saved.
                            If Item.Validate(Me.m_ServerParams, True) AndAlso Me.CloneItems(myDictionary) Then
                                ' Item does NOT exist, and validates!
                                myDictionary.Add(itemID, Item)
                                ' AndAlso skips the save when the backup fails, and m_Items stays
                                ' unchanged unless both succeed.
                                If Me.CreateBackupConfigFile(BackupTypes.Edit) AndAlso Me.SaveItemsToWorkingFile(myDictionary) Then
                                    Me.m_Items.Add(itemID, Item)
                                    Me.m_StateTracker.SaveTestItem(Item)
                                    Me.AdjustFireTest(Item)
                                    Me.m_ServerState.FileResult = ReadResults.Read
                                    Me.m_ServerState.TotalItems = Me.m_Items.Count
                                    ' A new item is counted as a move from None into its current
                                    ' status.
                                    Me.m_ServerState.ChangeStateCount(TestStates.None, Item.Status)
                                    Me.SetMainState()
                                    ' The hash is rebuilt after the counts and main state change,
                                    ' so it reflects the added item.
                                    Me.m_StateTracker.BuildStateHash(Me.m_ServerState)
                                    Me.AdjustHBItem(Item)
                                    Me.AdjustFirePanelItem(Item)
                                    Me.PromoteInWorkList(Item)
                                    retParams.Result = True
                                    retParams.Item = Item.Clone
                                    retParams.State = Me.m_ServerState.Clone
                                End If
                            End If
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retParams
    End Function
    Public Function AddTestItemRange(ByVal Item As TestServer, ByVal UpperIP As String) As StateResult
        Dim retVal As New StateResult
        Dim clones As List(Of TestServer)
        Dim myDictionary As Dictionary(Of String, TestServer) = Nothing
        Dim tstCloneID, tstNum, nextNum As Integer, myIP As String
        Dim ipParts(), uplParts() As String
        Dim addedCount As Integer
        Dim clone As TestServer
        Try
            If (Item IsNot Nothing) And (UpperIP IsNot Nothing) Then
                ' Split on "." gives the parts compared below; And evaluates both sides, which is
                ' harmless here.
                ipParts = Split(Item.PrimaryIP, ".") : uplParts = Split(UpperIP, ".")
                Item.InitRuntime(True)
                If (ipParts.Length = 4) And (uplParts.Length = 4) Then
                    If (ipParts(0) = uplParts(0)) And (ipParts(1) = uplParts(1)) _
                            And (ipParts(2) = uplParts(2)) Then
                        ' CInt throws on a non-numeric last part; the Catch then returns Result
                        ' False.
                        tstNum = CInt(ipParts(3)) : nextNum = CInt(uplParts(3))
                        ' The lower number must be strictly smaller, so equal or reversed bounds
                        ' add nothing.
                        If tstNum < nextNum Then
                            SyncLock Me.m_Lock
                                If Not Me.m_ServerState.IsFileErrorState Then
                                    If Me.CloneItems(myDictionary) Then
                                        clones = New List(Of TestServer)
                                        ' The loop is inclusive of both bounds; a copy whose
                                        ' generated ID is already present or that fails validation
                                        ' is skipped silently.
                                        For tstCloneID = tstNum To nextNum
                                            myIP = ipParts(0) & "." & ipParts(1) & "." & ipParts(2) _
                                                & "." & CStr(tstCloneID)
                                            clone = Item.Clone
                                            clone.PrimaryIP = myIP
                                            clone.ItemID = Me.GenerateItemID
                                            If Not myDictionary.ContainsKey(clone.ItemID) AndAlso _
                                                    clone.Validate(Me.m_ServerParams, True) Then
                                                myDictionary.Add(clone.ItemID, clone)
                                                clones.Add(clone)
                                            End If
                                        Next tstCloneID
                                        ' When no copy validated, nothing is backed up or saved
                                        ' and Result stays False.
                                        If clones.Count > 0 AndAlso Me.CreateBackupConfigFile(BackupTypes.Edit) _
                                                AndAlso Me.SaveItemsToWorkingFile(myDictionary) Then
                                            ' The file result and hash are set before
                                            ' AddItemsToActiveList places the copies in the live
                                            ' items.
                                            Me.m_ServerState.FileResult = ReadResults.Read
                                            Me.m_StateTracker.BuildStateHash(Me.m_ServerState)
                                            Me.AddItemsToActiveList(clones, addedCount)
                                            retVal.Result = True
                                            retVal.State = Me.m_ServerState.Clone
                                        End If
                                    End If
                                End If
                            End SyncLock
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Sets a new test method on a list of item IDs. A Nothing params returns a default result
    ''' without taking the lock. An empty or Nothing ID list returns Result True and Count 0,
    ''' because Exit Try still runs the Finally block.
    ''' </summary>
    Public Function ChangeTestMethod(ByVal params As ChangeTestParams) As CountStateResult
        Dim retVal As Boolean
        Dim itemID As String, isCPTest As Boolean, portErr As Boolean
        Dim port As Integer, method As Integer
        Dim item As TestServer = Nothing, count As Integer, origStat As TestStates, newStat As TestStates
        Dim currItem As TestServer = Nothing, isOK As Boolean
        Dim hbIdChg As Boolean, fpIdChg As Boolean
        Dim range As StatusMonitor.Support.PortRange
        Dim retParams As New CountStateResult
        Dim changed As List(Of TestServer)
        Dim myDictionary As Dictionary(Of String, TestServer) = Nothing

        If params Is Nothing Then
            Return retParams
        End If
        ' The lock wraps the whole Try, so the Finally block below also reads m_ServerState under
        ' the lock.
        SyncLock Me.m_Lock
            Try
                If Not Me.m_ServerState.IsFileErrorState Then
                    If params.Items Is Nothing Then
                        retVal = True
                        Exit Try
                    ElseIf params.Items.Count = 0 Then
                        retVal = True
                        Exit Try
                    End If
                    port = params.Port
                    method = params.TestMethod
                    changed = New List(Of TestServer)
                    ' The method must be a defined TestMethods value other than Disable. isCPTest
                    ' is set when the method has no port range, or when ValidPort returns nonzero
                    ' for the given port. In the second case portErr also makes the given port be
                    ' written onto each changed item.
                    If [Enum].IsDefined(GetType(TestMethods), method) AndAlso (method <> TestMethods.Disable) Then
                        range = TestBase.MethodPortRange(method)
                        If Not range.HasRange Then
                            isCPTest = True
                        Else
                            If range.ValidPort(port) <> 0 Then
                                portErr = True
                                isCPTest = True
                            End If
                        End If
                    End If
                    If isCPTest Then
                        If Me.CloneItems(myDictionary) Then
                            ' IDs missing from the copy are skipped, as are items already using
                            ' the method. For example, with IDs a, b and c, where a already has
                            ' the method and c is missing, only b is changed.
                            For Each itemID In params.Items
                                If myDictionary.TryGetValue(itemID, item) Then
                                    If (item.TestMethod <> method) Then
                                        item.TestMethod = method
                                        If portErr Then
                                            item.Port = port
                                        End If
                                        ' Fields are cleaned and runtime state reset on the copy
                                        ' before it is saved.
                                        item.CleanFields()
                                        item.InitRuntime(False)
                                        changed.Add(item)
                                    End If
                                End If
                            Next itemID
                            ' No effective change gives Result True without touching the file.
                            If changed.Count = 0 Then
                                retVal = True
                                'Standard test method change
                            ElseIf Me.CreateBackupConfigFile(BackupTypes.Edit) AndAlso _
                                        Me.SaveItemsToWorkingFile(myDictionary) Then
                                isOK = True
                                For Each item In changed
                                    Try
                                        ' count counts only changed items found in the live
                                        ' dictionary. A missing item, a failed CopyProperties or
                                        ' an exception makes Result False, but the loop goes on
                                        ' with the remaining items.
                                        If Not Me.m_Items.TryGetValue(item.ItemID, currItem) Then
                                            isOK = False
                                        Else
                                            count += 1
                                            origStat = currItem.Status
                                            If Not currItem.CopyProperties(item, True) Then
                                                isOK = False
                                            End If
                                            newStat = currItem.Status
                                            Me.m_StateTracker.SaveTestItem(currItem)
                                            Me.m_ServerState.ChangeStateCount(origStat, newStat)
                                            Me.AdjustFireTest(currItem)
                                            ' The Boolean results are collected so that a new
                                            ' heartbeat or fire-panel ID is set at most once,
                                            ' after all items are applied.
                                            If Me.AdjustHBItem(currItem, True) Then hbIdChg = True
                                            If Me.AdjustFirePanelItem(currItem, True) Then fpIdChg = True
                                            Me.PromoteInWorkList(currItem)
                                        End If
                                    Catch ex As Exception
                                        isOK = False
                                        Trace.WriteLine(ex.ToString)
                                    End Try
                                Next item
                                Me.m_ServerState.FileResult = ReadResults.Read
                                Me.SetMainState()
                                Me.m_StateTracker.BuildStateHash(Me.m_ServerState)
                                If hbIdChg Then Me.SetNewHeartbeatID()
                                If fpIdChg Then Me.SetNewFirePanelID()
                                retVal = isOK
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' The Finally block always fills the result, the count and a clone of the state,
                ' even after an exception.
                retParams.Result = retVal
                retParams.Count = count
                retParams.State = Me.m_ServerState.Clone
            End Try
        End SyncLock
        Return retParams
    End Function
    ''' <summary>
    ''' A failure inside PerformNewSession surfaces as a default StateResult, since only the trace
    ''' records the exception.
    ''' </summary>
    Public Function CreateNewSession() As StateResult
        Dim retVal As New StateResult
        Try
            SyncLock Me.m_Lock
                retVal = Me.PerformNewSession(False)
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Replaces the properties of an existing item, which is matched by Item.ItemID, and then
    ''' announces the edit. Any early Exit Try leaves the SyncLock, releasing the lock, and returns
    ''' Result False.
    ''' </summary>
    Public Function EditTestItem(ByVal Item As TestServer) As TestStateResult(Of TestServer)
        Dim itemID As String, oldStat As TestStates, newStat As TestStates
        Dim wasError As Boolean, wasNotified As Boolean
        Dim currItem As TestServer, myArgs As TestResultSingleArgs
        Dim retParams As New TestStateResult(Of TestServer)
        Dim myDictionary As Dictionary(Of String, TestServer) = Nothing
        Try
            If Item IsNot Nothing Then
                SyncLock Me.m_Lock
                    If Not Me.m_ServerState.IsFileErrorState Then
                        itemID = Item.ItemID : Item.InitRuntime(False)
                        If Not Me.m_Items.ContainsKey(itemID) Then Exit Try
                        If Not Item.Validate(Me.m_ServerParams, True) Then Exit Try
                        oldStat = Me.m_Items(itemID).Status : wasError = Me.m_Items(itemID).Disabled
                        wasNotified = Me.m_Items(itemID).EverNotified
                        ' EverNotified is forced True when the edited item is disabled, when the
                        ' stored item was disabled, or when it was already notified.
                        If Item.Disabled Or wasError Or wasNotified Then Item.EverNotified = True
                        ' LastChecked rules: an enabled edit leaves it as supplied;
                        ' disabled-to-disabled keeps the stored time; enabled-to-disabled stamps
                        ' the current time.
                        If Not Item.Disabled Then
                            ' Do nothing...
                        ElseIf wasError Then
                            Item.LastChecked = Me.m_Items(itemID).LastChecked
                        Else
                            Item.LastChecked = System.DateTime.Now
                        End If
                        If Not Me.CloneItems(myDictionary) Then Exit Try
                        ' Properties go to the copy first; the live item is changed only after
                        ' both the backup and the save succeed.
                        If myDictionary(itemID).CopyProperties(Item, True) Then
                            If Not Me.CreateBackupConfigFile(BackupTypes.Edit) Then Exit Try
                            If Not Me.SaveItemsToWorkingFile(myDictionary) Then Exit Try
                            If Me.m_Items(itemID).CopyProperties(Item, True) Then
                                currItem = Me.m_Items(itemID).Clone
                                newStat = currItem.Status
                                Me.m_StateTracker.SaveTestItem(currItem)
                                Me.AdjustFireTest(currItem)
                                Me.m_ServerState.FileResult = ReadResults.Read
                                Me.m_ServerState.TotalItems = Me.m_Items.Count
                                Me.m_ServerState.ChangeStateCount(oldStat, newStat)
                                Me.SetMainState()
                                Me.m_StateTracker.BuildStateHash(Me.m_ServerState)
                                retParams.Result = True
                                retParams.Item = currItem
                                retParams.State = Me.m_ServerState.Clone
                                '**************************************************************************
                                'Test Notification event
                                myArgs = New TestResultSingleArgs
                                ' The event is raised while the lock is still held, with no
                                ' request ID, and is flagged as neither a live result nor a
                                ' failure notice.
                                myArgs.RequestID = ""
                                myArgs.Item = currItem
                                myArgs.State = Me.m_ServerState.Clone
                                myArgs.OldState = oldStat
                                myArgs.LiveTestResult = False
                                myArgs.NotifyFailure = False
                                RaiseEvent TestResultSingleChanged(Me, myArgs)
                                '**************************************************************************
                                Me.AdjustHBItem(currItem)
                                Me.AdjustFirePanelItem(currItem)
                                Me.PromoteInWorkList(currItem)
                            End If
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retParams
    End Function
    ''' <summary>
    ''' The access token is always copied; password and protection flags stay at AccessInfo defaults
    ''' when the settings or their secure part is Nothing.
    ''' </summary>
    Public Function GetAccessInfo() As AccessInfo
        Dim retInfo As New AccessInfo
        SyncLock Me.m_Lock
            retInfo.AccessToken = Me.m_AccessToken
            If (Me.m_Settings IsNot Nothing) AndAlso (Me.m_Settings.Secure IsNot Nothing) Then
                retInfo.Password = Me.m_Settings.Secure.Password
                retInfo.ProtectLocal = Me.m_Settings.Secure.ProtectLocal
                retInfo.AllowRemote = Me.m_Settings.Secure.AllowRemote
            End If
        End SyncLock
        Return retInfo
    End Function
    ''' <summary>
    ''' Applies a test result to the live item with the same ID, not to OrigItem. Result False and
    ''' no item are returned for Nothing arguments, an ID mismatch between OrigItem and retParams,
    ''' an item removed or whose settings changed since the test started, an automatic result after
    ''' a manual one, or an item that no longer uses the standard test under the current heartbeat
    ''' and ping-fallback settings.
    ''' </summary>
    Public Function FinalizeStandardResult(ByVal OrigItem As TestServer, ByVal RequestID As String _
            , ByVal IsManual As Boolean, ByVal retParams As ResultParams) As TestStateResult(Of TestServer)
        Dim itemID As String, wasError As Boolean
        Dim retVal As Boolean, doUpdate As Boolean, stateChng As Boolean, resultChng As Boolean
        Dim wasNotified As Boolean, newError As Boolean, prevCt As Integer, maxCt As Integer
        Dim currItem As TestServer, newItem As TestServer, oldStat As TestStates, newStat As TestStates
        Dim oldRes As TestResults, newRes As TestResults, method As TestMethods, hbMode As Boolean, pingMode As Boolean
        Dim myArgs As TestResultSingleArgs
        Dim retResult As New TestStateResult(Of TestServer)

        ' Important to get the current test result from the dictionary in case it has changed while this test
        ' result was being obtained outside the lock.  Need to store attributes manipulated on dictionary test
        ' item so they can be changed there to except externally set attributes.
        SyncLock Me.m_Lock
            retVal = True : doUpdate = False : wasError = False : stateChng = False : resultChng = False : newError = False
            currItem = Nothing
            retResult.RequestID = RequestID
            Try
                If (OrigItem Is Nothing) Or (retParams Is Nothing) Then
                    retVal = False
                Else
                    itemID = OrigItem.ItemID
                    If itemID <> retParams.ItemID Then
                        retVal = False
                    ElseIf Not Me.m_Items.ContainsKey(itemID) Then
                        retVal = False
                    ElseIf Not Me.m_Items(itemID).SettingsMatch(OrigItem) Then
                        retVal = False
                    Else
                        currItem = Me.m_Items(itemID)
                        If currItem.LastWasManual And Not IsManual Then
                            retVal = False
                        Else
                            hbMode = Me.m_Settings.Heartbeat.EnableHB
                            pingMode = Me.m_Settings.Heartbeat.PingFallback
                            If Not currItem.UseStandardTest(hbMode, pingMode) Then
                                retVal = False
                            Else
                                ' newItem is a clone taken before the update and is used later for
                                ' the ResultsMatch and external supervision comparisons.
                                doUpdate = True : newItem = currItem.Clone : oldStat = currItem.Status
                                oldRes = currItem.Result : method = currItem.TestMethod : wasNotified = currItem.EverNotified
                                Try
                                    currItem.LastWasManual = IsManual
                                    currItem.LastChecked = System.DateTime.Now
                                    currItem.Result = retParams.Result
                                    currItem.MonitorParams = retParams.MonitorParams
                                    currItem.ExtSuperParams = retParams.ExtSuperParams
                                    currItem.FirePanelParams = retParams.FirePanelParams
                                    ' Status is read after the new result and parameters are
                                    ' stored, so a change in status shows up as oldStat differing
                                    ' from newStat.
                                    newStat = currItem.Status : newRes = currItem.Result
                                    If oldStat <> newStat Then
                                        ' State has changed, so change stats...
                                        stateChng = True
                                        Me.m_ServerState.ChangeStateCount(oldStat, newStat)
                                        Me.SetMainState()
                                    End If
                                    ' When no notification is required, the fail tracking is
                                    ' cleared; EverNotified is cleared only when the new status is
                                    ' Unknown.
                                    If Not currItem.NotifyRequired Then
                                        currItem.FailCount = 0 : currItem.FailNotified = False
                                        currItem.NotifyStamp = "" : If newStat = TestStates.Unknown Then currItem.EverNotified = False
                                    Else
                                        ' A change of status or result re-arms notification.
                                        ' FailCount is kept only when leaving AllTestsFail, so
                                        ' with FailsBeforeNotify 3 and a count already at 3, the
                                        ' next failing result notifies at once.
                                        If (oldStat <> newStat) Or (oldRes <> newRes) Then
                                            ' Reset fail notification...
                                            currItem.FailNotified = False : If oldStat <> TestStates.AllTestsFail Then currItem.FailCount = 0
                                        End If
                                        ' A new error reported by external supervision forces a
                                        ' notification regardless of FailCount.
                                        If TestBase.MethodAllowsExtSuperParams(method) AndAlso _
                                                (retParams.ExtSuperParams IsNot Nothing) AndAlso _
                                                retParams.ExtSuperParams.NewErrorDetected(newItem.ExtSuperParams) Then
                                            newError = True : currItem.FailNotified = False
                                        End If
                                        If Not currItem.FailNotified Then
                                            ' FailCount climbs by one per result up to
                                            ' FailsBeforeNotify and stops there. With a limit of
                                            ' 3, the third failing result sets newError; with a
                                            ' limit of 0, the first one does.
                                            prevCt = currItem.FailCount : maxCt = Me.m_Settings.Ctrl.FailsBeforeNotify
                                            If prevCt < maxCt Then
                                                prevCt += 1
                                            End If
                                            currItem.FailCount = prevCt
                                            If prevCt >= maxCt Then newError = True
                                        End If
                                        ' A notification marks the item notified, stamps the time,
                                        ' and calls SetRelayState(False) unless the status is
                                        ' AccessOff.
                                        If newError Then
                                            wasNotified = True : currItem.FailNotified = True : currItem.EverNotified = True
                                            currItem.SetLastNotified(System.DateTime.Now)
                                            If currItem.Status <> TestStates.AccessOff Then
                                                Me.SetRelayState(False)
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    Trace.WriteLine(ex.ToString)
                                Finally
                                    ' The Finally block runs even if the update threw partway. It
                                    ' compares against the pre-update clone to decide whether the
                                    ' tracker stores the item, and the hash is rebuilt only on a
                                    ' status change.
                                    If Not currItem.ResultsMatch(newItem) Then
                                        resultChng = True : Me.m_StateTracker.UpdateTestItemState(currItem)
                                    End If
                                    If stateChng Then Me.m_StateTracker.BuildStateHash(Me.m_ServerState)
                                End Try
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                retVal = False
                Trace.WriteLine(ex.ToString)
            Finally
                Try
                    If doUpdate AndAlso (currItem IsNot Nothing) Then
                        ' The item and state are returned when the run is manual or something
                        ' changed, and the event is raised only when something changed.
                        wasError = newError Or resultChng Or stateChng
                        If IsManual Or wasError Then
                            ' The returned clone reports EverNotified as captured before the
                            ' update, unless this result produced a notification.
                            retResult.Item = currItem.Clone : retResult.Item.EverNotified = wasNotified
                            retResult.State = Me.m_ServerState.Clone
                            If wasError Then
                                '/////////////////////////////////////////////////////////////////////////
                                myArgs = New TestResultSingleArgs
                                myArgs.RequestID = RequestID : myArgs.Item = retResult.Item
                                myArgs.State = retResult.State : myArgs.OldState = oldStat
                                myArgs.LiveTestResult = True : myArgs.NotifyFailure = newError
                                RaiseEvent TestResultSingleChanged(Me, myArgs)
                                '/////////////////////////////////////////////////////////////////////////
                            End If
                        End If
                    End If
                Catch ex As Exception
                    retVal = False
                    Trace.WriteLine(ex.ToString)
                Finally
                    ' Result is set in the innermost Finally block, so it is assigned even if
                    ' building the reply fails.
                    retResult.Result = retVal
                End Try
            End Try
        End SyncLock
        Return retResult
    End Function
    ''' <summary>
    ''' Returns clones of all items in dictionary order, an empty list when there are none, or
    ''' Nothing if any clone throws.
    ''' </summary>
    Public Function GetAllItems() As List(Of TestServer)
        Dim retList As List(Of TestServer), clone As TestServer = Nothing
        Try
            retList = New List(Of TestServer)
            SyncLock Me.m_Lock
                If Me.m_Items.Count > 0 Then
                    For Each myEntry As KeyValuePair(Of String, TestServer) In Me.m_Items
                        clone = myEntry.Value.Clone
                        retList.Add(clone)
                    Next myEntry
                End If
            End SyncLock
            Return retList
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for device types; a Nothing or empty m_DevTypes gives an empty list, and an
    ''' exception gives Nothing.
    ''' </summary>
    Public Function GetDeviceTypesList() As List(Of DeviceType)
        Dim retList As List(Of DeviceType), clone As DeviceType = Nothing
        Try
            retList = New List(Of DeviceType)
            SyncLock Me.m_Lock
                If (Me.m_DevTypes IsNot Nothing) AndAlso (Me.m_DevTypes.Count > 0) Then
                    For Each myEntry As KeyValuePair(Of Integer, DeviceType) In Me.m_DevTypes
                        clone = myEntry.Value.Clone
                        retList.Add(clone)
                    Next myEntry
                End If
            End SyncLock
            Return retList
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class ' ServerStateManager
