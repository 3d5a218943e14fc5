Imports System.ServiceModel
Imports StatusMonitor.Contracts

Namespace Proxy

Partial Class ClientProxy

#Region "Private Definitions"

   ''' <summary>
   ''' Upper bound for m_SynchFail. SetFailCount never raises it past this value, and
   ''' SynchFailLimitReached fires only on the step that reaches it.
   ''' </summary>
   Private Const SYNCH_FAIL_LIMIT As Integer = 10
   ''' <summary>
   ''' Delay in milliseconds between rechecks while pending tries remain, except the first recheck
   ''' after a reset, which waits 5000 ms.
   ''' </summary>
   Private Const SYNCH_RECHECK_TIME As Integer = 1000
   ''' <summary>
   ''' Milliseconds to wait for the channel to open before reporting Timeout.
   ''' </summary>
   Private Const CONNECT_TIMEOUT As Integer = 10000

#End Region

#Region "Private Data"

   Private m_SessionInfo As SessionInfo
   Private m_InstanceContext As InstanceContext
   Private m_PassManager As PasswordManager

   Private m_Client As IMonitorServiceEx
   Private m_Factory As DuplexChannelFactory(Of IMonitorServiceEx)
   Private m_State As ClientStateManager
   ''' <summary>
   ''' While False, CheckSynchState always returns Required, forcing a full state synch.
   ''' </summary>
   Private m_StateReady As Boolean
   Private m_StopSignal As Support.StopSignal

   Private m_SynchObj As Object
   Private m_SynchFail As Integer
   Private m_SynchCount As Integer
   Private m_SynchArgs As ProxySynchArgs
   Private m_SynchDone As Threading.ManualResetEvent
   Private m_SynchSignal As Threading.ManualResetEvent

   Private m_ClientReady As Boolean
   ''' <summary>
   ''' Last outcome of ConnectToService, also updated by GetSynchParams. It is passed to
   ''' CloseConnection when the fail limit is reached.
   ''' </summary>
   Private m_ConnectState As ProxySupport.ProxyCodes

#End Region

#Region "Events"

   Public Event SynchRequestDone As SynchRequestDoneEventHandler
   Public Event SynchFailLimitReached As SynchFailLimitReachedEventHandler

#End Region

