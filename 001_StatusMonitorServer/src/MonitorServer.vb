Imports MonitorContracts = StatusMonitor.Contracts
Imports MonitorConverters = StatusMonitor.Converters
Imports MonitorDataItems = StatusMonitor.DataItems
Imports MonitorSettings = StatusMonitor.Settings
Imports MonitorStateMgr = StatusMonitor.StateManager
Imports MonitorSupport = StatusMonitor.Support
Imports MonitorTrackers = StatusMonitor.Trackers

Imports System.IO
Imports System.Globalization
Imports System.ServiceModel

''' <summary>
''' One instance serves every client, and Reentrant lets a call carry on while it makes outbound
''' callbacks. All shared state here, m_Clients above all, is reached from many threads at once
''' and must only be touched under m_ClientLock.
''' </summary>
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Reentrant, InstanceContextMode:=InstanceContextMode.Single)> Public Class MonitorServer
    Implements MonitorContracts.IMonitorService

    Private m_ClientLock As Object = Nothing
    Private m_State As MonitorStateMgr.ServerStateManager = Nothing
    Private m_Clients As Dictionary(Of String, MonitorContracts.IMonitorEvents) = Nothing

    'Public Events
    Public Event ActivateHeartRequested(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ActivateUDPRequested(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ClearExtSuperRequested(ByVal sender As Object, ByVal e As MonitorDataItems.ClearItemEventArgs)
    Public Event TestEMailCanceled(ByVal sender As Object, ByVal e As EventArgs)
    Public Event TestEMailRequested(ByVal sender As Object, ByVal e As MonitorDataItems.TestMailEventArgs)
    Public Event TestMQTTCanceled(ByVal sender As Object, ByVal e As StatusMonitor.DataItems.TestMQTTEventArgs)
    Public Event TestMQTTRequested(ByVal sender As Object, ByVal e As StatusMonitor.DataItems.TestMQTTEventArgs)
    Public Event TestSyslogRequested(ByVal sender As Object, ByVal e As StatusMonitor.Settings.SyslogSettings)
    Public Event TestVAlertCanceled(ByVal sender As Object, ByVal e As EventArgs)
    Public Event TestVAlertRequested(ByVal sender As Object, ByVal e As MonitorDataItems.TestVAlertEventArgs)

    ''' <summary>
    ''' obj must not be Nothing, because the AddHandler calls below throw on a missing state
    ''' manager. The handlers are not removed anywhere in this class, so the state manager keeps
    ''' this server reachable for as long as it lives.
    ''' </summary>
    Public Sub New(ByVal obj As MonitorStateMgr.ServerStateManager)
        m_State = obj

        m_ClientLock = New Object
        m_Clients = New Dictionary(Of String, MonitorContracts.IMonitorEvents)

        AddHandler m_State.ServerStateRefreshed, AddressOf HandleServerStateChanged
        AddHandler m_State.TestResultMultiChanged, AddressOf HandleTestResultMultiChanged
        AddHandler m_State.TestResultSingleChanged, AddressOf HandleTestResultSingleChanged
    End Sub

