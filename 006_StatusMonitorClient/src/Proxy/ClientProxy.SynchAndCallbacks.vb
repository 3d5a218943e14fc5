' Keeps the client's local monitoring state in step with the monitor service and handles the
' callbacks the service pushes. PerformSynch compares the service's TrackParams (version, system
' ID, hashes and item count) with the local values. It then calls SynchServerParams,
' SynchDeviceTypes, SynchTestItems and SynchServerState in that order, and each one connects,
' fetches, converts and stores its data in m_State. The fields m_StateReady and m_SynchActive,
' read through CanHandleStateEvent, keep pushed events from touching state during a rebuild or a
' synch. The IMonitorEvents handlers marshal their work onto the user interface thread with
' m_SynchContext.Post. The password and access-token helpers support HandleProxyResult, which
' turns result codes into prompts and a Boolean return.
Imports System.ServiceModel
Imports System.Threading
Imports System.Configuration
Imports MonitorGlobals
Imports MonitorSupport
Imports StatusMonitor.Contracts
Imports StatusMonitor.Support
Imports StatusMonitor.Trackers

Namespace Proxy
    Partial Friend Class ClientProxy
        Implements IDisposable, IMonitorEvents

        ''' <summary>
        ''' Block size for item hash requests in SynchTestItems. With 60 total items the loop asks
        ''' for ranges starting at 0, 25 and 50, which is three GetItemHashRange calls.
        ''' </summary>
        Private Const SYNCH_ITEMS_LIMIT As Integer = 25

        ''' <summary>
        ''' Number of callers currently inside GetServicePassword, changed only through Interlocked.
        ''' Only the caller that raises it from 0 to 1 shows the window, so concurrent requests
        ''' never stack password dialogs.
        ''' </summary>
        Private m_PassWinCount As Integer

        'Allows the proxy to act on the user interface thread.
        Private m_SynchContext As System.Threading.SynchronizationContext
        'Provides password services.

        'Provides the connection to the monitor service.
        'Provides the local state data.
        'Validates the ready state for event handling relative to state.
        'Stops proxy activity.
        ''' <summary>
        ''' Set for the whole of PerformSynch and cleared in its Finally. While set,
        ''' CanHandleStateEvent returns False, so pushed state events are dropped instead of
        ''' touching state mid-synch.
        ''' </summary>
        Private m_SynchActive As Boolean
        'Identifies the connectivity state.

        '#########################################################################################################
        'Local State Synchronization

        'Synchronizes the client's local state with the service data.
        Private Function PerformSynch(ByVal params As Contracts.TrackParams, ByVal args As ProxySynchArgs) As Boolean

            ' Result is kept in a variable rather than only returned, because the Finally block
            ' copies it into args. The Catch sets it to False first so that the Finally block
            ' reports the failure.
            Dim Result As Boolean = False
            Dim FlagUpdated As Boolean = False
            Dim InstanceUpdated As Boolean = False
            ' Set when the version or system ID differs from the local state. It forces every
            ' later stage to re-pull its data whatever the hashes say.
            Dim newConfig As Boolean = False

            Dim ItemParamChanged As Boolean = False
            Dim AnySavedItems As Boolean = False

            Try
                'Assume a successful result.
                Result = True

                'Assume the lists do not need to be reset.
                newConfig = False
                ' InstanceUpdated means the local state is usable. It gates all the data stages
                ' below, and it decides whether the Finally block sets m_StateReady back to True.
                InstanceUpdated = False
                'Flag that data synchronization is active.
                m_SynchActive = True

                'Signal any listening callers that data synchronization has started.
                RaiseProxyEvent(ProxySupport.ProxyEvents.SynchStarted)

                'We need to compare the current state data to the data on the service.
                'If the state was previously initialized, we can check for state changes based 
                'on the state hash codes.
                'If the state is uninitialized or the state does not match what is known by the service,
                're-initialize it.
                Dim LocalParams As StatusMonitor.Trackers.TrackParams = m_State.GetTrackParams()
                ' Any version difference means the local items were built for another
                ' configuration, so the state is rebuilt.
                If (params.Version <> LocalParams.Version) Then
                    'Version does not match - reset items
                    newConfig = True
                ElseIf (StrComp(params.SystemID, LocalParams.SystemID, CompareMethod.Binary) <> 0) Then
                    ' The system ID is compared with CompareMethod.Binary, so IDs that differ only
                    ' in letter case also trigger a rebuild.
                    newConfig = True
                End If

                ' m_StateReady is cleared before Initialize runs, so CanHandleStateEvent rejects
                ' pushed events during the rebuild. If Initialize fails, state is reset with the
                ' parameterless overload and InstanceUpdated stays False. No data stage then runs,
                ' and m_StateReady is still False after the Finally block.
                If (newConfig = True) Then
                    'Rebuild the state data.
                    m_StateReady = False
                    ' After a successful rebuild the stored system ID is copied into
                    ' ClientHeaders, so later requests identify the state they belong to.
                    If (m_State.Initialize(params.Version, params.SystemID)) = True Then
                        'Signal that the configuration was updated.
                        InstanceUpdated = True
                        ' Requests now carry the system ID the state was rebuilt for.
                        ClientHeaders.SystemID = params.SystemID
                    Else
                        'Failed to re-initialize.
                        Result = False
                        'Reset the state data.
                        m_State.Initialize()
                    End If
                Else
                    'Signal that the configuration was updated.
                    InstanceUpdated = True
                End If

                ' Each stage below checks m_StopSignal before fetching. A stopped proxy skips the
                ' fetch without setting Result to False, so a stopped synch can still report
                ' success.
                If (InstanceUpdated = True) Then
                    'Proceed with data synchronization.

                    'If the parameters hash does not match, or if no parameters
                    'are loaded locally, pull the parameters from the service.
                    FlagUpdated = False
                    ' Server params are pulled on a new configuration, on a hash mismatch, or when
                    ' the local state holds no server params at all, which can happen even when
                    ' the hashes match.
                    If (newConfig = True) Then
                        FlagUpdated = True
                    ElseIf (StrComp(params.ParamsHash, LocalParams.ParamsHash, CompareMethod.Binary) <> 0) Then
                        FlagUpdated = True
                    ElseIf (m_State.HasServerParams = False) Then
                        FlagUpdated = True
                    End If
                    If (FlagUpdated) Then
                        If (m_StopSignal.Stopped() = False) Then
                            If (SynchServerParams() = False) Then
                                'Failed server params synch.
                                Result = False
                            End If
                        End If
                    End If

                    'If the devicetypes hash does not match, pull the devicetypes from the service.
                    FlagUpdated = False
                    ' Device types depend only on the new-configuration flag and the device hash.
                    ' Their Result failure does not stop the item or state stages.
                    If (newConfig = True) Then
                        FlagUpdated = True
                    ElseIf (StrComp(params.DeviceHash, LocalParams.DeviceHash, CompareMethod.Binary) <> 0) Then
                        FlagUpdated = True
                    End If
                    If (FlagUpdated) Then
                        If (m_StopSignal.Stopped() = False) Then
                            If (SynchDeviceTypes() = False) Then
                                'Failed data synch.
                                Result = False
                            End If
                        End If
                    End If

                    'If the testitems hash or item count does not match,
                    're-synch the items with the service.
                    FlagUpdated = False
                    ' Items are re-synched when the test hash or the total count differs. For
                    ' example, matching hashes with a local total of 40 and a service total of 41
                    ' still trigger a synch.
                    If (newConfig = True) Then
                        FlagUpdated = True
                    ElseIf (StrComp(params.TestHash, LocalParams.TestHash, CompareMethod.Binary) <> 0) Then
                        FlagUpdated = True
                    ElseIf (params.TotalItems <> LocalParams.TotalItems) Then
                        FlagUpdated = True
                    End If
                    If (FlagUpdated) Then
                        If (m_StopSignal.Stopped() = False) Then
                            ' ItemParamChanged is set before the call and whether or not it
                            ' succeeds, so the server state stage always follows an item synch
                            ' attempt.
                            ItemParamChanged = True
                            If (SynchTestItems(params.TotalItems, AnySavedItems) = False) Then
                                'Failed test synch.
                                Result = False
                            End If
                        End If
                    End If

                    'If the serverstate hash does not match, reload the state.
                    FlagUpdated = False
                    ' Server state is reloaded after the items because it applies to them. Any new
                    ' configuration or item synch forces the reload even when the state hashes
                    ' match.
                    If (newConfig Or ItemParamChanged) Then
                        FlagUpdated = True
                    ElseIf (StrComp(params.StateHash, LocalParams.StateHash, CompareMethod.Binary) <> 0) Then
                        FlagUpdated = True
                    End If
                    If (FlagUpdated) Then
                        If (m_StopSignal.Stopped() = False) Then
                            If (SynchServerState() = False) Then
                                'Failed state synch.
                                Result = False
                            End If
                        End If
                    End If

                    ' AnySavedItems is filled ByRef by SynchTestItems and is True only if new or
                    ' changed items were actually saved. Only then are new failures checked.
                    If (AnySavedItems = True) Then
                        'New items were added.
                        'Process any new failures.
                        m_State.CheckForNewFailures()
                    End If
                End If

                Return Result

            Catch ex As Exception
                ' Result is set to False so the Finally block reports the failure to args. The
                ' exception is traced and not rethrown.
                Result = False
                Trace.WriteLine(ex.ToString)
                Return False
            Finally
                ' Cleanup order matters: the synch flag is cleared and readiness restored before
                ' SetSynchComplete runs. SetSynchComplete is called on every exit path, including
                ' exceptions and early returns.
                m_SynchActive = False
                If (InstanceUpdated = True) Then
                    m_StateReady = True
                End If
                ' args is optional; when present it receives the final Result before
                ' SetSynchComplete is called with it.
                If (args Is Nothing = False) Then
                    args.SynchResult = Result
                End If
                SetSynchComplete(args)
            End Try

        End Function

        'Retrieves the device types from the service.
        Private Function SynchDeviceTypes() As Boolean
            Try
                Dim Result As Boolean = True
                ' A failed connection returns False without touching m_Client. This same
                ' connect-then-fetch pattern is used by all four synch helpers.
                If (ConnectToService().Success = False) Then
                    Result = False
                Else
                    Dim ContractTypes As List(Of Contracts.DeviceType) = m_Client.GetDeviceTypes()
                    ' A null list from the service counts as failure, and the local device types
                    ' are left unchanged.
                    If (ContractTypes Is Nothing) Then
                        Result = False
                        Return Result
                    End If
                    ' Types are keyed by TypeID, and a duplicate TypeID keeps the first converted
                    ' entry. For example, two contract types with ID 3 leave one entry.
                    Dim DataTypes As New Dictionary(Of Integer, DataItems.DeviceType)
                    Dim dType As DataItems.DeviceType
                    For Each [ctype] As Contracts.DeviceType In ContractTypes
                        dType = Converters.DeviceTypeConverter.Convert([ctype])
                        If (DataTypes.ContainsKey(dType.TypeID) = False) Then
                            DataTypes.Add(dType.TypeID, dType)
                        End If
                    Next
                    ' The complete dictionary is handed to m_State in one call, so partial lists
                    ' are never stored.
                    If (m_State.SetDeviceTypes(DataTypes) = False) Then
                        Result = False
                    End If
                End If
                Return Result

            Catch fex As FaultException(Of ServiceDeniedException)
                ' A ServiceDenied fault is recorded in m_ConnectState so the caller can react, for
                ' example by prompting for a password. A faulted channel returns False without
                ' tracing.
                m_ConnectState = ProxySupport.ProxyCodes.ServiceDenied
                Return False
            Catch ex As CommunicationObjectFaultedException
                Return False
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

        'Retrieves the server params from the service.
        Private Function SynchServerParams() As Boolean
            Try

                Dim Result As Boolean = True
                If (ConnectToService().Success = False) Then
                    Result = False
                Else
                    ' A null params object is treated as failure and the local params are kept.
                    Dim serverParams As Contracts.ServerParams = m_Client.GetServerParams()
                    If ((serverParams Is Nothing) = True) Then
                        Result = False
                        Return Result
                    End If
                    ' The service contract is converted into the settings type before it is
                    ' stored; only the converted object reaches m_State.
                    Dim newParams As Settings.ServerParams = Converters.ServerParamsConverter.Convert(serverParams)
                    If (m_State.SetServerParams(newParams) = False) Then
                        Result = False
                    End If
                End If
                Return Result

            Catch fex As FaultException(Of ServiceDeniedException)
                ' Same fault handling as the other synch helpers: a denial is recorded in
                ' m_ConnectState and everything else returns False.
                m_ConnectState = ProxySupport.ProxyCodes.ServiceDenied
                Return False
            Catch ex As CommunicationObjectFaultedException
                Return False
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

        'Retrieves the server state from the service.
        Private Function SynchServerState() As Boolean
            Try

                Dim Result As Boolean = True
                If (ConnectToService().Success = False) Then
                    Result = False
                Else
                    ' The whole server state is fetched in one call; null is treated as failure.
                    Dim ServerState As Contracts.ServerState = m_Client.GetServerState()
                    If ((ServerState Is Nothing) = True) Then
                        Result = False
                        Return Result
                    End If
                    ' The state is converted to the client data type before SetServerState. That
                    ' call's result becomes this method's result.
                    Dim state As DataItems.ServerState = Converters.ServerStateConverter.Convert(ServerState)
                    If (m_State.SetServerState(state) = False) Then
                        Result = False
                    End If
                End If
                Return Result

            Catch fex As FaultException(Of ServiceDeniedException)
                ' A denial is recorded in m_ConnectState so a later HandleProxyResult can ask for
                ' a password.
                m_ConnectState = ProxySupport.ProxyCodes.ServiceDenied
                Return False
            Catch ex As CommunicationObjectFaultedException
                Return False
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

        'Retrieves the test items from the service.
        Private Function SynchTestItems(ByVal TotalItems As Integer, ByRef AnySavedItems As Boolean) As Boolean
            Dim index As Integer
            Dim ids As List(Of String)
            Dim itemHashes As Dictionary(Of String, String)
            Dim rangeHashes As Dictionary(Of String, String)
            Dim smItemHash As String

            Try
                Dim Result As Boolean = True
                ' Whether this is the initial synch is decided before any change is made, from
                ' whether the local item count is zero. The flag is passed to SaveTestItems later.
                Dim InitialSynch As Boolean = False
                AnySavedItems = False
                ' CheckFailures marks a block whose hashes could not be read. When it is set,
                ' serverHashes is incomplete and the deletion pass is skipped, so items in unread
                ' blocks are not removed.
                Dim CheckFailures As Boolean = False
                If (ConnectToService().Success = False) Then
                    Result = False
                Else
                    'Is this the initial synch?
                    If (m_State.ItemCount() = 0) Then
                        InitialSynch = True
                    Else
                        InitialSynch = False
                    End If
                    ' When the service reports zero or fewer items, any local items are replaced
                    ' by saving an empty list with the True flag. No hashes are requested.
                    If (TotalItems <= 0) Then
                        'No items defined.
                        If (m_State.ItemCount() > 0) Then
                            Dim tsList As New List(Of DataItems.TestClient)
                            If (m_State.SaveTestItems(tsList, True) = False) Then
                                Result = False
                            End If
                        End If
                    Else
                        ids = New List(Of String)
                        Dim serverHashes As Dictionary(Of String, String) = New Dictionary(Of String, String)()
                        Dim newItems As Dictionary(Of String, DataItems.TestClient) = New Dictionary(Of String, DataItems.TestClient)()
                        ' Local ID-to-hash map. A null map is treated as empty, which makes every
                        ' service item count as new.
                        itemHashes = m_State.GetItemHashes()
                        If (itemHashes Is Nothing) = True Then itemHashes = New Dictionary(Of String, String)()

                        'Pull items from the service in blocks.
                        For index = 0 To TotalItems - 1 Step SYNCH_ITEMS_LIMIT
                            Try
                                ' The connection is checked again for each block. A lost
                                ' connection marks CheckFailures so the deletion pass cannot act
                                ' on partial data.
                                If (ConnectToService().Success = False) Then
                                    Result = False
                                    CheckFailures = True
                                Else
                                    ids.Clear()
                                    rangeHashes = Nothing
                                    'Pull a block of hash codes from the service.
                                    Try
                                        ' A failure here is caught locally and leaves rangeHashes
                                        ' as Nothing, which the check below turns into
                                        ' CheckFailures.
                                        rangeHashes = m_Client.GetItemHashRange(index, SYNCH_ITEMS_LIMIT)
                                    Catch ex As Exception
                                        Result = False
                                        CheckFailures = True
                                    End Try
                                    If (rangeHashes Is Nothing) Then
                                        Result = False
                                        CheckFailures = True
                                    End If
                                    If (rangeHashes Is Nothing = False) Then
                                        If (rangeHashes.Count > 0) Then
                                            'Identify items that need to be updated.
                                            For Each key As String In rangeHashes.Keys
                                                If (String.IsNullOrWhiteSpace(key) = False) Then
                                                    ' An ID already seen in an earlier block is skipped,
                                                    ' so its first hash wins and it is requested at most
                                                    ' once.
                                                    If (serverHashes.ContainsKey(key) = False) Then
                                                        smItemHash = rangeHashes.Item(key)
                                                        serverHashes.Add(key, smItemHash)
                                                        ' An ID that is not known locally is new and must be
                                                        ' downloaded.
                                                        If (itemHashes.ContainsKey(key) = False) Then
                                                            'New item.
                                                            ids.Add(key)
                                                            Continue For
                                                        End If
                                                        ' A known ID whose local hash differs from the
                                                        ' service hash, compared case-sensitively, has
                                                        ' changed. Identical hashes need no download.
                                                        If (StrComp(itemHashes.Item(key), smItemHash, CompareMethod.Binary) <> 0) Then
                                                            'Item changed.
                                                            ids.Add(key)
                                                            Continue For
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            'Download updated items.
                                            If (ids.Count > 0) Then
                                                Dim iList As List(Of TestItem) = Nothing
                                                ' Download failures set Result to False but not
                                                ' CheckFailures. This block's hashes were read in
                                                ' full, so the deletion pass can still use them.
                                                If (ConnectToService().Success = False) Then
                                                    Result = False
                                                Else
                                                    Try
                                                        iList = m_Client.GetItemsByID(ids)
                                                    Catch ex As Exception
                                                        Result = False
                                                    End Try
                                                    ' A null item list fails the block. An empty list is
                                                    ' accepted without error.
                                                    If ((iList Is Nothing) = True) Then
                                                        Result = False
                                                    ElseIf (iList.Count > 0) Then
                                                        For Each tItem As TestItem In iList
                                                            If ((tItem Is Nothing) = False) Then
                                                                Dim key As String = tItem.ItemID
                                                                If (String.IsNullOrWhiteSpace(key) = False) Then
                                                                    ' Null items, blank IDs and IDs already collected
                                                                    ' are skipped, so each ID appears once in newItems.
                                                                    If (newItems.ContainsKey(key) = False) Then
                                                                        Dim tsItem As DataItems.TestClient =
                                                                                Converters.TestConverter.ToClient(tItem)
                                                                        newItems.Add(key, tsItem)
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' An unexpected exception in one block fails the result and is
                                ' traced, and the loop moves on to the next block. This path does
                                ' not set CheckFailures.
                                Result = False
                                Trace.WriteLine(ex.ToString)
                            End Try
                        Next

                        'Check for deleted items.
                        If (CheckFailures = False) Then
                            ' Deletion pass: local IDs missing from the full set of service hashes
                            ' were deleted on the service. For example, local A, B, C and service
                            ' A, C remove B.
                            If (itemHashes.Count > 0) Then
                                'Find the IDs of items known by the proxy but no longer 
                                'found on the service.
                                Dim rList As New List(Of String)
                                For Each key As String In itemHashes.Keys
                                    If (serverHashes.ContainsKey(key) = False) Then
                                        rList.Add(key)
                                    End If
                                Next
                                'Remove items from the proxy that have been deleted on the service.
                                If (rList.Count > 0) Then
                                    ' Removal happens before new items are saved, so a failed
                                    ' removal does not prevent the save.
                                    If (m_State.RemoveTestItems(rList) = False) Then
                                        Result = False
                                    End If
                                End If
                            End If
                        End If

                        ' All new and changed items from every block are saved in one call.
                        ' AnySavedItems tells PerformSynch to check for new failures.
                        If (newItems.Count > 0) Then
                            'Save new/updated items.
                            AnySavedItems = True
                            Dim tsList As List(Of DataItems.TestClient) = newItems.Values.ToList()
                            ' InitialSynch was captured before any items were removed or saved, so
                            ' it still reflects whether the local state started empty.
                            If (m_State.SaveTestItems(tsList, InitialSynch) = False) Then
                                Result = False
                            End If
                        End If
                    End If
                End If

                Return Result

            Catch fex As FaultException(Of ServiceDeniedException)
                m_ConnectState = ProxySupport.ProxyCodes.ServiceDenied
                Return False
            Catch ex As CommunicationObjectFaultedException
                Return False
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function
        '#########################################################################################################

        'Requests that the proxy expire the password.
        Public Sub ExpirePassword()
            Try
                ' Expiry is delegated to m_PassManager; any exception is traced and swallowed.
                m_PassManager.ExpireNow()
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        'Displays a UI to obtain a password.
        Private Function GetServicePassword(ByVal Owner As Windows.Window, ByVal AllowIgnore As Boolean, ByRef Password As String) As ProxySupport.PasswordResults
            Dim pWin As PasswordWindow
            Dim Result As ProxySupport.PasswordResults = ProxySupport.PasswordResults.Invalid
            ' Password is cleared first so that every non-Valid result returns an empty string.
            Password = ""

            Try
                ' Interlocked.Increment returns 1 only for the first caller. Later concurrent
                ' callers skip the window and get Invalid.
                If (System.Threading.Interlocked.Increment(m_PassWinCount) = 1) Then
                    'Display the window.
                    Try
                        pWin = New PasswordWindow()
                        pWin.AllowIgnore = AllowIgnore
                        pWin.Owner = Owner
                        pWin.ShowDialog()
                        ' DialogResult is a nullable Boolean, so a closed dialog with no result
                        ' counts as not confirmed. An empty password is Ignore only when
                        ' AllowIgnore is set; otherwise it stays Invalid.
                        If pWin.DialogResult Then
                            Password = pWin.EnteredPassword
                            If (Password.Length > 0) Then
                                Result = ProxySupport.PasswordResults.Valid
                            ElseIf (AllowIgnore = True) Then
                                Result = ProxySupport.PasswordResults.Ignore
                            End If
                        End If

                    Catch ex As Exception
                        Trace.WriteLine(ex.ToString)
                    Finally
                        pWin = Nothing
                    End Try
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' The count is decremented for every caller, including those that did not show the
                ' window, so it returns to zero after each call.
                System.Threading.Interlocked.Decrement(m_PassWinCount)
            End Try

            Return Result
        End Function

        'Updates the service access token.
        Private Function RefreshAccessToken() As Boolean
            ' Uses the password already held by m_PassManager to get a new token without
            ' prompting.
            Return RefreshAccessToken(m_PassManager.Password)
        End Function

        'Updates the service access token.
        Private Function RefreshAccessToken(ByVal Password As String) As Boolean
            Dim fResult As Boolean = False
            Try
                Dim newAccess As String
                ' A stopped proxy returns False without contacting the service.
                If (m_StopSignal.Stopped() = True) Then Return fResult
                If ClientIsOpen() Then
                    ' The password is saved whenever the service returns a non-blank token. True
                    ' is returned only when that token differs from the one already in
                    ' ClientHeaders, so an unchanged token gives False even though the password
                    ' was kept.
                    newAccess = m_Client.GetAccessToken(Password)
                    If (String.IsNullOrWhiteSpace(newAccess) = False) Then
                        'New access granted.
                        'Save the password.
                        m_PassManager.Password = Password
                        If (StrComp(newAccess, ClientHeaders.AccessToken, CompareMethod.Binary) <> 0) Then
                            ClientHeaders.AccessToken = newAccess
                            fResult = True
                        End If
                    End If
                End If

            Catch ex As CommunicationObjectFaultedException
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return fResult
        End Function

        'Provides common processing for responding to proxy results.
        Public Function HandleProxyResult(ByVal Owner As Windows.Window, ByVal Result As ProxyResult) As Boolean
            Dim Retry As Boolean = True
            Dim password As String = ""
            Dim pResult As ProxySupport.PasswordResults
            Dim msgPrompt As MsgBoxResult = MsgBoxResult.Ok

            Try
                ' A null result is replaced by a new ProxyResult, so the Select below always has a
                ' code to read.
                If (Result Is Nothing) Then
                    Result = New ProxyResult
                End If
                Select Case Result.Code
                    Case ProxySupport.ProxyCodes.Success
                        'No action required.  Allow retry.
                        Retry = True
                    Case ProxySupport.ProxyCodes.ServiceDenied
                        ' ServiceDenied prompts without an ignore option. A valid password
                        ' refreshes the token and returns False; a cancelled or empty entry keeps
                        ' the return value True.
                        pResult = GetServicePassword(Owner, False, password)
                        If (pResult = ProxySupport.PasswordResults.Valid) Then
                            'No retry - prevents infinite loop for bad password.
                            Retry = False
                            'Set the service access token.
                            RefreshAccessToken(password)
                        End If
                    Case ProxySupport.ProxyCodes.WindowsDenied
                        ' The remaining codes show RetryCancel message boxes. Only the user's
                        ' button choice, checked after the Select, changes the return value.
                        msgPrompt = MsgBox("The request could not be completed.  Windows access was denied.", (CType(MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, MsgBoxStyle)), "Access Denied")
                    Case ProxySupport.ProxyCodes.RemoteDenied
                        msgPrompt = MsgBox("The host does not allow changes from remote connections.", (CType(MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, MsgBoxStyle)), "Access Denied")
                    Case ProxySupport.ProxyCodes.NotFound
                        msgPrompt = MsgBox("Failed to communicate with the monitor service.", (CType(MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, MsgBoxStyle)), "Service Not Found")
                    Case ProxySupport.ProxyCodes.BadVersion
                        msgPrompt = MsgBox("The request could not be completed.  A newer version of the client may be required.", (CType(MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, MsgBoxStyle)), "Invalid Version")
                    Case ProxySupport.ProxyCodes.BadConfig
                        msgPrompt = MsgBox("The request could not be completed.  An invalid service configuration was detected.", (CType(MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, MsgBoxStyle)), "Invalid Configuration")
                    Case ProxySupport.ProxyCodes.SynchRequired
                        msgPrompt = MsgBox("Data synchronization is pending.  Please try again.", (CType(MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, MsgBoxStyle)), "System Busy")
                    Case Else
                        msgPrompt = MsgBox("The request could not be completed at this time.", (CType(MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, MsgBoxStyle)), "System Error")
                End Select

                ' Clicking Retry returns False; Cancel, Success and any exception return True.
                If (msgPrompt = MsgBoxResult.Retry) Then
                    Retry = False
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return Retry
        End Function

        'Returns a value indicating that the state object can be accessed.
        Private Function CanHandleStateEvent() As Boolean
            ' And, not AndAlso, is used, so all three parts are always evaluated. The state must
            ' be ready, no synch may be running, and the proxy must not be stopped.
            If (m_StateReady And (m_SynchActive = False) And (m_StopSignal.Stopped() = False)) Then
                Return True
            End If
            Return False
        End Function
        '-============================================================================
        'Calls a remote client to close all remotes.
        Private Sub CloseAllRemotesRequested() Implements IMonitorEvents.CloseAllRemotesRequested
            Try
                ' Post queues the work on the user interface context and returns at once, so the
                ' service callback never waits for the handlers. The posted work catches its own
                ' exceptions.
                m_SynchContext.Post(
                    Sub()
                        RaiseCloseAllRemotesEvent()
                    End Sub, Nothing)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        'Signals clients to close all remotes.
        Public Event CloseAllRemotesEvent As CloseAllRemotesEventEventHandler
        'Raises the close all remotes event.
        Private Sub RaiseCloseAllRemotesEvent()
            Try
                ' Subscribers run on the user interface thread because this method is reached only
                ' through the posted delegate.
                RaiseEvent CloseAllRemotesEvent(Me, New EventArgs)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        '-============================================================================

        Private Sub ConfigFileOpened(ByVal obj As ServerState) Implements IMonitorEvents.ConfigFileOpened
            Try
                ' A config-file notification is handled exactly like a new session: it clears the
                ' items and forces a synch.
                m_SynchContext.Post(
                    Sub(ByVal a As Object)
                        NewSessionCreatedEvent(CType(a, ServerState))
                    End Sub, obj)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        '-============================================================================
        'Signals that communications were restarted.
        Private Sub NewSessionCreated(ByVal obj As ServerState) Implements IMonitorEvents.NewSessionCreated
            Try
                ' The service state object is passed as the Post argument and cast back inside the
                ' delegate.
                m_SynchContext.Post(
                    Sub(ByVal a As Object)
                        NewSessionCreatedEvent(CType(a, ServerState))
                    End Sub, obj)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        'Processes communications restart event.
        Private Sub NewSessionCreatedEvent(ByVal obj As ServerState)
            Try
                ' Items are cleared only when state events may be handled. SynchNow(True) is
                ' requested either way, so a busy or rebuilding proxy still re-synchs afterwards.
                If (CanHandleStateEvent() = True) Then
                    'Convert the service state into client state data 
                    'and reset the client state.
                    Dim newState As DataItems.ServerState = Converters.ServerStateConverter.Convert(obj)
                    m_State.ClearTestItems(newState)
                End If
                'Signal to synch with the service to acquire the items.
                SynchNow(True)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        '-============================================================================
        'Signals that the server state has changed.
        Private Sub MultiItemsChanged(ByVal obj As ServerState) Implements IMonitorEvents.MultiItemsChanged
            Try
                m_SynchContext.Post(
                    Sub(ByVal a As Object)
                        MultiItemsChangedEvent(CType(a, ServerState))
                    End Sub, obj)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        'Processes a state change event.
        Private Sub MultiItemsChangedEvent(ByVal obj As ServerState)
            Try
                ' The pushed state is applied only when allowed and not null. SynchNow(False) then
                ' runs in every case to fetch any data the state refers to.
                If (CanHandleStateEvent() = True) Then
                    If (obj Is Nothing = False) Then
                        'Convert the service state into client state data.
                        Dim newState As DataItems.ServerState = Converters.ServerStateConverter.Convert(obj)
                        'Flush and reload all by ID data.
                        m_State.SetServerState(newState)
                    End If
                End If
                'SynchNow to obtain new data from the service.
                SynchNow(False)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        '-============================================================================
        Private Sub MultiStateChanged(ByVal obj As TestMultiResult) Implements IMonitorEvents.MultiStateChanged
            Try
                ' Readiness is checked on the callback thread to avoid posting needless work. It
                ' is checked again in MultiStateEvent because the state can change before the
                ' posted delegate runs.
                If (CanHandleStateEvent() = True) Then
                    m_SynchContext.Post(
                        Sub(ByVal a As Object)
                            MultiStateEvent(CType(a, TestMultiResult))
                        End Sub, obj)
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        'Processes the multi-state changed event.
        Private Sub MultiStateEvent(ByVal obj As TestMultiResult)
            Try
                If (CanHandleStateEvent() = True) Then
                    If ((obj Is Nothing = False) _
                                AndAlso (obj.Items Is Nothing = False)) Then
                        ' Null results, null item lists and empty item lists are ignored, so only
                        ' non-empty results are converted and applied.
                        If (obj.Items.Count > 0) Then
                            Dim newItem As DataItems.TestMultiResult = Converters.TestMultiResultConverter.Convert(obj)
                            m_State.UpdateTestMultiResult(newItem)
                        End If
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        '-============================================================================
        'Signals that an item was cleared.
        Friend Event ClearItemComplete As ClearItemCompleteEventHandler
        'Signals that an item was cleared.
        Public Sub NotifyClearComplete(ByVal obj As TestStateResult) Implements IMonitorEvents.NotifyClearComplete
            Try
                ' Unlike the other handlers, this event is raised directly on the calling thread
                ' without Post and without the CanHandleStateEvent check.
                Dim ti As DataItems.TestStateResult(Of DataItems.TestClient) = Converters.TestStateResultConverter.ToClient(obj)
                RaiseEvent ClearItemComplete(Me, ti)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        '-============================================================================

    End Class

End Namespace