#Region "Private Methods - Connection"

   ''' <summary>
   ''' Reuses an open client. Otherwise it rebuilds the factory and channel, opens the channel, and
   ''' waits for either the stop signal or the open. Connect runs only once per channel, until
   ''' m_ClientReady is cleared. Every path records m_ConnectState and closes the connection unless
   ''' ready.
   ''' </summary>
   Private Function ConnectToService() As ProxyResult(Of ConnectParams)
      Const MAX_VERSION As Integer = 2

      Dim IsReady As Boolean

      Dim resp As ConnectParams
      Dim res As New ProxyResult(Of ConnectParams)
      Dim waitReasons(1) As Threading.WaitHandle
      Dim waitReason As Integer
      Dim pendingResult As IAsyncResult
      Dim IsValid As Boolean
      Dim IsDefined As Boolean
      Dim ErrText As String
      Dim Version As Integer

      Try
         IsReady = ClientIsOpen()
         If Not IsReady Then
            'make sure chanel is destroyed
            CloseConnection()
            'raise needed event
            RaiseProxyEvent(ProxySupport.ProxyEvents.Connecting)

            'count the attempts to prepare the factory
            Version = 1
            ' Runs at most MAX_VERSION passes. An existing factory that fails validation is
            ' destroyed and rebuilt once. A freshly built factory ends the loop, and its validity
            ' decides BadConfig.
            Do
               'preparing the factory cause needed for inital connect
               If m_Factory Is Nothing Then
                  'if not defined, then define binding
                  IsDefined = True

                  'if remote, establish remote host
                  If m_SessionInfo.IsRemote Then
                     ' Remote sessions override the configured address. Local sessions take the
                     ' endpoint as configured.
                     m_Factory = New DuplexChannelFactory(Of IMonitorServiceEx)(m_InstanceContext, m_SessionInfo.EndpointName, m_SessionInfo.RemoteAddress)
                  Else
                     m_Factory = New DuplexChannelFactory(Of IMonitorServiceEx)(m_InstanceContext, m_SessionInfo.EndpointName)
                  End If

                  'add custom behavior to factory endpoint
                  m_Factory.Endpoint.Behaviors.Add(New ClientMsgBehavior)
               End If

               'validate bindings
               If m_SessionInfo.IsRemote Then
                  IsValid = SessionInfo.IsValidRemoteBinding(m_Factory.Endpoint.Binding)
               Else
                  IsValid = SessionInfo.IsValidLocalBinding(m_Factory.Endpoint.Binding)
               End If

               'if found good or predefined, then exit
               If IsValid Or IsDefined Then Exit Do

               'destroy the factory - different endpoints may require a different implentation
               DestroyFactory()

               'exit if too many attempts
               Version += 1
               ' Caps the rebuild attempts so an unusable configuration cannot loop forever.
               If Version > MAX_VERSION Then Exit Do
            Loop
            'check if valid, and report error
            If Not IsValid Then
               ' The factory is dropped so the next call builds it again from configuration.
               res.Code = ProxySupport.ProxyCodes.BadConfig
               'destroy the doomed factory
               DestroyFactory()
            Else
               'setup logon credentials if needed
               If m_SessionInfo.WinAccount Is Nothing Then
                  ' A reused factory may still hold another account's credentials, so they are
                  ' blanked when no account is given.
                  m_Factory.Credentials.Windows.ClientCredential.Domain = ""
                  m_Factory.Credentials.Windows.ClientCredential.UserName = ""
                  m_Factory.Credentials.Windows.ClientCredential.Password = ""
               Else
                  m_Factory.Credentials.Windows.ClientCredential.Domain = m_SessionInfo.WinAccount.Domain
                  m_Factory.Credentials.Windows.ClientCredential.UserName = m_SessionInfo.WinAccount.UserName
                  m_Factory.Credentials.Windows.ClientCredential.Password = m_SessionInfo.WinAccount.Password
               End If

               'check stop condition
               If Not m_StopSignal.Stopped Then
                  ' When stopped, no channel is created and IsReady stays False, so the Finally
                  ' block closes the connection.
                  m_Client = m_Factory.CreateChannel
                  pendingResult = CType(m_Client, ICommunicationObject).BeginOpen(Nothing, Nothing)

                  'wait for stop or open
                  waitReasons(0) = m_StopSignal.Signal
                  waitReasons(1) = pendingResult.AsyncWaitHandle

                  ' WaitAny returns 0 for the stop signal, 1 when the open completes, or
                  ' WaitHandle.WaitTimeout after CONNECT_TIMEOUT.
                  waitReason = Threading.WaitHandle.WaitAny(waitReasons, CONNECT_TIMEOUT)
                  If waitReason = 1 Then
                     'we have a connection
                     CType(m_Client, ICommunicationObject).EndOpen(pendingResult)
                     ' The open can complete while leaving the channel in a state other than
                     ' Opened, so readiness is checked again.
                     IsReady = ClientIsOpen()
                  Else
                     'not connected
                     IsReady = False
                     ' Any result above 0 here can only be the timeout value. 0 means stopped and
                     ' is reported as None.
                     res.Code = CType(If(waitReason > 0, ProxySupport.ProxyCodes.Timeout, ProxySupport.ProxyCodes.None), ProxySupport.ProxyCodes)
                     CancelCommand()
                  End If

               End If
            End If
         End If

         If IsReady Then
            ' Connect already succeeded on this channel, so the handshake is not repeated.
            If m_ClientReady Then
               'nothing to do - already connected
               res.Code = ProxySupport.ProxyCodes.Success
            ElseIf m_StopSignal.Stopped Then
               'stop cond
               IsReady = False
               res.Code = ProxySupport.ProxyCodes.None
            Else
               'raise needed event
               RaiseProxyEvent(ProxySupport.ProxyEvents.Connecting)

               'try to connect to service and assert some level of syncronization
               resp = m_Client.Connect(8, 8, m_PassManager.Password)
               ' The response is kept even on failure, so callers can still read ServiceState and
               ' the version fields.
               res.Item = resp
               Select Case resp.ResultCode

                  Case ConnectParams.ResultCodes.Success
                     'save access token for subsequent calls
                     res.Code = ProxySupport.ProxyCodes.Success
                     ' Later service calls depend on this token. GetSynchParams refreshes it when
                     ' a call is denied.
                     ClientHeaders.AccessToken = resp.AccessToken
                     m_State.SetServiceVersions(resp.ContractVersion, resp.ServiceVersion)

                     'raise connected event
                     RaiseProxyEvent(ProxySupport.ProxyEvents.Connected)
                     m_ClientReady = True

                  ' IsReady stays True, so the channel is kept open and a later attempt need not
                  ' reconnect.
                  Case ConnectParams.ResultCodes.ServiceDenied
                     'verify rejected due to service busy
                     res.Code = ProxySupport.ProxyCodes.ServiceDenied

                  Case ConnectParams.ResultCodes.RemoteDenied
                     'no remote access (firewall) or bad address
                     IsReady = False
                     res.Code = ProxySupport.ProxyCodes.RemoteDenied

                  Case ConnectParams.ResultCodes.BadVersion
                     'invalid service contract
                     IsReady = False
                     res.Code = ProxySupport.ProxyCodes.BadVersion
                     ErrText = "Invalid Service Contract - Version " & CStr(resp.ContractVersion) & " is required"

                     If Not String.IsNullOrWhiteSpace(resp.ServiceVersion) Then
                        ErrText &= " - (Service Host=" & resp.ServiceVersion & ")"
                     End If

                     Trace.WriteLine(ErrText)

                  Case ConnectParams.ResultCodes.BadState
                     'invalid state tracker
                     IsReady = False
                     ' A tracker mismatch is reported to callers with the same code as a contract
                     ' mismatch.
                     res.Code = ProxySupport.ProxyCodes.BadVersion
                     ErrText = "Invalid State Tracker"

                     If resp.ServiceState IsNot Nothing Then
                        ErrText &= " - Version " & CStr(resp.ServiceState.Version) & " is required"
                     End If

                     If Not String.IsNullOrWhiteSpace(resp.ServiceVersion) Then
                        ErrText &= " - (Service Host=" & resp.ServiceVersion & ")"
                     End If

                     Trace.WriteLine(ErrText)

                  Case Else
                     'unknown result
                     IsReady = False
                     res.Code = ProxySupport.ProxyCodes.None

               End Select
            End If
         End If

      Catch ex As ServiceModel.EndpointNotFoundException
         IsReady = False
         res.Code = ProxySupport.ProxyCodes.NotFound
      Catch ex As ServiceModel.Security.SecurityNegotiationException
         IsReady = False
         res.Code = ProxySupport.ProxyCodes.WindowsDenied
      Catch ex As ServiceModel.Security.SecurityAccessDeniedException
         IsReady = False
         res.Code = ProxySupport.ProxyCodes.WindowsDenied
      Catch ex As FaultException(Of ServiceDeniedException)
         ' IsReady keeps its earlier value, so a denied service does not close an open channel.
         res.Code = ProxySupport.ProxyCodes.ServiceDenied
      Catch ex As CommunicationException
         IsReady = False
         Trace.WriteLine(ex.ToString)
      Catch ex As Exception
         IsReady = False
         Trace.WriteLine(ex.ToString)
      Finally
         'remember connect state
         m_ConnectState = res.Code
         'if not ready, then close connection
         If Not IsReady Then
            ' Any result that is not ready tears the connection down, including exceptions thrown
            ' after the channel opened.
            CloseConnection(res.Code)
         End If
      End Try

      Return res

   End Function

   ''' <summary>
   ''' Disposing a faulted WCF channel can throw, so the channel is aborted before the second
   ''' dispose. m_Client is always cleared.
   ''' </summary>
   Private Sub DestroyClient()

      Try
         If m_Client IsNot Nothing Then
            Try
               CType(m_Client, IDisposable).Dispose()
            Catch ex As Exception
               CType(m_Client, IClientChannel).Abort()
               CType(m_Client, IDisposable).Dispose()
            End Try
         End If
      Catch ex As Exception
      Finally
         m_Client = Nothing
      End Try

   End Sub

   ''' <summary>
   ''' Same abort-then-dispose pattern for the factory. m_Factory is always cleared.
   ''' </summary>
   Private Sub DestroyFactory()

      Try
         If m_Factory IsNot Nothing Then
            Try
               CType(m_Factory, IDisposable).Dispose()
            Catch ex As Exception
               m_Factory.Abort()
               CType(m_Factory, IDisposable).Dispose()
            End Try
         End If
      Catch ex As Exception
      Finally
         m_Factory = Nothing
      End Try

   End Sub

   ''' <summary>
   ''' Returns Nothing when the endpoint cannot be set or an exception occurs. The new session
   ''' copies the Windows account and, when remote, the host and port. The caller owns the returned
   ''' proxy.
   ''' </summary>
   Private Function GetTransferProxy() As FileTransferProxy
      Dim pxy As FileTransferProxy = Nothing
      Dim NewSession As SessionInfo
      Dim IsValid As Boolean = True

      Try
         'create new session info
         NewSession = New SessionInfo
         NewSession.WinAccount = m_SessionInfo.CloneWinAccount

         'fill in the new session data
         If IsValid Then
            If m_SessionInfo.IsRemote Then
               If Not NewSession.SetRemoteEndpoint("FileTransferTcpEndpoint", m_SessionInfo.RemoteHost, m_SessionInfo.RemotePort) Then
                  IsValid = False
               End If
            ElseIf Not NewSession.SetLocalEndpoint("FileTransferPipeEndpoint") Then
               IsValid = False
            End If
         End If

         If IsValid Then
            pxy = New FileTransferProxy(NewSession)
         End If
      Catch ex As Exception
         IsValid = False
         Trace.WriteLine(ex.ToString)
      Finally
         If Not IsValid AndAlso pxy IsNot Nothing Then
            pxy.Dispose()
            pxy = Nothing
         End If
      End Try

      Return pxy

   End Function