#Region "Client Communication"
#Region "Client Connection Handlers"
    Private Function InitConnectParams() As MonitorContracts.ConnectParams
        Dim RetVal As MonitorContracts.ConnectParams = Nothing
        Dim TrackState As MonitorTrackers.TrackParams = Nothing

        RetVal = New MonitorContracts.ConnectParams(MonitorContracts.ConnectParams.ResultCodes.None)
        RetVal.ServiceVersion = m_State.ToolVersion
        ' Connect compares against these 8s. A ContractVersion below 8 is rejected, and a
        ' TrackVersion below ServiceState.Version gets IncorrectTrackVersion. Keep these
        ' numbers in step with each other.
        RetVal.ContractVersion = 8
        RetVal.AccessToken = String.Empty

        If m_State IsNot Nothing Then
            TrackState = m_State.GetTrackParams()
        End If

        ' When the manager has no track state, a blank TrackParams at version 8 is sent, so
        ' the version check in Connect still has something to compare against.
        If TrackState Is Nothing Then
            RetVal.ServiceState = New MonitorContracts.TrackParams
            RetVal.ServiceState.Version = 8
        Else
            RetVal.ServiceState = MonitorConverters.TrackParamsConverter.Convert(TrackState)
        End If

        Return RetVal
    End Function

    Public Sub CheckClientConnections()
        'Purpose: Checks the existing connections to find any dead connections.
        Dim ClientID As String
        Dim Client As MonitorContracts.IMonitorEvents
        Dim State As ServiceModel.CommunicationState
        Dim DeadClients As List(Of String)
        Dim Enumerator As Dictionary(Of String, MonitorContracts.IMonitorEvents).Enumerator
        Dim Remotes As Integer = 0

        ' Monitor locks are reentrant on the same thread. Connect and Disconnect call this
        ' while already holding m_ClientLock, and the nested lock taken inside
        ' RemoveCallbackChannel does not block.
        SyncLock m_ClientLock
            Try
                If m_Clients.Count > 0 Then
                    Enumerator = m_Clients.GetEnumerator
                    ' Keys are collected first and removed only after the loop ends. Removing
                    ' from m_Clients while its enumerator is live would make the next MoveNext
                    ' throw.
                    DeadClients = New List(Of String)
                    Do While Enumerator.MoveNext
                        Try
                            ClientID = Enumerator.Current.Key
                            Client = Enumerator.Current.Value
                            ' Only Opened channels count toward Remotes. Created and Opening
                            ' channels are neither counted nor removed. A failure reading one
                            ' channel is traced, and the loop goes on to the next.
                            State = CType(Client, ServiceModel.ICommunicationObject).State
                            Select Case State
                                Case ServiceModel.CommunicationState.Opened
                                    'This is ok.
                                    If Common.IsRemote(CType(Client, ServiceModel.IClientChannel).LocalAddress.Uri.Scheme) Then
                                        'Record that there is a remote connected
                                        Remotes += 1
                                    End If
                                Case ServiceModel.CommunicationState.Closed, ServiceModel.CommunicationState.Closing, ServiceModel.CommunicationState.Faulted
                                    'Save the keys for a call to the remove callback func below
                                    DeadClients.Add(ClientID)
                            End Select
                        Catch ex As Exception
                            Trace.WriteLine(ex.ToString)
                        End Try
                    Loop
                    If DeadClients.Count > 0 Then
                        For Each ClientID In DeadClients
                            RemoveCallbackChannel(ClientID)
                        Next
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' This runs even after an exception, so the state manager always receives a
                ' count. With no clients the count is 0. After a failure it is whatever had
                ' been counted up to that point.
                If m_State IsNot Nothing Then m_State.SetRemoteConnects(Remotes)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Registers the caller's callback channel under its ClientID header and returns the
    ''' service state. The checks run in order: contract version, track version, remote
    ''' permission, then password. The first failure sets ResultCode and stops registration.
    ''' ResultCode becomes Success only once a channel is in m_Clients. It stays None when the
    ''' ClientID header is missing or registration failed.
    ''' </summary>
    Public Function Connect(ByVal ContractVersion As Integer, ByVal TrackVersion As Integer, ByVal Password As String) As MonitorContracts.ConnectParams Implements MonitorContracts.IMonitorService.Connect
        Dim ClientID As String
        Dim AccessInfo As MonitorStateMgr.AccessInfo
        Dim IsLocal As Boolean
        Dim IsValidPassword As Boolean
        Dim AddedChannel As Boolean
        Dim RetVal As MonitorContracts.ConnectParams = Nothing

        RetVal = InitConnectParams()

        Try
            'START WITH FALSE RESULT
            IsValidPassword = False

            ' Clients below contract 8 are rejected before any access check runs. This minimum
            ' matches ContractVersion in InitConnectParams.
            If ContractVersion < 8 Then
                RetVal.ResultCode = MonitorContracts.ConnectParams.ResultCodes.InvalidContractVersion
            ElseIf TrackVersion < RetVal.ServiceState.Version Then
                'Contract Version must be the same before sending back Test Items
                RetVal.ResultCode = MonitorContracts.ConnectParams.ResultCodes.IncorrectTrackVersion
            Else
                ' Only remote callers go through the AllowRemote and password checks. A local
                ' caller reaches registration with ResultCode still None.
                IsLocal = Common.IsLocalRequest()
                AccessInfo = m_State.GetAccessInfo()
                IsValidPassword = AccessInfo.ValidPassword(Password)
                'Check for permission to make a remote connection
                If Not IsLocal Then
                    If Not AccessInfo.AllowRemote Then
                        RetVal.ResultCode = MonitorContracts.ConnectParams.ResultCodes.RemoteDenied
                    ElseIf Not IsValidPassword Then
                        RetVal.ResultCode = MonitorContracts.ConnectParams.ResultCodes.InvalidPassword
                    End If
                End If

                'Get and register the client callback channel if everything is ok
                If RetVal.ResultCode = MonitorContracts.ConnectParams.ResultCodes.None Then
                    ClientID = Common.GetClientHeader("ClientID")
                    If Not String.IsNullOrWhiteSpace(ClientID) Then
                        Dim CallbackChannel As MonitorContracts.IMonitorEvents
                        SyncLock m_ClientLock
                            Try
                                ' An open channel under the same ID is kept and reported as
                                ' connected. AddedChannel stays False, so the remote count is
                                ' not refreshed. A channel in any other state is removed so
                                ' that a fresh one can replace it.
                                If m_Clients.ContainsKey(ClientID) Then
                                    'Check if it is still open
                                    If CType(m_Clients(ClientID), ServiceModel.ICommunicationObject).State = ServiceModel.CommunicationState.Opened Then
                                        'This is ok.  Just set result code to indicate we are connected
                                        RetVal.ResultCode = MonitorContracts.ConnectParams.ResultCodes.Success
                                    ElseIf RemoveCallbackChannel(ClientID) Then     'Try to remove the bad/old channel
                                        AddedChannel = True
                                    End If
                                End If
                                ' If the old channel could not be removed, the key is still
                                ' present. No new channel is added and ResultCode stays None.
                                If Not m_Clients.ContainsKey(ClientID) Then
                                    ' GetCallbackChannel reads the OperationContext of this
                                    ' call, so registration has to happen on the request
                                    ' thread.
                                    CallbackChannel = OperationContext.Current.GetCallbackChannel(Of MonitorContracts.IMonitorEvents)()
                                    m_Clients.Add(ClientID, CallbackChannel)
                                    RetVal.ResultCode = MonitorContracts.ConnectParams.ResultCodes.Success
                                    AddedChannel = True
                                End If
                            Catch ex As Exception
                                Trace.WriteLine(ex.ToString)
                            Finally
                                ' CheckClientConnections takes m_ClientLock again on this
                                ' thread, which the Monitor allows. It also removes any other
                                ' dead channels it finds.
                                If AddedChannel Then
                                    'Update the remote client counts
                                    CheckClientConnections()
                                End If
                            End Try
                        End SyncLock

                        If RetVal.ResultCode = MonitorContracts.ConnectParams.ResultCodes.Success Then
                            ' A token is handed out only to a caller whose channel is
                            ' registered. A rejected or unregistered caller keeps the empty
                            ' AccessToken set in InitConnectParams.
                            If AccessInfo.CanReturnToken(Password, IsLocal) Then   'Check this after we have succeded with connection to help throttle brute force hack attempts
                                RetVal.AccessToken = AccessInfo.AccessToken
                            End If
                        Else
                            'Failed to register channel
                            '         This will mean that we can not callback to update the client...
                        End If
                    Else
                        'Callback channel ID was not passed
                        '         This will mean that we can not callback to update the client...
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function Disconnect() As Boolean Implements MonitorContracts.IMonitorService.Disconnect
        'RETURNS TRUE IF DISCONNECT WAS SUCCESSFUL

        Dim RetVal As Boolean

        Try
            'START WITH FALSE RESULT
            RetVal = False

            Dim ClientID As String = Common.GetClientHeader("ClientID")
            ' An ID that is not registered counts as already disconnected and returns True. A
            ' missing header returns False without touching m_Clients.
            If Not String.IsNullOrWhiteSpace(ClientID) Then
                'This will be the normal path when called by the client
                'This ID goes with the client if connected by service channel
                '-OR-
                'Only the server before shutdown passes this
                'When it calls this method to remove all client channels
                SyncLock m_ClientLock
                    If m_Clients.ContainsKey(ClientID) Then
                        RetVal = RemoveCallbackChannel(ClientID)
                    Else
                        RetVal = True
                    End If
                    ' The recount runs even when the ID was not registered, and it also clears
                    ' out any other dead channels.
                    If RetVal Then
                        'Update the remote client counts
                        CheckClientConnections()
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns an empty string unless CanReturnToken accepts the password for this caller's
    ''' location. Failures are traced and also return an empty string.
    ''' </summary>
    Public Function GetAccessToken(ByVal Password As String) As String Implements MonitorContracts.IMonitorService.GetAccessToken
        'ONLY RETURN A TOKEN IF A VALID PASSWORD IS SUPPLIED

        Dim RetVal As String = String.Empty
        Dim IsLocal As Boolean
        Dim AccessInfo As MonitorStateMgr.AccessInfo

        Try
            IsLocal = Common.IsLocalRequest()
            AccessInfo = m_State.GetAccessInfo()

            If AccessInfo.CanReturnToken(Password, IsLocal) Then
                RetVal = AccessInfo.AccessToken
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when there are no clients or the scan throws, so
    ''' callers test for both. Only Opened channels are included. The list is a snapshot, so the
    ''' sending happens later without holding m_ClientLock.
    ''' </summary>
    Private Function GetClientsForEvent(ByVal ExcludeCurrent As Boolean) As List(Of MonitorContracts.IMonitorEvents)
        'NOTE: ***ALWAYS*** CALL THIS FUNC FROM A *NON-EVENT* CALLBACK.  THE MINIMUM AMOUNT OF TIME NEEDS TO BE TAKEN
        '              WHEN IN WHAT CAN BE AN EVENT CALLBACK.  THIS IS TO PREVENT A DEADLOCK WHEN SETTING COMMAND
        '              STATUS IN RESPONSE TO THE SAME EVENT THAT IS CALLING BACK INTO THIS COMMAND...

        Dim ClientID, RequestID As String
        Dim Client As MonitorContracts.IMonitorEvents
        Dim RetVal As List(Of MonitorContracts.IMonitorEvents) = Nothing

        Try
            Dim Enumerator As Dictionary(Of String, MonitorContracts.IMonitorEvents).Enumerator
            SyncLock m_ClientLock
                'Get the list of callback channels to use in the event
                If m_Clients.Count > 0 Then
                    If ExcludeCurrent Then
                        ' The header belongs to the OperationContext of the current request,
                        ' so ExcludeCurrent only works when this runs on that request's
                        ' thread. The notification handlers below all pass False.
                        RequestID = Common.GetClientHeader("ClientID")
                    Else
                        RequestID = String.Empty
                    End If
                    Enumerator = m_Clients.GetEnumerator
                    RetVal = New List(Of MonitorContracts.IMonitorEvents)
                    Do While Enumerator.MoveNext
                        ClientID = Enumerator.Current.Key
                        Client = Enumerator.Current.Value
                        If Client IsNot Nothing Then
                            'Check if it is still open
                            If CType(Client, ServiceModel.ICommunicationObject).State = ServiceModel.CommunicationState.Opened Then
                                If ExcludeCurrent Then
                                    ' The binary comparison is case-sensitive, so "abc" and
                                    ' "ABC" are treated as different clients.
                                    If StrComp(ClientID, RequestID, CompareMethod.Binary) <> 0 Then
                                        RetVal.Add(Client)
                                    End If
                                Else
                                    RetVal.Add(Client)
                                End If
                            End If
                        End If
                    Loop
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns False when the ID is not registered or removal throws. Callers take the lock
    ''' again around this call, and the Monitor allows that.
    ''' </summary>
    Public Function RemoveCallbackChannel(ByVal ClientID As String) As Boolean
        'Purpose: To remove a reference to a service callback channel for this client
        'RETURNS TRUE IF CHANNEL WAS REMOVED

        Dim RetVal As Boolean, Client As MonitorContracts.IMonitorEvents

        Try
            SyncLock m_ClientLock
                'Only look for the previous client registration to remove it
                '-AND-
                'Only after the adding of the call back channel to the dictionary
                'Can we call the method availble in this service contract
                If m_Clients.ContainsKey(ClientID) Then
                    Client = m_Clients(ClientID)
                    ' The entry leaves the dictionary before the channel is torn down, so an
                    ' event snapshot taken after this point cannot pick it up. Abort ends the
                    ' channel at once whatever its state, while Close would throw on a faulted
                    ' channel.
                    If m_Clients.Remove(ClientID) Then
                        'Success
                        RetVal = True
                        CType(Client, ServiceModel.IClientChannel).Abort()
                        CType(Client, IDisposable).Dispose()
                        Client = Nothing
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function
#End Region