#End Region

#Region "Private Methods - Synch"

   ''' <summary>
   ''' Checks run in a fixed order and the first mismatch wins. Version or SystemID mismatches need
   ''' a full rebuild (Required). Hash or count mismatches need only partial data (Needed). A null
   ''' input, state that is not ready, missing local parameters or an exception all yield Required.
   ''' </summary>
   Private Function CheckSynchState(params As TrackParams) As SynchStates
      Dim result As SynchStates
      Dim msg As String = ""
      Dim localParams As Trackers.TrackParams
      Dim settings As SynchStates = SynchStates.Required

      Try
         If params IsNot Nothing AndAlso
               (m_State IsNot Nothing And m_StateReady) Then

            'get internal tracker values
            localParams = m_State.GetTrackParams

            If localParams IsNot Nothing Then
               If localParams.Version <> params.Version Then
                  '#1 - need recast tracker
                  settings = SynchStates.Required
                  msg = " (Version)"
               ElseIf StrComp(localParams.SystemID, params.SystemID, CompareMethod.Binary) <> 0 Then
                  '#2 - need recast tracker
                  settings = SynchStates.Required
                  msg = " (SystemID)"
               ElseIf StrComp(localParams.DeviceHash, params.DeviceHash, CompareMethod.Binary) <> 0 Then
                  '#3  - need full device struct
                  settings = SynchStates.Needed
                  msg = " (DeviceHash)"
               ElseIf StrComp(localParams.ParamsHash, params.ParamsHash, CompareMethod.Binary) <> 0 Then
                  '#4  - need full param struct
                  settings = SynchStates.Needed
                  msg = " (ParamsHash)"
               ElseIf Not m_State.HasServerParams Then
                  '#4a  - need full param struct
                  settings = SynchStates.Needed
                  msg = " (NeedsParams)"
               ElseIf StrComp(localParams.StateHash, params.StateHash, CompareMethod.Binary) <> 0 Then
                  '#5  - need full state struct
                  settings = SynchStates.Needed
                  msg = " (StateHash)"
               ElseIf StrComp(localParams.TestHash, params.TestHash, CompareMethod.Binary) <> 0 Then
                  '#6  - need full test struct
                  settings = SynchStates.Needed
                  msg = " (TestHash)"
               ElseIf localParams.TotalItems <> params.TotalItems Then
                  '#7  - need missing data
                  settings = SynchStates.Needed
                  msg = " (TotalItems)"
               Else
                  '#8  - all set
                  settings = SynchStates.Complete
               End If
            End If
         End If
         result = settings
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         result = settings
      Finally
         ' Logs every verdict, including the fallback ones.
         Console.WriteLine("Synch=" & settings.ToString & msg)
      End Try

      Return result

   End Function

   ''' <summary>
   ''' Prefers the ServiceState carried by the connect response. Otherwise it calls GetTrackParams
   ''' up to twice, refreshing the access token before the second call. When connecting fails, the
   ''' connect code is passed through.
   ''' </summary>
   Private Function GetSynchParams() As ProxyResult(Of TrackParams)
      Dim params As TrackParams = Nothing
      Dim conn As ProxyResult(Of ConnectParams)
      Dim ted As New ProxyResult(Of TrackParams)

      Dim i As Integer
      Dim IsReady As Boolean

      Try
         'establish connection if needed, this will push connect params if there is an update required
         conn = ConnectToService()
         If Not conn.Success Then
            ted.Code = conn.Code
         Else
            'use the service state data from the connect response to avoid another web service call
            If conn.Item IsNot Nothing AndAlso
                  conn.Item.ServiceState IsNot Nothing Then
               params = conn.Item.ServiceState
            End If

            If params IsNot Nothing Then
               ted.Item = params
               ted.Code = ProxySupport.ProxyCodes.Success
            Else
               'ask the service, second attempt with a refreshed access token
               For i = 1 To 2
                  Try
                     If params Is Nothing Then
                        If i = 1 Then
                           IsReady = True
                        Else
                           'must refresh access token for second attempt
                           IsReady = RefreshAccessToken()
                        End If
                        If IsReady Then
                           If Not m_StopSignal.Stopped Then
                              'call the service for the data
                              params = m_Client.GetTrackParams
                              ted.Item = params
                              ted.Code = ProxySupport.ProxyCodes.Success
                              'accessing the web service requires access token
                              'worked, so we must have a connection...
                              m_ConnectState = ProxySupport.ProxyCodes.Success
                              Exit For
                           End If
                        End If
                     End If
                  Catch fex As FaultException(Of ServiceDeniedException)
                     'service is too busy
                     ted.Code = ProxySupport.ProxyCodes.ServiceDenied
                     ' No Exit For here, so a busy service gets one more try after a token
                     ' refresh.
                     m_ConnectState = ProxySupport.ProxyCodes.ServiceDenied
                  Catch cex As FaultException(Of CallbackChannelException)
                     'callback channel bad - reset all
                     CancelCommand()
                     ' A broken callback or channel is not retried. The connection is reset and
                     ' the next loop pass reconnects.
                     CloseConnection()
                     Exit For
                  Catch comEx As CommunicationException
                     'communcation channel problem - reset all
                     CancelCommand()
                     CloseConnection()
                     Exit For
                  Catch ex As Exception
                     'unknown error - dont retry
                     Trace.WriteLine(ex.ToString)
                     Exit For
                  End Try
               Next
            End If
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return ted

   End Function

   Private Function GetSynchCount() As Integer
      Dim cnt As Integer

      SyncLock m_SynchObj
         cnt = m_SynchCount
      End SyncLock

      Return cnt

   End Function

   Private Function GetFailCount() As Integer
      Dim cnt As Integer

      SyncLock m_SynchObj
         cnt = m_SynchFail
      End SyncLock

      Return cnt

   End Function

   ''' <summary>
   ''' Hands out a copy so callers can change it without touching the shared request. Returning
   ''' inside SyncLock still releases the lock.
   ''' </summary>
   Private Function GetSynchArgs() As ProxySynchArgs

      SyncLock m_SynchObj
         If m_SynchArgs Is Nothing Then
            Return New ProxySynchArgs
         End If
         Return m_SynchArgs.Clone
      End SyncLock

   End Function

   ''' <summary>
   ''' Starts a new request and returns a copy of it, so callers can match it against the args
   ''' passed to SynchRequestDone. Returns Nothing on failure.
   ''' </summary>
   Public Function RequestSynch(IsRequired As Boolean) As ProxySynchArgs
      Dim args As ProxySynchArgs = Nothing

      Try
         'start new request and sync up
         SyncLock m_SynchObj
            If m_SynchArgs Is Nothing Then
               m_SynchArgs = New ProxySynchArgs
            End If
            m_SynchArgs.StartNew()
            args = m_SynchArgs.Clone
            ' SyncLock is reentrant on the same thread, so the nested lock in SynchNow does not
            ' block.
            SynchNow(IsRequired)
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return args

   End Function

   ''' <summary>
   ''' ResetCount sets three pending rechecks. Otherwise the count drops by one, never below 0. The
   ''' signal is reset so the next wait runs its full time unless a new request arrives.
   ''' </summary>
   Private Sub ResetSynch(ResetCount As Boolean)

      Try
         SyncLock m_SynchObj
            If ResetCount Then
               ' 3 matches the 5000 ms branch in SynchronizeState. A Needed result that persists
               ' is deferred at counts 3, 2 and 1 (waits of 5000, 1000 and 1000 ms), then updated
               ' on the check at count 0.
               m_SynchCount = 3
            ElseIf m_SynchCount > 0 Then
               m_SynchCount -= 1
            End If
            m_SynchSignal.Reset()
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

   End Sub

   ''' <summary>
   ''' Returns the count after the change. Without a reset, it stops increasing at SYNCH_FAIL_LIMIT.
   ''' </summary>
   Private Function SetFailCount(ResetCount As Boolean) As Integer
      Dim cnt As Integer = 0

      Try
         SyncLock m_SynchObj
            Try
               If ResetCount Then
                  m_SynchFail = 0
               ElseIf m_SynchFail < SYNCH_FAIL_LIMIT Then
                  m_SynchFail += 1
               End If
            Catch ex As Exception
               Trace.WriteLine(ex.ToString)
            Finally
               cnt = m_SynchFail
            End Try
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return cnt

   End Function

   ''' <summary>
   ''' SynchRequestDone handlers run while m_SynchObj is held. A handler that waits on another
   ''' thread needing this lock will deadlock.
   ''' </summary>
   Private Sub SetSynchComplete(args As ProxySynchArgs)

      Try
         SyncLock m_SynchObj
            'raise any events
            If args IsNot Nothing AndAlso
                  args.ValidRequest Then
               RaiseEvent SynchRequestDone(Me, args)
               ' Only clears the shared request if it is still the one that finished, so a newer
               ' request started in the meantime is kept.
               If m_SynchArgs IsNot Nothing AndAlso
                     m_SynchArgs.RequestID = args.RequestID Then
                  m_SynchArgs.Reset()
               End If
            End If
            ' Set on every path, even when no request was given.
            m_SynchDone.Set()
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

   End Sub

   ''' <summary>
   ''' A count of 0 makes the loop check without delay. The signal wakes a wait already in progress.
   ''' IsRequired forces a full synch by clearing m_StateReady.
   ''' </summary>
   Private Sub SynchNow(IsRequired As Boolean)

      Try
         SyncLock m_SynchObj
            m_SynchCount = 0
            If IsRequired Then
               m_StateReady = False
            End If
            m_SynchDone.Reset()
            m_SynchSignal.Set()
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

   End Sub

   'used by a dedicated thread
   Private Sub SynchronizeState()
      Dim IsDone As Boolean
      Dim timeReason As Integer
      Dim nextattempt As Integer
      Dim totalErrors As Integer
      Dim newErrors As Integer
      Dim waitReasons(1) As Threading.WaitHandle

      Try
         IsDone = False
         Dim HasConnections As Boolean = False
         waitReasons(0) = m_StopSignal.Signal
         waitReasons(1) = m_SynchSignal

         ' The loop ends only on the stop signal or a thread abort. Other exceptions are swallowed
         ' each pass.
         Do Until IsDone
            Try
               Dim waitTime As Integer = 0
               Dim NeedsUpdate As Boolean = False
               Dim IsChecked As Boolean = True
               Dim HasErrors As Boolean = False
               Dim MajorEvent As ProxySupport.ProxyEvents
               Dim synchargs As ProxySynchArgs
               Dim daemon As TrackParams = Nothing
               Dim results As ProxyResult(Of TrackParams) = Nothing

               'check remaining pending tries
               nextattempt = GetSynchCount()

               'perform a synch now
               If m_StopSignal.Stopped Then
                  IsDone = True
               ElseIf nextattempt > 0 Then
                  'delay some time to see if state hash changes again
                  waitTime = If(nextattempt = 3, 5000, SYNCH_RECHECK_TIME)
                  If waitTime > 0 Then
                     timeReason = Threading.WaitHandle.WaitAny(waitReasons, waitTime)
                     ' Index 0 is the stop signal. A wake from m_SynchSignal goes on to check at
                     ' once.
                     If timeReason = 0 Then
                        IsDone = True
                     End If
                  End If
               End If

               If Not IsDone And Not m_StopSignal.Stopped Then
                  'get synchronized args
                  synchargs = GetSynchArgs()
                  'get remote state data
                  results = GetSynchParams()
                  If results.Success Then
                     daemon = results.Item
                  End If

                  'check results for error - no params or no update
                  If daemon Is Nothing Then
                     'not done - remote data error - set error state and retry
                     If ClientIsOpen() Then
                        'notify proxy user of client change
                        RaiseProxyEvent(ProxySupport.ProxyEvents.SynchFailed)
                        'we have lost a connection during this loop
                        HasConnections = True
                        'if svc denied, then assume something happened
                        If results.Code = ProxySupport.ProxyCodes.ServiceDenied Then
                           ' On an open channel, only a busy service counts toward the fail limit.
                           ' A closed channel always counts.
                           HasErrors = True
                        End If
                     Else
                        HasErrors = True
                     End If

                     'now determine if new errors have occurred and terminate connection
                     If HasErrors Then
                        'need to know if we have until the fail limit
                        totalErrors = GetFailCount()
                        ' Once the count sits at SYNCH_FAIL_LIMIT, later failures leave it
                        ' unchanged. The limit event therefore fires once until a successful fetch
                        ' resets the count.
                        newErrors = SetFailCount(False)

                        'check if fail limit has changed AND makes fail limit - the notify limit reached
                        If newErrors > totalErrors And newErrors = SYNCH_FAIL_LIMIT Then
                           'clean up to start anew
                           ResetStateData()
                           ' Reports the last connect outcome when closing.
                           CloseConnection(m_ConnectState)
                           'overall connect problems - raise event
                           RaiseEvent SynchFailLimitReached(Me, New EventArgs)
                        End If
                     End If

                     'complete synch before the reset
                     SetSynchComplete(Nothing)

                  Else
                     'now that ww know we have connection and data, lets see if we can synch up
                     SetFailCount(True)

                     'determine if internal state is consistant with the tracker, indicates synching required
                     Select Case CheckSynchState(daemon)

                        Case SynchStates.Required
                           'need is to synch entire state now
                           NeedsUpdate = True
                           m_StateReady = False

                        Case SynchStates.Needed
                           'need to check if synching device requirements specifically
                           'do this on the third attempt
                           nextattempt = GetSynchCount()

                           'if we dont have to check, then get specific data, otherwise we still need synching but lets check again
                           If nextattempt > 0 Then
                              ' Defers the fetch. ResetSynch then decrements the pending count
                              ' instead of restoring it to 3.
                              IsChecked = False
                           Else
                              NeedsUpdate = True
                           End If

                        Case SynchStates.Complete
                           'we are, so we are done
                           synchargs.SynchResult = True
                           'complete synch before the reset
                           SetSynchComplete(synchargs)
                           If HasConnections Then
                              'notify we have made it
                              RaiseProxyEvent(ProxySupport.ProxyEvents.SynchComplete)
                              HasConnections = False
                           End If

                        Case Else
                           'pending mode - try again later

                     End Select
                  End If

                  'set the remaining tries
                  ResetSynch(IsChecked)

                  'even though we have made complete synch, lets make sure we have not changed data
                  If NeedsUpdate AndAlso
                        Not m_StopSignal.Stopped Then

                     Dim IsSynched As Boolean = PerformSynch(daemon, synchargs)

                     'notify the proxy user of synching state
                     MajorEvent = If(IsSynched, ProxySupport.ProxyEvents.SynchComplete, ProxySupport.ProxyEvents.SynchFailed)
                     RaiseProxyEvent(MajorEvent)

                     'report completion later if this synch failed
                     HasConnections = Not IsSynched

                  End If
               End If

            Catch ex As Threading.ThreadAbortException
               'silently go away
               IsDone = True
            Catch ex As Exception
               'ignore and keep going
            End Try
         Loop
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

   End Sub

#End Region

End Class

End Namespace