#Region "Request Handlers"
    Public Function ActivateHeart() As Boolean Implements MonitorContracts.IMonitorService.ActivateHeart
        'NOTE:  RAISES AN EVENT WITH THE REQUEST TO MOVE TO ANOTHER SERVER ID (SOURCE HEART SHOULD DO THIS AUTOMATICALLY)
        Dim RetVal As Boolean

        ' ValidateRequest sits outside the Try, so its FaultException reaches the client
        ' instead of being traced and turned into a False result. Moving it inside the Try
        ' would hide access failures. The same holds for every operation below.
        ValidateRequest()

        Try
            ' RaiseEvent with no handlers does nothing. True only means that no handler threw,
            ' not that any work was done.
            RaiseEvent ActivateHeartRequested(Me, New System.EventArgs)
            RetVal = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = False
        End Try

        Return RetVal
    End Function

    Public Function ActivateRemote() As Boolean Implements MonitorContracts.IMonitorService.ActivateRemote
        Dim RetVal As Boolean

        ValidateRequest()

        Try
            RetVal = m_State.ActivateRemote()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function ActivateUDP() As Boolean Implements MonitorContracts.IMonitorService.ActivateUDP
        'NOTE:  RAISES AN EVENT WITH THE REQUEST TO MOVE TO ANOTHER SERVER ID (SOURCE HEART SHOULD DO THIS AUTOMATICALLY)
        Dim RetVal As Boolean

        ValidateRequest()

        Try
            RaiseEvent ActivateUDPRequested(Me, New System.EventArgs)
            RetVal = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = False
        End Try

        Return RetVal
    End Function

    Public Function AddTestItem(ByVal Item As MonitorContracts.TestItem) As MonitorContracts.TestStateResult Implements MonitorContracts.IMonitorService.AddTestItem
        Dim RetVal As MonitorContracts.TestStateResult
        Dim sItem As MonitorDataItems.TestServer

        ' With both ForChanges and ForSystemID, the caller needs a valid token wherever
        ' ValidateAccess asks for one, and its MonitorSystemID header must match. Edits from a
        ' client holding an out-of-date system ID are refused.
        ValidateRequest(True, True)

        RetVal = New MonitorContracts.TestStateResult
        Try
            If Item IsNot Nothing Then
                'CONVERT TO INTERNAL MODEL
                sItem = MonitorConverters.TestConverter.ToServer(Item)

                'Add the item & change the contract state result to the return structure for the service operation
                '- CONVERT TO CONTRACT REPRESENTATION OF TEST ITEM
                RetVal = MonitorConverters.TestStateResultConverter.ToContract(m_State.AddTestItem(sItem))
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' ExcludeCurrent is True because the caller already has the result as the return
            ' value. Every other open client gets TestAdded. A Nothing Item leaves the newly
            ' built RetVal in place.
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.TestAdded, RetVal, True)
        End Try

        Return RetVal
    End Function

    Public Function AddTestItemRange(ByVal Item As MonitorContracts.TestItem, ByVal UpperIP As String) As MonitorContracts.StateResult Implements MonitorContracts.IMonitorService.AddTestItemRange
        Dim retVal As MonitorContracts.StateResult
        Dim sItem As MonitorDataItems.TestServer

        ValidateRequest(True, True)

        'BUILD RESULT STRUCTURE FOR RETURN TO CLIENT
        retVal = New MonitorContracts.StateResult
        Try
            If Item IsNot Nothing Then
                'CONVERT TO INTERNAL MODEL
                sItem = MonitorConverters.TestConverter.ToServer(Item)

                'Add the list of items & change the status return structure for the service operation
                '- CONVERT TO CONTRACT REPRESENTATION OF TEST ITEM MULTI RESULT
                retVal = MonitorConverters.StateResultConverter.Convert(m_State.AddTestItemRange(sItem, UpperIP))
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' A range add is announced as a single MultiItemsChanged event carrying the new
            ' server state, not as one event per item.
            If retVal IsNot Nothing AndAlso retVal.Result Then RaiseClientEvent(EventTypes.MultiItemsChanged, retVal.State, True)
        End Try

        Return retVal
    End Function

    Public Function CancelTestEmail() As Boolean Implements MonitorContracts.IMonitorService.CancelTestEmail
        Dim RetVal As Boolean

        ValidateRequest()

        Try
            RaiseEvent TestEMailCanceled(Me, New System.EventArgs)
            RetVal = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = False
        End Try

        Return RetVal
    End Function

    Public Function CancelTestMQTT(ByVal MessageID As String) As Boolean Implements MonitorContracts.IMonitorService.CancelTestMQTT
        Dim RetVal As Boolean = False

        ValidateRequest()

        Try
            If Not String.IsNullOrWhiteSpace(MessageID) Then
                Dim EventArgs As New StatusMonitor.DataItems.TestMQTTEventArgs
                EventArgs.MessageID = MessageID
                EventArgs.TestVals = Nothing
                ' A cancel without a MessageID returns False. TestVals is left Nothing,
                ' because a cancel carries only the ID.
                RaiseEvent TestMQTTCanceled(Me, EventArgs)
                RetVal = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function CancelTestVAlert() As Boolean Implements MonitorContracts.IMonitorService.CancelTestVAlert
        Dim RetVal As Boolean

        ValidateRequest()

        Try
            RaiseEvent TestVAlertCanceled(Me, New System.EventArgs)
            RetVal = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = False
        End Try

        Return RetVal
    End Function

    Public Function ChangeTestMethod(ByVal params As MonitorContracts.ChangeTestParams) As MonitorContracts.CountStateResult Implements MonitorContracts.IMonitorService.ChangeTestMethod
        Dim changeParams As MonitorDataItems.ChangeTestParams
        Dim retVal As MonitorContracts.CountStateResult

        ValidateRequest(True, True)

        retVal = New MonitorContracts.CountStateResult
        Try
            'Convert to internal
            changeParams = MonitorConverters.ChangeTestParamsConverter.Convert(params)
            'Change the test method & return it
            retVal = MonitorConverters.CountStateResultConverter.Convert(m_State.ChangeTestMethod(changeParams))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        Finally
            ' The notification here depends on Count > 0, not on Result.
            If retVal IsNot Nothing AndAlso retVal.Count > 0 Then RaiseClientEvent(EventTypes.MultiItemsChanged, retVal.State, True)
        End Try

        Return retVal
    End Function

    Public Function CloseAllRemotes() As Boolean Implements MonitorContracts.IMonitorService.CloseAllRemotes
        Dim RetVal As Boolean

        ' This requires change access but no system ID check. The event goes to every open
        ' client, the caller included, because the one-argument overload passes ExcludeCurrent
        ' as False.
        ValidateRequest(True, False)

        Try
            RaiseClientEvent(EventTypes.CloseAllRemotes)
            RetVal = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = False
        End Try

        Return RetVal
    End Function

    Public Function CreateNewSession() As MonitorContracts.StateResult Implements MonitorContracts.IMonitorService.CreateNewSession
        'CREATES A NEW SERVICE SESSION AND CHANGES THE SERVICE ID CURRENT FOR THE SERVER (THE SERVER WILL ALSO RAISE A CHANGED EVENT ON ITS OWN)

        Dim RetVal As New MonitorContracts.StateResult

        ValidateRequest(True, True)

        Try
            RetVal = MonitorConverters.StateResultConverter.Convert(m_State.CreateNewSession())
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.NewSession, RetVal.State, True)
        End Try

        Return RetVal
    End Function

    Public Function EditTestItem(ByVal Item As MonitorContracts.TestItem) As MonitorContracts.TestStateResult Implements MonitorContracts.IMonitorService.EditTestItem
        Dim RetVal As MonitorContracts.TestStateResult
        Dim sItem As MonitorDataItems.TestServer

        ValidateRequest(True, True)

        RetVal = New MonitorContracts.TestStateResult
        Try
            If Item IsNot Nothing Then
                'CONVERT TO INTERNAL MODEL
                sItem = MonitorConverters.TestConverter.ToServer(Item)

                'EDIT THE ITEM & CHANGE THE CONTRACT STATE RESULT TO THE RETURN STRUCTURE FOR THE SERVIC OPERATION
                '- CONVERT TO CONTRACT REPRESENTATION OF TEST ITEM
                RetVal = MonitorConverters.TestStateResultConverter.ToContract(m_State.EditTestItem(sItem))
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.TestModified, RetVal, True)
        End Try

        Return RetVal
    End Function

    Public Function GetAllItems() As List(Of MonitorContracts.TestItem) Implements MonitorContracts.IMonitorService.GetAllItems
        Dim RetVal As List(Of MonitorContracts.TestItem) = Nothing
        Dim Item As MonitorContracts.TestItem = Nothing
        Dim codeItems As List(Of MonitorDataItems.TestServer) = Nothing

        ValidateRequest()

        Try
            ' An empty list means the server has no items. Nothing means the read or
            ' conversion failed.
            RetVal = New List(Of MonitorContracts.TestItem)
            codeItems = m_State.GetAllItems()
            If codeItems IsNot Nothing Then
                For Each xItem As MonitorDataItems.TestServer In codeItems
                    Item = MonitorConverters.TestConverter.ToContract(xItem)
                    RetVal.Add(Item)
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    Public Function GetDeviceTypes() As List(Of MonitorContracts.DeviceType) Implements MonitorContracts.IMonitorService.GetDeviceTypes
        Dim RetVal As List(Of MonitorContracts.DeviceType) = Nothing
        Dim Item As MonitorContracts.DeviceType = Nothing
        Dim typeItems As List(Of MonitorDataItems.DeviceType) = Nothing

        ValidateRequest()

        Try
            RetVal = New List(Of MonitorContracts.DeviceType)
            typeItems = m_State.GetDeviceTypesList()
            If typeItems IsNot Nothing Then
                For Each tItem As MonitorDataItems.DeviceType In typeItems
                    Item = MonitorConverters.DeviceTypeConverter.Convert(tItem)
                    RetVal.Add(Item)
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    Public Function GetItemHashes() As Dictionary(Of String, String) Implements MonitorContracts.IMonitorService.GetItemHashes
        'RETURNS A DICTIONARY OF A NEIGHBOR ITEM HASH CODE, INDEXED BY ITEM/NEIGHBOR ID

        ValidateRequest()

        Try
            Return m_State.GetItemHashes()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' StartIndex and Count are passed to the state manager as given. Any error is traced and
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetItemHashRange(ByVal StartIndex As Integer, ByVal Count As Integer) As Dictionary(Of String, String) Implements MonitorContracts.IMonitorService.GetItemHashRange
        'RETURNS A DICTIONARY OF A NEIGHBOR ITEM HASH CODE, INDEXED BY ITEM/NEIGHBOR ID

        ValidateRequest()

        Try
            Return m_State.GetItemHashRange(StartIndex, Count)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function GetItemsByID(ByVal IDs As List(Of String)) As List(Of MonitorContracts.TestItem) Implements MonitorContracts.IMonitorService.GetItemsByID
        Dim RetVal As List(Of MonitorContracts.TestItem) = Nothing
        Dim Item As MonitorContracts.TestItem = Nothing
        Dim sItems As List(Of MonitorDataItems.TestServer) = Nothing

        ValidateRequest()

        Try
            RetVal = New List(Of MonitorContracts.TestItem)
            sItems = m_State.GetItemsByID(IDs)
            If sItems IsNot Nothing Then
                For Each xItem As MonitorDataItems.TestServer In sItems
                    Item = MonitorConverters.TestConverter.ToContract(xItem)
                    RetVal.Add(Item)
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    Public Function GetNetInterfaces() As List(Of MonitorContracts.NetInterface) Implements MonitorContracts.IMonitorService.GetNetInterfaces
        Dim xItem As MonitorSettings.NetInterface
        Dim cRef As MonitorContracts.NetInterface
        Dim xTypes As List(Of MonitorSettings.NetInterface)
        Dim cTypes As List(Of MonitorContracts.NetInterface)

        ValidateRequest()

        Try
            Dim ifaceID As String = m_State.GetNetInterfaceID()
            cTypes = New List(Of MonitorContracts.NetInterface)
            xTypes = MonitorStateMgr.NetworkInfo.GetNetInterfaces(ifaceID)
            If xTypes IsNot Nothing Then
                For Each xItem In xTypes
                    If xItem IsNot Nothing Then
                        cRef = MonitorConverters.NetInterfaceConverter.Convert(xItem)
                        cTypes.Add(cRef)
                    End If
                Next
            End If
            Return cTypes
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function GetSecureSettings() As MonitorContracts.SecureSettings Implements MonitorContracts.IMonitorService.GetSecureSettings
        Dim RetVal As MonitorContracts.SecureSettings = Nothing
        Dim Vals As MonitorSettings.SecureSettings = Nothing

        ValidateRequest()

        Try
            Vals = m_State.GetSecureSettings()
            If Vals IsNot Nothing Then
                'PREPARE VALUES FOR TRANSFER
                Vals.InitForDownload()
                RetVal = MonitorConverters.SecureSettingsConverter.Convert(Vals)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    Public Function GetServerParams() As MonitorContracts.ServerParams Implements MonitorContracts.IMonitorService.GetServerParams
        ValidateRequest()

        Try
            Return MonitorConverters.ServerParamsConverter.Convert(m_State.GetServerParams())
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function GetServerSettings() As MonitorContracts.ServerSettings Implements MonitorContracts.IMonitorService.GetServerSettings
        Dim RetVal As MonitorContracts.ServerSettings = Nothing
        Dim Vals As MonitorSettings.ServerSettings = Nothing

        ValidateRequest()

        Try
            Vals = m_State.GetServerSettings()
            If Vals IsNot Nothing Then
                'PREPARE VALUES FOR TRANSFER
                Vals.Mail.InitForDownload()
                Vals.MQTT.InitForDownload()
                Vals.Secure.InitForDownload()
                RetVal = MonitorConverters.ServerSettingsConverter.Convert(Vals)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    Public Function GetServerState() As MonitorContracts.ServerState Implements MonitorContracts.IMonitorService.GetServerState
        ValidateRequest()

        Try
            Return MonitorConverters.ServerStateConverter.Convert(m_State.GetServerState())
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function GetTrackParams() As MonitorContracts.TrackParams Implements MonitorContracts.IMonitorService.GetTrackParams
        Dim RetVal As MonitorContracts.TrackParams

        ValidateRequest()
        ' GetTrackParams also requires a registered callback channel that is not closed or
        ' faulted, so a client must Connect before polling track state.
        ValidateCallbackChannel()

        Try
            RetVal = MonitorConverters.TrackParamsConverter.Convert(m_State.GetTrackParams())
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    Public Function GetTestItem(ByVal ItemID As String) As MonitorContracts.TestItem Implements MonitorContracts.IMonitorService.GetTestItem
        Dim RetVal As MonitorContracts.TestItem = Nothing
        Dim xItem As MonitorDataItems.TestServer = Nothing

        ValidateRequest()

        Try
            xItem = m_State.GetTestItem(ItemID)
            If xItem IsNot Nothing Then
                'Copy test data to the transfer structure
                RetVal = MonitorConverters.TestConverter.ToContract(xItem)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    Public Function IsReservedFile(ByVal FileName As String) As Boolean Implements MonitorContracts.IMonitorService.IsReservedFile
        Dim RetVal As Boolean

        ValidateRequest()

        Try
            RetVal = m_State.IsReservedFile(FileName)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function OpenConfigFile(ByVal TempFileName As String, ByVal OrigFileName As String) As MonitorContracts.FileStateResult Implements MonitorContracts.IMonitorService.OpenConfigFile
        Dim RetVal As New MonitorContracts.FileStateResult
        Dim FileID, FullPath As String

        ValidateRequest(True, True)

        Try
            'MAKE SURE THE PASSED FILE NAME IS A SIMPLE NAME AND WE ARE GOING TO THE CORRECT PATH
            FileID = Path.GetFileName(TempFileName)
            If Not String.IsNullOrWhiteSpace(FileID) Then
                FullPath = Path.Combine(TempFilesPath, FileID)
                RetVal = MonitorConverters.FileStateResultConverter.Convert(m_State.LoadItemsFromFile(FullPath, OrigFileName))
                ' The uploaded temp file is deleted after the load returns, whether the load
                ' succeeded or not. If LoadItemsFromFile throws, the file stays until
                ' CleanTempFiles removes it.
                If File.Exists(FullPath) Then MonitorSupport.FileControl.RemoveFile(FullPath)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.ConfigFileOpened, RetVal.State, True)
        End Try

        Return RetVal
    End Function

    Public Function OpenImportFile(ByVal TempFileName As String) As MonitorContracts.FileStateResult Implements MonitorContracts.IMonitorService.OpenImportFile
        Dim RetVal As New MonitorContracts.FileStateResult
        Dim FileID, FullPath As String

        ValidateRequest(True, True)

        Try
            'MAKE SURE THE PASSED FILE NAME IS A SIMPLE NAME AND WE ARE GOING TO THE CORRECT PATH
            FileID = Path.GetFileName(TempFileName)
            If Not String.IsNullOrWhiteSpace(FileID) Then
                FullPath = Path.Combine(TempFilesPath, FileID)
                RetVal = MonitorConverters.FileStateResultConverter.Convert(m_State.ImportCSVDataFile(FullPath))
                If File.Exists(FullPath) Then MonitorSupport.FileControl.RemoveFile(FullPath)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' An import that added nothing raises no event, even when Result is True.
            If RetVal IsNot Nothing AndAlso RetVal.Result AndAlso RetVal.ItemsAdded > 0 Then RaiseClientEvent(EventTypes.MultiItemsChanged, RetVal.State, True)
        End Try

        Return RetVal
    End Function

    Public Function RemoveTestItem(ByVal ItemID As String) As MonitorContracts.TestStateResult Implements MonitorContracts.IMonitorService.RemoveTestItem
        Dim RetVal As New MonitorContracts.TestStateResult

        ValidateRequest(True, True)

        Try
            'REMOVE THE ITEM & CHANGE THE CONTRACT STATE RESULT TO THE RETURN STRUCTURE FOR THE SERVICE OPERATION
            '- CONVERT TO CONTRACT REPRESENTATION OF TEST ITEM
            RetVal = MonitorConverters.TestStateResultConverter.ToContract(m_State.RemoveTestItem(ItemID))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.TestRemoved, RetVal, True)
        End Try

        Return RetVal
    End Function

    Public Function RequestConfigDownload() As MonitorContracts.FileTransferInfo Implements MonitorContracts.IMonitorService.RequestConfigDownload
        Dim TransPath As String
        Dim RetVal As New MonitorContracts.FileTransferInfo

        ' ForChanges is False, so a local caller needs no token even with ProtectLocal set. A
        ' remote caller still needs one, and the system ID must match.
        ValidateRequest(False, True)

        Try
            TransPath = ReserveTempFile()
            If Not String.IsNullOrWhiteSpace(TransPath) Then
                Try
                    ' The reserved empty file is overwritten with the items, and only its bare
                    ' name goes back to the client. On any failure the file is removed so that
                    ' no empty file is left behind.
                    If m_State.SaveItemsToFile(TransPath, True) Then
                        RetVal.FileName = Path.GetFileName(TransPath)
                        RetVal.Result = True
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    If Not RetVal.Result Then
                        MonitorSupport.FileControl.RemoveFile(TransPath)
                    End If
                End Try
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function RequestFileUpload() As MonitorContracts.FileTransferInfo Implements MonitorContracts.IMonitorService.RequestFileUpload
        Dim TransPath As String
        Dim RetVal As New MonitorContracts.FileTransferInfo

        ValidateRequest(True, True)

        Try
            TransPath = ReserveTempFile()
            If Not String.IsNullOrWhiteSpace(TransPath) Then
                Try
                    ' Only the bare name is returned. OpenConfigFile and OpenImportFile look
                    ' up any name passed to them inside TempFilesPath.
                    RetVal.FileName = Path.GetFileName(TransPath)
                    RetVal.Result = True
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    If Not RetVal.Result Then
                        'Remove the empty temp file
                        MonitorSupport.FileControl.RemoveFile(TransPath)
                    End If
                End Try
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function ResetRelay() As MonitorContracts.StateResult Implements MonitorContracts.IMonitorService.ResetRelay
        Dim RetVal As New MonitorContracts.StateResult
        Dim StateChanged As Boolean = False

        ValidateRequest()

        Try
            ' StateChanged starts as False and is read after the call. The event goes out only
            ' when it comes back True.
            RetVal = MonitorConverters.StateResultConverter.Convert(m_State.ResetRelay(StateChanged))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then
                'STATE WILL ALREADY BE CHANGED AS PART OF THE CALL ABOVE...
                If StateChanged Then RaiseClientEvent(EventTypes.ServerStateChanged, RetVal.State, True)
            End If
        End Try

        Return RetVal
    End Function

    Public Function RunTestNow(ByVal ItemID As String) As MonitorContracts.TestStateResult Implements MonitorContracts.IMonitorService.RunTestNow
        Dim RetVal As New MonitorContracts.TestStateResult

        ValidateRequest(False, True)

        Try
            'RUN THE TEST NOW & CHANGE THE CONTRACT STATE RESULT TO THE RETURN STRUCTURE FOR THE SERVICE OPERATION
            '- CONVERT TO CONTRACT REPRESENTATION OF TEST ITEM
            RetVal = MonitorConverters.TestStateResultConverter.ToContract(m_State.RunTestNow(ItemID))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.ItemStateChanged, RetVal, True)
        End Try

        Return RetVal
    End Function

    Public Function RequestExtSuperClear(ByVal RequestID As String, ByVal ItemID As String, ByVal ClearFlags As List(Of Boolean)) As Boolean Implements MonitorContracts.IMonitorService.RequestExtSuperClear
        Dim RetVal As Boolean = False
        Dim RefItem As MonitorDataItems.TestServer
        Dim EventArgs As MonitorDataItems.ClearItemEventArgs

        ValidateRequest()

        Try
            'Bring the new change to take control now
            RefItem = m_State.GetItem(ItemID)
            ' False means nothing was started: the ItemID is unknown, the test method does not
            ' allow these params, or no flag is True.
            If RefItem IsNot Nothing Then
                'Only allow clearing this way for the correct method types
                If MonitorDataItems.TestBase.MethodAllowsExtSuperParams(RefItem.TestMethod) Then
                    'Issue Event To Perform Additional Super Clear Functions
                    If ClearFlags IsNot Nothing AndAlso ClearFlags.Count > 0 AndAlso ClearFlags.Contains(True) Then
                        'Create Event Data
                        EventArgs = New MonitorDataItems.ClearItemEventArgs
                        EventArgs.RequestID = RequestID
                        EventArgs.ItemID = ItemID
                        EventArgs.ClearFlags = ClearFlags
                        'Send Event
                        RaiseEvent ClearExtSuperRequested(Me, EventArgs)
                        'Return a true value indicating that processing is not completed
                        '- Completion will be handled with the NotifyClearComplete() call back function below
                        RetVal = True
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function SendTestEmail(ByVal MessageID As String, ByVal TestVals As MonitorContracts.MailSettings) As Boolean Implements MonitorContracts.IMonitorService.SendTestEmail
        Dim EventArgs As MonitorDataItems.TestMailEventArgs
        Dim CheckMailSettings As MonitorSettings.MailSettings
        Dim ServerSettings As MonitorSettings.ServerSettings
        Dim ServerParams As MonitorSettings.ServerParams
        Dim CanProcess As Boolean
        Dim RetVal As Boolean = False

        ValidateRequest()

        Try
            ' And evaluates both sides. That is harmless here, because IsNullOrWhiteSpace
            ' accepts Nothing.
            If TestVals IsNot Nothing And Not String.IsNullOrWhiteSpace(MessageID) Then
                'Check For Current Password Use
                CanProcess = True
                CheckMailSettings = MonitorConverters.MailSettingsConverter.Convert(TestVals)
                ' With UseCurrentPasswd set, the request goes ahead only if
                ' CheckForMergePassword succeeds against the server's current mail settings.
                ' Otherwise nothing is raised and False is returned.
                If CheckMailSettings.UseCurrentPasswd Then
                    ServerSettings = m_State.GetServerSettings()
                    If Not CheckMailSettings.CheckForMergePassword(ServerSettings.Mail) Then CanProcess = False
                End If
                If CanProcess Then
                    'Merge the server ID into the mail sys ID prior to validation
                    ServerParams = m_State.GetServerParams()
                    'Make sure the sysid gets validated with the server id here
                    CheckMailSettings.Validate(ServerParams)
                    'Build Event Args
                    EventArgs = New MonitorDataItems.TestMailEventArgs
                    EventArgs.MessageID = MessageID
                    EventArgs.TestVals = CheckMailSettings
                    'Raise Event
                    RaiseEvent TestEMailRequested(Me, EventArgs)
                    ' True only means the request was handed to the handlers. The outcome
                    ' arrives later through NotifyMailResult, as a MailComplete event sent to
                    ' every client.
                    RetVal = True
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function SendTestMQTT(ByVal MessageID As String, ByVal TestVals As MonitorContracts.MQTTSettings) As Boolean Implements MonitorContracts.IMonitorService.SendTestMQTT
        Dim EventArgs As MonitorDataItems.TestMQTTEventArgs
        Dim CheckMQTTSettings As MonitorSettings.MQTTSettings
        Dim ServerParams As MonitorSettings.ServerParams
        Dim RetVal As Boolean = False

        ValidateRequest()

        Try
            If TestVals IsNot Nothing And Not String.IsNullOrWhiteSpace(MessageID) Then
                CheckMQTTSettings = MonitorConverters.MQTTSettingsConverter.Convert(TestVals)

                'Merge the server ID into the sys ID prior to validation
                ServerParams = m_State.GetServerParams()
                'Make sure the sysid gets validated with the server id here
                CheckMQTTSettings.Validate(ServerParams)
                'Build Event Args
                EventArgs = New MonitorDataItems.TestMQTTEventArgs
                EventArgs.MessageID = MessageID
                EventArgs.TestVals = CheckMQTTSettings
                'Raise Event
                RaiseEvent TestMQTTRequested(Me, EventArgs)
                ' True only means the request was raised. The outcome comes back through
                ' NotifyMQTTResult.
                RetVal = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function SendTestSyslog(ByVal LogVals As MonitorContracts.SyslogSettings) As Boolean Implements MonitorContracts.IMonitorService.SendTestSyslog
        Dim CheckSyslogSettings As MonitorSettings.SyslogSettings
        Dim RetVal As Boolean = False

        ValidateRequest()

        Try
            If LogVals IsNot Nothing Then
                CheckSyslogSettings = MonitorConverters.SyslogSettingsConverter.Convert(LogVals)
                ' Settings with nothing active raise no event and return False.
                If CheckSyslogSettings.AnyActive() Then
                    RaiseEvent TestSyslogRequested(Me, CheckSyslogSettings)
                    RetVal = True
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function SendTestVAlert(ByVal MessageID As String, ByVal TestVals As MonitorContracts.VAlertSettings) As Boolean Implements MonitorContracts.IMonitorService.SendTestVAlert
        Dim EventArgs As MonitorDataItems.TestVAlertEventArgs
        Dim CheckVAlertSettings As MonitorSettings.VAlertSettings
        Dim ServerParams As MonitorSettings.ServerParams
        Dim RetVal As Boolean = False

        ValidateRequest()

        Try
            If TestVals IsNot Nothing And Not String.IsNullOrWhiteSpace(MessageID) Then
                CheckVAlertSettings = MonitorConverters.VAlertSettingsConverter.Convert(TestVals)

                'MERGE THE SERVER ID INTO THE SYS ID PRIOR TO VALIDATION
                ServerParams = m_State.GetServerParams()
                'Make sure the sysid gets validated with the server id here
                CheckVAlertSettings.Validate(ServerParams)
                'BUILD EVENT ARGS
                EventArgs = New MonitorDataItems.TestVAlertEventArgs
                EventArgs.MessageID = MessageID
                EventArgs.TestVals = CheckVAlertSettings
                'RAISE EVENT
                RaiseEvent TestVAlertRequested(Me, EventArgs)
                ' True only means the request was raised. The outcome comes back through
                ' NotifyVAlertResult.
                RetVal = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function SetHeartbeatEnabled(ByVal Enabled As Boolean) As Boolean Implements MonitorContracts.IMonitorService.SetHeartbeatEnabled
        Dim RetVal As Boolean = False

        ' No client event is raised for this change.
        ValidateRequest(True, False)

        Try
            'MAKE THE UPDATE CALL AND RETURN
            RetVal = m_State.SetHeartbeatEnabled(Enabled)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function SetItemDisabled(ByVal ItemID As String, ByVal Disabled As Boolean) As MonitorContracts.TestStateResult Implements MonitorContracts.IMonitorService.SetItemDisabled
        Dim RetVal As New MonitorContracts.TestStateResult

        ValidateRequest(True, True)

        Try
            'DISABLE ITEM & CHANGE THE CONTRACT STATE RESULT TO THE RETURN STRUCTURE FOR THE SERVICE OPERATION
            '- CONVERT TO CONTRACT REPRESENTATION OF TEST ITEM
            RetVal = MonitorConverters.TestStateResultConverter.ToContract(m_State.SetItemDisabled(ItemID, Disabled))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.TestModified, RetVal, True)
        End Try

        Return RetVal
    End Function

    Public Function SetNetInterface(ByVal InterfaceID As String) As MonitorContracts.StateResult Implements MonitorContracts.IMonitorService.SetNetInterface
        Dim RetVal As New MonitorContracts.StateResult

        ValidateRequest(True, False)

        Try
            'MAKE THE UPDATE CALL AND RETURN THE NEW STATUS
            RetVal = MonitorConverters.StateResultConverter.Convert(m_State.SetNetInterface(InterfaceID))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' The other clients receive the new server state, and the caller gets it as the
            ' return value.
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.ServerStateChanged, RetVal.State, True)
        End Try

        Return RetVal
    End Function

    Public Function SetPausedState(ByVal Paused As Boolean) As MonitorContracts.StateResult Implements MonitorContracts.IMonitorService.SetPausedState
        Dim RetVal As New MonitorContracts.StateResult

        ValidateRequest(True, False)

        Try
            'MAKE THE UPDATE CALL AND RETURN THE NEW STATUS
            RetVal = MonitorConverters.StateResultConverter.Convert(m_State.SetPausedState(Paused))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.ServerStateChanged, RetVal.State, True)
        End Try

        Return RetVal
    End Function

    Public Function SetSecureSettings(ByVal SecureVals As MonitorContracts.SecureSettings) As Boolean Implements MonitorContracts.IMonitorService.SetSecureSettings
        Dim CanUpdate As Boolean = False
        Dim SVals As MonitorSettings.SecureSettings
        Dim RetVal As Boolean = False

        ValidateRequest(True, False)

        Try
            'CONVERT TO INTERNAL MODEL
            SVals = MonitorConverters.SecureSettingsConverter.Convert(SecureVals)

            'DO THE UPDATE HERE
            RetVal = m_State.SetSecureSettings(SVals, CanUpdate)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    Public Function SetServerSettings(ByVal SettingVals As MonitorContracts.ServerSettings) As MonitorContracts.StateResult Implements MonitorContracts.IMonitorService.SetServerSettings
        Dim SVals As MonitorSettings.ServerSettings
        Dim RetVal As New MonitorContracts.StateResult

        ValidateRequest(True, False)

        Try
            'CONVERT TO INTERNAL MODEL
            SVals = MonitorConverters.ServerSettingsConverter.Convert(SettingVals)

            'DO THE UPDATE HERE AND RETURN STATE RESULT
            RetVal = MonitorConverters.StateResultConverter.Convert(m_State.SetServerSettings(SVals))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If RetVal IsNot Nothing AndAlso RetVal.Result Then RaiseClientEvent(EventTypes.ServerStateChanged, RetVal.State, True)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Only *.tmp files in TempFilesPath are touched. Deletion runs on a background task, so
    ''' this returns before any file is gone.
    ''' </summary>
    Public Sub CleanTempFiles()
        'REMOVES STALE TEMPORARY FILES
        'Should be called when a client channel is closed

        Try
            If Directory.Exists(TempFilesPath) Then
                Dim DirObj As New DirectoryInfo(TempFilesPath)
                Dim FileList() As System.IO.FileInfo = Nothing
                FileList = DirObj.GetFiles("*.tmp")
                If FileList IsNot Nothing AndAlso FileList.Length > 0 Then
                    'Do the cleanup on the background thread...
                    System.Threading.Tasks.Task.Run(Sub() RemoveTempFiles(FileList))
                End If
            End If

            'NCrunch: no coverage start
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'NCrunch: no coverage end
        End Try
    End Sub

    ''' <summary>
    ''' Works on the list gathered by CleanTempFiles. Files that are already gone or still in
    ''' use are passed over.
    ''' </summary>
    Private Sub RemoveTempFiles(ByVal TempFiles() As System.IO.FileInfo)
        'Purpose: To remove the stale temp files provided in the input list

        Try
            If TempFiles IsNot Nothing AndAlso TempFiles.Length > 0 Then
                For Each xFile As System.IO.FileInfo In TempFiles
                    Try
                        ' A failed delete is ignored so that one locked file does not stop the
                        ' rest. That file is picked up again on a later call.
                        System.IO.File.Delete(xFile.FullName)
                    Catch ex As Exception
                        'Just Ignore - Probably In-Use / Locked
                    End Try
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Empty when m_State is Nothing, when it has no DataPath, or when reading DataPath throws.
    ''' </summary>
    Public ReadOnly Property TempFilesPath() As String
        'Purpose: returns the temp files folder path
        Get
            Dim RetVal As String = ""
            Dim fsDir As String = ""

            Try
                If m_State IsNot Nothing Then
                    fsDir = m_State.DataPath
                    If Not String.IsNullOrWhiteSpace(fsDir) Then
                        RetVal = Path.Combine(fsDir, "TempFiles")
                    End If
                End If
            Catch ex As Exception
                'Return an empty string
            End Try

            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Returns the full path of a new, empty file in TempFilesPath, or an empty string if the
    ''' folder cannot be ensured or creation fails. Names follow the pattern
    ''' yyyy_MM_dd_HH_mm_ssZ_NNNNNN.tmp. NNNNNN runs from 100000 to 999998, because the upper
    ''' bound of Next is exclusive.
    ''' </summary>
    Private Function ReserveTempFile() As String
        Dim RetVal As String = ""
        Dim TempDir, NewName, FullPath As String
        Dim RandomNumber As Integer
        Dim IsNotReserved As Boolean = False
        Try
            TempDir = Me.TempFilesPath
            If MonitorSupport.FileControl.EnsurePathExists(TempDir) Then
                Do While Not IsNotReserved
                    NewName = DateTime.UtcNow.ToString("u", CultureInfo.InvariantCulture)
                    NewName = NewName.Replace(":", "_")
                    NewName = NewName.Replace("-", "_")
                    NewName = NewName.Replace(" ", "_")
                    ' Seeding with TickCount means two calls within the same tick draw the
                    ' same number. The File.Exists check and FileMode.CreateNew keep two
                    ' requests from sharing one file.
                    RandomNumber = New Random(Environment.TickCount).Next(100000, 999999)
                    NewName = NewName & "_" & RandomNumber & ".tmp"
                    FullPath = Path.Combine(TempDir, NewName)
                    If Not File.Exists(FullPath) Then
                        'This should in most cases reserve our file to use for the transfer
                        'So that if we get multiple requests for files at the same time they will be different
                        Try
                            ' The flag is set before the create, so a failed CreateNew ends
                            ' the loop with RetVal still empty rather than retrying. The loop
                            ' repeats only when File.Exists finds the name already taken.
                            IsNotReserved = True
                            Dim myStream As FileStream
                            ' CreateNew throws if the file appeared after the File.Exists
                            ' check, so only one caller can own a given name. FileShare.None
                            ' keeps others out while the stream is open.
                            myStream = New FileStream(FullPath, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None)
                            myStream.Close()
                            myStream.Dispose()
                            If File.Exists(FullPath) Then RetVal = FullPath
                        Catch ex As Exception
                            'Swallow the exception
                        End Try
                    End If
                Loop
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return RetVal
    End Function

#End Region
#End Region

#Region "Request Validation"
    ''' <summary>
    ''' Throws a CallbackChannelException fault when the ClientID header is missing, when the ID
    ''' was never registered through Connect, or when its channel is Closed, Closing or Faulted.
    ''' Created and Opening channels pass.
    ''' </summary>
    Private Sub ValidateCallbackChannel()
        Dim ClientID, ErrText As String

        ErrText = String.Empty
        ClientID = Common.GetClientHeader("ClientID")
        If String.IsNullOrWhiteSpace(ClientID) Then
            ErrText = "Callback Channel Client ID was not provided"
        Else
            Dim State As ServiceModel.CommunicationState
            SyncLock m_ClientLock
                If Not m_Clients.ContainsKey(ClientID) Then
                    ErrText = "Callback Channel Missing"
                Else
                    State = CType(m_Clients(ClientID), ServiceModel.ICommunicationObject).State
                    Select Case State
                        Case ServiceModel.CommunicationState.Closed, ServiceModel.CommunicationState.Closing, ServiceModel.CommunicationState.Faulted
                            ErrText = "Callback Channel Unavailable : State=" & State.ToString
                    End Select
                End If
            End SyncLock
        End If
        If Not String.IsNullOrWhiteSpace(ErrText) Then
            Dim AccessException As New MonitorContracts.CallbackChannelException(ErrText)
            Throw New FaultException(Of MonitorContracts.CallbackChannelException)(AccessException, AccessException.Message)
        End If
    End Sub

    Private Sub ValidateRequest()
        ValidateRequest(False, False)
    End Sub
    Private Sub ValidateRequest(ByVal ForChanges As Boolean)
        ValidateRequest(ForChanges, False)
    End Sub
    ''' <summary>
    ''' ValidateAccess always runs first, so the system ID is compared only for callers that
    ''' have already passed access.
    ''' </summary>
    Private Sub ValidateRequest(ByVal ForChanges As Boolean, ByVal ForSystemID As Boolean)
        ValidateAccess(ForChanges)
        If ForSystemID Then ValidateSystemID()
    End Sub

    ''' <summary>
    ''' Decides whether the caller must present a token. Local callers need one only for
    ''' changes, and only when ProtectLocal is set and a password exists. Remote callers always
    ''' need one when AllowRemote is set and are refused outright otherwise. Any failure throws
    ''' a ServiceDeniedException fault.
    ''' </summary>
    Private Sub ValidateAccess(ByVal ForChanges As Boolean)
        Dim ValidationFailed, IsRemoteOK, ValidateToken As Boolean
        Dim ExceptionText, ClientToken As String

        'Start With No Errors
        ValidationFailed = False
        IsRemoteOK = False
        ValidateToken = False
        ExceptionText = "Access Denied.  Invalid service password."

        'Confirm that the Access type fits the access level of the caller
        Dim AccessInfo As MonitorStateMgr.AccessInfo = m_State.GetAccessInfo()
        ' A local caller passes with no token, even for changes, when ProtectLocal is off or
        ' no password is set.
        If Common.IsLocalRequest() Then
            'Be Sure local is protected if this is a setup change
            If ForChanges AndAlso AccessInfo.ProtectLocal Then
                If AccessInfo.HasPassword Then
                    ValidateToken = True
                End If
            End If
        ElseIf AccessInfo.AllowRemote Then
            ValidateToken = True
        Else
            ' IsRemoteOK is set on the path where remote access is not allowed. It selects the
            ' remote-denied message and the channel abort below.
            IsRemoteOK = True
            ValidationFailed = True
        End If

        'Access to the Service Not Allowed...
        If IsRemoteOK Then
            ExceptionText = "Access Denied.  Remote connections are not allowed"
            'A remote connection was made with no access
            'This connection should not be allowed
            'If we leave the connection open, then an attacker
            'could tie up the connection attempting a password
            'over and over again...  and over and over again...
            '**    BREAK THE CONNECTION AND DO NOT ALLOW IT **
            System.ServiceModel.OperationContext.Current.Channel.Abort()
        ElseIf ValidateToken And Not ValidationFailed Then
            ' The token is read from the AccessToken header of this request only, and
            ' AccessInfo alone decides whether it is valid.
            ClientToken = Common.GetClientHeader("AccessToken")
            If Not AccessInfo.ValidToken(ClientToken) Then ValidationFailed = True
        End If

        If ValidationFailed Then
            Dim AccessException As New MonitorContracts.ServiceDeniedException(ExceptionText)
            Throw New FaultException(Of MonitorContracts.ServiceDeniedException)(AccessException, AccessException.Message)
        End If

        'ACCESS GRANTED HERE
        'SET THE UPLOAD TOKEN ID FOR FILE TRANSFER SERVICE (IF REQUIRED)
        FileTransferServer.AccessToken = AccessInfo.AccessToken
    End Sub

    ''' <summary>
    ''' The MonitorSystemID header must equal m_State.SystemID exactly, using a case-sensitive
    ''' comparison. Any mismatch throws a SystemMatchException fault whose message asks the
    ''' client to synchronize.
    ''' </summary>
    Private Sub ValidateSystemID()
        'Purpose: To validate the system id
        Dim SystemMatch As Boolean = False

        'Assume we need to verify for system Match
        If StrComp(Common.GetClientHeader("MonitorSystemID"), m_State.SystemID, CompareMethod.Binary) = 0 Then SystemMatch = True

        'IF PASSED THE EARLIER VALIDATIONS, THEN CHECK FOR AN ID MISMATCH TO FORCE A RE-DOWNLOAD
        If Not SystemMatch Then
            Dim SMException As New MonitorContracts.SystemMatchException("System ID does not match.  Synchronization is required.")
            Throw New FaultException(Of MonitorContracts.SystemMatchException)(SMException, SMException.Message)
        End If
    End Sub
#End Region

#Region "State Event Handlers"
    ''' <summary>
    ''' Sent to all open clients, the requester included, since RequestExtSuperClear only
    ''' returned True and this is the completion. ExcludeCurrent is False here, as for all the
    ''' notifications below.
    ''' </summary>
    Public Sub NotifyClearItemResult(ByVal Result As MonitorDataItems.TestStateResult(Of MonitorDataItems.TestServer))
        Dim RetVal As MonitorContracts.TestStateResult

        Try
            If Result IsNot Nothing Then
                RetVal = MonitorConverters.TestStateResultConverter.ToContract(Result)
                RaiseClientEvent(EventTypes.ClearItemComplete, RetVal)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Sub NotifyMailResult(ByVal MsgResult As MonitorDataItems.SendMailResult)
        '*STATE RESULT IS OPTIONAL*
        'Sends the event result callback
        Dim RetVal As MonitorContracts.SendMailResult

        Try
            If MsgResult IsNot Nothing Then
                RetVal = MonitorConverters.SendMailResultConverter.Convert(MsgResult)
                RaiseClientEvent(EventTypes.MailComplete, RetVal)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Sub NotifyMQTTResult(ByVal MsgResult As StatusMonitor.DataItems.SendMQTTResult)
        '*STATE RESULT IS OPTIONAL*
        'Sends the event result callback
        Dim RetVal As MonitorContracts.SendMQTTResult

        Try
            If MsgResult IsNot Nothing Then
                RetVal = MonitorConverters.SendMQTTResultConverter.Convert(MsgResult)
                RaiseClientEvent(EventTypes.MQTTComplete, RetVal)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Sub NotifyVAlertResult(ByVal MsgResult As MonitorDataItems.SendVAlertResult)
        '*STATE RESULT IS OPTIONAL*
        'SENDS THE EVENT RESULT CALLBACK
        Dim RetVal As MonitorContracts.SendVAlertResult

        Try
            If MsgResult IsNot Nothing Then
                RetVal = MonitorConverters.SendVAlertResultConverter.Convert(MsgResult)
                RaiseClientEvent(EventTypes.VAlertComplete, RetVal)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Callers can wait on DoneSignal. It is set after every client call returns, or at once
    ''' when there is no open client.
    ''' </summary>
    Public Sub RaiseCloseAllRemotes(ByVal DoneSignal As System.Threading.ManualResetEvent)
        Try
            RaiseClientEvent(EventTypes.CloseAllRemotes, Nothing, False, DoneSignal)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Sub RaiseServerPulse(ByVal tParams As MonitorTrackers.TrackParams)
        Try
            Dim TrackState As MonitorContracts.TrackParams

            ' When the argument is Nothing, the manager's current track params are sent
            ' instead.
            If tParams Is Nothing Then tParams = m_State.GetTrackParams()
            TrackState = MonitorConverters.TrackParamsConverter.Convert(tParams)
            RaiseClientEvent(EventTypes.ServerPulse, TrackState)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub HandleTestResultMultiChanged(ByVal sender As Object, ByVal e As MonitorDataItems.TestResultMultiArgs)
        'DO NOT CONVERT STATES IF THERE ARE NO CLIENTS OR THIS IS NOT A LIVE EVENT
        Dim State As MonitorContracts.TestMultiResult
        Dim Result As MonitorContracts.ResultParams

        Try
            ' Results from non-live tests and empty lists send nothing. The server state is
            ' converted once and shared by the whole batch.
            If e IsNot Nothing AndAlso e.ResultList IsNot Nothing AndAlso e.ResultList.Count > 0 AndAlso e.LiveTestResult Then
                State = New MonitorContracts.TestMultiResult
                State.Result = True
                State.RequestID = e.RequestID
                State.State = MonitorConverters.ServerStateConverter.Convert(e.State)
                For Each rslt As MonitorDataItems.TestResultEventArgs In e.ResultList
                    Result = MonitorConverters.TestConverter.ToResultParams(rslt.Item)
                    State.Items.Add(Result)
                Next
                RaiseClientEvent(EventTypes.MultiStateChanged, State)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub HandleTestResultSingleChanged(ByVal sender As Object, ByVal e As MonitorDataItems.TestResultSingleArgs)
        Dim State As MonitorContracts.TestStateResult

        Try
            ' Non-live results send nothing, and only the item and the state are converted.
            If e IsNot Nothing AndAlso e.Item IsNot Nothing AndAlso e.LiveTestResult Then
                'DO NOT CONVERT STATES IF THIS IS NOT A LIVE EVENT
                State = New MonitorContracts.TestStateResult
                State.Result = True
                State.RequestID = e.RequestID
                State.State = MonitorConverters.ServerStateConverter.Convert(e.State)
                'ONLY CONVERSION IS THIS PIECE THAT IS NEEDED
                State.Item = MonitorConverters.TestConverter.ToContract(e.Item)
                RaiseClientEvent(EventTypes.ItemStateChanged, State)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub HandleServerStateChanged(ByVal sender As Object, ByVal e As MonitorDataItems.ServerState)
        Dim RetVal As MonitorContracts.ServerState

        'UNLIKE THE OTHER HANDLERS ABOVE, ONLY CONVERT THE STATE ONCE IN THIS METHOD
        'BECAUSE ALL CLIENTS ARE GETTING A EVENT (BECAUSE SERVER STATE SHOULD ALWAYS BE KNOWN)
        Try
            RetVal = MonitorConverters.ServerStateConverter.Convert(e)
            If RetVal IsNot Nothing Then RaiseClientEvent(EventTypes.ServerStateChanged, RetVal)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each value carries one payload type, and the CType in the matching Send method throws if
    ''' the two differ. TestAdded, TestModified, TestRemoved, ItemStateChanged and
    ''' ClearItemComplete carry a TestStateResult. MultiItemsChanged, NewSession,
    ''' ConfigFileOpened and ServerStateChanged carry a ServerState. MultiStateChanged carries a
    ''' TestMultiResult and ServerPulse a TrackParams. MailComplete, MQTTComplete and
    ''' VAlertComplete carry their send result, and CloseAllRemotes needs nothing. A mismatch is
    ''' only traced, and no client receives that event.
    ''' </summary>
    Private Enum EventTypes
        None
        TestAdded
        TestModified
        TestRemoved
        MultiItemsChanged
        NewSession
        ConfigFileOpened
        ServerStateChanged
        MailComplete
        ItemStateChanged
        MultiStateChanged
        ClearItemComplete
        ServerPulse
        VAlertComplete
        MQTTComplete
        CloseAllRemotes
    End Enum

    ''' <summary>
    ''' The signature must match SendClientEvent. Delegate BeginInvoke and EndInvoke work on
    ''' .NET Framework but throw PlatformNotSupportedException on .NET Core.
    ''' </summary>
    Private Delegate Sub SendClientEventDelegate(ByVal EventType As EventTypes, ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
    Private Sub RaiseClientEvent(ByVal EventType As EventTypes)
        Try
            RaiseClientEvent(EventType, Nothing, False, Nothing)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    Private Sub RaiseClientEvent(ByVal EventType As EventTypes, ByVal obj As Object)
        Try
            RaiseClientEvent(EventType, obj, False, Nothing)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    Private Sub RaiseClientEvent(ByVal EventType As EventTypes, ByVal obj As Object, ByVal ExcludeCurrent As Boolean)
        Try
            RaiseClientEvent(EventType, obj, ExcludeCurrent, Nothing)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    Private Sub RaiseClientEvent(ByVal EventType As EventTypes, ByVal obj As Object, ByVal ExcludeCurrent As Boolean, ByVal DoneSignal As System.Threading.ManualResetEvent)
        Dim sendResult As IAsyncResult = Nothing
        Dim ClientList As List(Of MonitorContracts.IMonitorEvents) = Nothing

        Try
            ClientList = GetClientsForEvent(ExcludeCurrent)
            If ClientList IsNot Nothing AndAlso ClientList.Count > 0 Then
                'NOTE:
                '     It is important to use BeginInvoke and EndInvoke for the Async callback as these use a .Net managed
                '     thread pool for the callbacks.   Raw threads do not do this automatically and we could run out of
                '     threads for heavilly loaded callback events.  For those who say create them and destroy them immediately,
                '     there is a hit of managing a new thread every time a call back is made....
                Dim invoker As New SendClientEventDelegate(AddressOf SendClientEvent)
                ' BeginInvoke runs SendClientEvent on a thread pool thread, so this returns
                ' before any client is notified. The client list was built above, on the
                ' request thread, where the ClientID header of the current call can still be
                ' read for ExcludeCurrent. DoneSignal travels as the async state and is set in
                ' ClientEventCallback.
                sendResult = invoker.BeginInvoke(EventType, obj, ClientList, AddressOf ClientEventCallback, DoneSignal)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' A Nothing result means nothing was queued, either because no open client was
            ' found or because the setup threw. The signal is set here so that a caller
            ' waiting on DoneSignal is released instead of blocking forever.
            If sendResult Is Nothing Then
                If DoneSignal IsNot Nothing Then DoneSignal.Set()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' ar is the AsyncResult of the delegate call. EndInvoke has to be called once for each
    ''' BeginInvoke.
    ''' </summary>
    Private Sub ClientEventCallback(ByVal ar As IAsyncResult)
        Try
            If ar IsNot Nothing Then
                'Release thread by calling end invoke
                CType(CType(ar, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, SendClientEventDelegate).EndInvoke(ar)
                ' The signal is set only after EndInvoke. SendClientEvent returns only once
                ' Parallel.ForEach has finished every client call, so a waiter resumes after
                ' all callbacks have completed or failed.
                If ar.AsyncState IsNot Nothing AndAlso TypeOf (ar.AsyncState) Is System.Threading.ManualResetEvent Then CType(ar.AsyncState, System.Threading.ManualResetEvent).Set()
                'NOTE:
                '     We have to explicitly close this as we are not polling for the
                '     end of the IAsynchResult.  This will allow the control of the thread pool
                '     to THINK that we were interested in the results of this thread and thus
                '     prevent a thread resource leak...
                ar.AsyncWaitHandle.Close()                              'Close the signal handle
                ar.AsyncWaitHandle.Dispose()                          'Clean up the handle
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendClientEvent(ByVal EventType As EventTypes, ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        Try
            ' None, and any value without a case here, falls through and sends nothing.
            Select Case EventType
                Case EventTypes.ClearItemComplete
                    SendClearItemCompleteEvent(obj, DestClients)
                Case EventTypes.CloseAllRemotes
                    SendCloseAllRemotesEvent(obj, DestClients)
                Case EventTypes.ConfigFileOpened
                    SendConfigFileOpenedEvent(obj, DestClients)
                Case EventTypes.ItemStateChanged
                    SendItemStateChangedEvent(obj, DestClients)
                Case EventTypes.MultiStateChanged
                    SendMultiStateChangedEvent(obj, DestClients)
                Case EventTypes.MailComplete
                    SendMailCompleteEvent(obj, DestClients)
                Case EventTypes.MQTTComplete
                    SendMQTTCompleteEvent(obj, DestClients)
                Case EventTypes.MultiItemsChanged
                    SendMultiItemsChangedEvent(obj, DestClients)
                Case EventTypes.NewSession
                    SendNewSessionEvent(obj, DestClients)
                Case EventTypes.ServerPulse
                    SendServerPulseEvent(obj, DestClients)
                Case EventTypes.ServerStateChanged
                    SendServerStateChangedEvent(obj, DestClients)
                Case EventTypes.TestAdded
                    SendTestItemAddedEvent(obj, DestClients)
                Case EventTypes.TestModified
                    SendTestItemModifiedEvent(obj, DestClients)
                Case EventTypes.TestRemoved
                    SendTestItemRemovedEvent(obj, DestClients)
                Case EventTypes.VAlertComplete
                    SendVAlertCompleteEvent(obj, DestClients)
            End Select
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Parallel.ForEach blocks until every client has been called, which is what lets
    ''' ClientEventCallback set DoneSignal afterward. Each client call has its own Try, so one
    ''' broken channel does not stop delivery to the rest. A failed channel stays in m_Clients
    ''' until CheckClientConnections or a new Connect removes it.
    ''' </summary>
    Private Sub SendClearItemCompleteEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.TestStateResult = Nothing

        Try
            ' Nothing is sent when obj is Nothing or when no client is listed.
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.TestStateResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                  Sub(client)
                      Try
                          client.NotifyClearComplete(Arg)
                      Catch ex As Exception
                          'Swallow the exception...
                      End Try
                  End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendCloseAllRemotesEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Try
            ' CloseAllRemotes carries no payload, so obj is not checked here.
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 Then
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client As MonitorContracts.IMonitorEvents)
                        Try
                            client.CloseAllRemotesRequested()
                            'NCrunch: no coverage start
                        Catch ex As Exception
                            'Swallow the exception...
                            'NCrunch: no coverage end
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendConfigFileOpenedEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.ServerState = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.ServerState)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.ConfigFileOpened(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendItemStateChangedEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.TestStateResult = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.TestStateResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.TestItemStateChanged(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendMailCompleteEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.SendMailResult = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.SendMailResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.SendMailComplete(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendMQTTCompleteEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.SendMQTTResult = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.SendMQTTResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.SendMQTTComplete(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendMultiItemsChangedEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.ServerState = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.ServerState)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.MultiItemsChanged(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendMultiStateChangedEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.TestMultiResult = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.TestMultiResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.MultiStateChanged(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendNewSessionEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.ServerState = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.ServerState)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.NewSessionCreated(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendServerPulseEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.TrackParams = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.TrackParams)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                  Sub(client)
                      Try
                          client.ServerPulse(Arg)
                      Catch ex As Exception
                          'Swallow the exception...
                      End Try
                  End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendServerStateChangedEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.ServerState = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.ServerState)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                   Sub(client)
                       Try
                           client.ServerStateChanged(Arg)
                       Catch ex As Exception
                           'Swallow the exception...
                       End Try
                   End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendTestItemAddedEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.TestStateResult = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.TestStateResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                  Sub(client)
                      Try
                          client.TestItemAdded(Arg)
                      Catch ex As Exception
                          'Swallow the exception...
                      End Try
                  End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendTestItemModifiedEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.TestStateResult = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.TestStateResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.TestItemModified(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub


    Private Sub SendTestItemRemovedEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.TestStateResult = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.TestStateResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.TestItemRemoved(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendVAlertCompleteEvent(ByVal obj As Object, ByVal DestClients As List(Of MonitorContracts.IMonitorEvents))
        'Send the event to all connected clients
        Dim Arg As MonitorContracts.SendVAlertResult = Nothing

        Try
            If DestClients IsNot Nothing AndAlso DestClients.Count > 0 AndAlso obj IsNot Nothing Then
                Arg = CType(obj, MonitorContracts.SendVAlertResult)
                'Send the callback in parallel...
                'Problem resolved:  6/28/18   Should no longer have canceled exception

                System.Threading.Tasks.Parallel.ForEach(Of MonitorContracts.IMonitorEvents)(DestClients,
                    Sub(client)
                        Try
                            client.SendVAlertComplete(Arg)
                        Catch ex As Exception
                            'Swallow the exception...
                        End Try
                    End Sub)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
#End Region

End Class
