Imports System.ServiceModel
Imports System.Threading
Imports StatusMonitor.Contracts

Namespace Proxy

''' <summary>
''' The console's connection to the monitor service: one duplex session whose callbacks and
''' SynchronizeState thread keep the ClientStateManager in step with the service. Callbacks come
''' on the service's threads; the proxy posts them to its synchronization context itself.
''' </summary>
<CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Partial Friend Class ClientProxy

#Region "Definitions"

   ''' <summary>How far the local state is from the service's, as CheckSynchState judges it.</summary>
   Friend Enum SynchStates
      Complete
      Needed
      Required
   End Enum

   Public Delegate Sub SynchRequestDoneEventHandler(sender As Object, e As ProxySynchArgs)
   Public Delegate Sub SynchFailLimitReachedEventHandler(sender As Object, e As EventArgs)
   Public Delegate Sub CloseAllRemotesEventEventHandler(sender As Object, e As EventArgs)
   Public Delegate Sub ClearItemCompleteEventHandler(sender As Object, e As DataItems.TestStateResult(Of DataItems.TestClient))
   Public Delegate Sub TestMailCompleteEventHandler(sender As Object, e As DataItems.SendMailResult)
   Public Delegate Sub TestMQTTCompleteEventHandler(sender As Object, e As DataItems.SendMQTTResult)
   Public Delegate Sub TestVAlertCompleteEventHandler(sender As Object, e As DataItems.SendVAlertResult)

   ''' <summary>Milliseconds CheckContinueAsync waits for a pending synch to finish.</summary>
   Private Const SYNCH_WAIT_TIME As Integer = 10000

   Private m_Disposed As Boolean
   Private m_SessionActive As Boolean
   Private m_SynchThread As Thread

   ''' <summary>Connection and synch steps; raised on the proxy's own threads.</summary>
   Public Event ProxyEventRaised(sender As Object, e As ProxyEventArgs)

#End Region

#Region "Construction"

   ''' <summary>
   ''' Service callbacks are posted to SyncContext (the UI thread's); without one they run on the
   ''' thread pool. The password held for the service expires three minutes after its last use.
   ''' </summary>
   Public Sub New(State As ClientStateManager, SyncContext As SynchronizationContext)
      m_State = State
      m_SynchContext = If(SyncContext, New SynchronizationContext)
      m_SessionInfo = New SessionInfo
      m_InstanceContext = New InstanceContext(Me)
      m_PassManager = New PasswordManager(True)
      m_StopSignal = New Support.StopSignal
      m_SynchObj = New Object
      m_SynchArgs = New ProxySynchArgs
      m_SynchDone = New ManualResetEvent(False)
      m_SynchSignal = New ManualResetEvent(False)
   End Sub

   ''' <summary>
   ''' Stops the synch thread (aborting the channel ends a call it may be waiting on), then drops
   ''' the channel and the factory.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      Try
         If Not m_Disposed Then
            m_Disposed = True
            m_SessionActive = False
            m_StopSignal.SetSignal()
            CancelCommand()
            If m_SynchThread IsNot Nothing Then m_SynchThread.Join(CONNECT_TIMEOUT)
            CloseConnection()
            DestroyFactory()
            m_PassManager.Dispose()
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

#End Region

#Region "Session"

   ''' <summary>
   ''' Connects with the given endpoint and password. On success the session is active and the
   ''' synch thread, started with the first session, rebuilds the state from the service.
   ''' </summary>
   Public Function StartSession(Session As SessionInfo, Password As String) As ProxyResult(Of ConnectParams)
      Dim res As New ProxyResult(Of ConnectParams)

      Try
         m_SessionActive = False
         CloseConnection()
         DestroyFactory()
         m_SessionInfo = Session
         m_PassManager.Password = Password
         res = ConnectToService()
         If res.Success Then
            m_SessionActive = True
            SynchNow(True)
            If m_SynchThread Is Nothing Then
               m_SynchThread = New Thread(AddressOf SynchronizeState)
               m_SynchThread.IsBackground = True
               m_SynchThread.Start()
            End If
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return res
   End Function

   ''' <summary>True from a successful StartSession on; a lost connection is retried by the synch thread.</summary>
   Public ReadOnly Property SessionActive As Boolean
      Get
         Return m_SessionActive
      End Get
   End Property

   Public Function IsConnected() As Boolean
      Return m_ClientReady AndAlso ClientIsOpen()
   End Function

   Public ReadOnly Property IsRemote As Boolean
      Get
         Return m_SessionInfo.IsRemote
      End Get
   End Property

   Public ReadOnly Property RemoteHost As String
      Get
         Return m_SessionInfo.RemoteHost
      End Get
   End Property

#End Region

#Region "Connection"

   Public Function ClientIsOpen() As Boolean
      Dim Channel As ICommunicationObject = TryCast(m_Client, ICommunicationObject)
      Return Channel IsNot Nothing AndAlso Channel.State = CommunicationState.Opened
   End Function

   ''' <summary>Aborts the channel, ending any open or call still waiting on it.</summary>
   Public Sub CancelCommand()
      Try
         Dim Channel As ICommunicationObject = TryCast(m_Client, ICommunicationObject)
         If Channel IsNot Nothing Then Channel.Abort()
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Aborts and drops the channel: no Close or Dispose, which on Mono wait out the whole close
   ''' timeout on a duplex channel, even an aborted one. When a ready connection is lost, Reason,
   ''' the outcome that led here, is traced and Disconnected raised.
   ''' </summary>
   Public Sub CloseConnection(Optional Reason As ProxySupport.ProxyCodes = ProxySupport.ProxyCodes.None)
      Try
         Dim WasReady As Boolean = m_ClientReady
         m_ClientReady = False
         CancelCommand()
         m_Client = Nothing
         If WasReady Then
            Trace.WriteLine("Service connection closed (" & Reason.ToString & ")")
            RaiseProxyEvent(ProxySupport.ProxyEvents.Disconnected)
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   Private Sub RaiseProxyEvent(EventType As ProxySupport.ProxyEvents)
      Try
         RaiseEvent ProxyEventRaised(Me, New ProxyEventArgs(EventType))
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>Drops the synchronized data, so the next synch rebuilds it from the service.</summary>
   Private Sub ResetStateData()
      Try
         m_StateReady = False
         ClientHeaders.SystemID = ""
         m_State.Initialize()
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Ready when a session is active, no synch is pending (one is waited for up to
   ''' SYNCH_WAIT_TIME), the state matches the service and the channel is connected. Otherwise the
   ''' code says why: SynchRequired, or the connect outcome.
   ''' </summary>
   Public Async Function CheckContinueAsync() As Task(Of ProxyResult)
      Dim res As New ProxyResult

      Try
         If m_SessionActive Then
            If Not Await Support.ThreadSupport.WaitOneAsync(m_SynchDone, SYNCH_WAIT_TIME) OrElse Not m_StateReady Then
               res.Code = ProxySupport.ProxyCodes.SynchRequired
            Else
               Dim conn As ProxyResult(Of ConnectParams) = Await Task.Run(Function() ConnectToService())
               res.Code = If(conn.Success, ProxySupport.ProxyCodes.Ready, conn.Code)
            End If
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return res
   End Function

#End Region

#Region "Password and settings"

   ''' <summary>
   ''' Valid once the service hands out its access token: for no password where it needs none,
   ''' else for the held password unless AlwaysAsk, else for one entered in the password window.
   ''' Ignore comes back only where AllowIgnore lets an empty entry through.
   ''' </summary>
   Public Async Function CheckPasswordAsync(Owner As Windows.Window, Optional AlwaysAsk As Boolean = False, Optional AllowIgnore As Boolean = False) As Task(Of ProxySupport.PasswordResults)
      Dim Result As ProxySupport.PasswordResults = ProxySupport.PasswordResults.Invalid
      Dim Password As String = ""

      Try
         Dim Check As ProxyResult = Await CheckContinueAsync()
         If Not Check.Ready Then
            HandleProxyResult(Owner, Check)
         ElseIf Await GrantAccessAsync("") Then
            Result = ProxySupport.PasswordResults.Valid
         ElseIf Not AlwaysAsk AndAlso m_PassManager.Password.Length > 0 AndAlso Await GrantAccessAsync(m_PassManager.Password) Then
            Result = ProxySupport.PasswordResults.Valid
         Else
            Result = GetServicePassword(Owner, AllowIgnore, Password)
            If Result = ProxySupport.PasswordResults.Valid AndAlso Not Await GrantAccessAsync(Password) Then
               Result = ProxySupport.PasswordResults.Invalid
               MsgBox("The password is not valid.", MsgBoxStyle.Exclamation, "Invalid Password")
            End If
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return Result
   End Function

   ''' <summary>Asks the service for its access token with Password; a token granted is used from then on.</summary>
   Private Async Function GrantAccessAsync(Password As String) As Task(Of Boolean)
      Dim Token As String = Await m_Client.GetAccessTokenAsync(Password)
      If String.IsNullOrWhiteSpace(Token) Then Return False
      ClientHeaders.AccessToken = Token
      m_PassManager.Password = Password
      Return True
   End Function

   ''' <summary>Success when the service takes the settings; the state it returns replaces the local one.</summary>
   Public Async Function SetServerSettingsAsync(NewSettings As Settings.ServerSettings) As Task(Of ProxyResult)
      Dim Result As New ProxyResult

      Try
         Result = Await CheckContinueAsync()
         If Not Result.Ready Then Return Result
         Result = New ProxyResult
         Dim Reply As StateResult = Await m_Client.SetServerSettingsAsync(Converters.ServerSettingsConverter.Convert(NewSettings))
         If Reply IsNot Nothing AndAlso Reply.Result AndAlso m_State.SetServerState(Converters.StateResultConverter.Convert(Reply).State) Then
            Result.Code = ProxySupport.ProxyCodes.Success
         End If
      Catch ex As FaultException(Of ServiceDeniedException)
         Result.Code = ProxySupport.ProxyCodes.ServiceDenied
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return Result
   End Function

   Public Async Function SetSecureSettingsAsync(NewVals As Settings.SecureSettings) As Task(Of ProxyResult)
      Dim Result As New ProxyResult

      Try
         Result = Await CheckContinueAsync()
         If Not Result.Ready Then Return Result
         Result = New ProxyResult
         If Await m_Client.SetSecureSettingsAsync(Converters.SecureSettingsConverter.Convert(NewVals)) Then
            Result.Code = ProxySupport.ProxyCodes.Success
         End If
      Catch ex As FaultException(Of ServiceDeniedException)
         Result.Code = ProxySupport.ProxyCodes.ServiceDenied
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return Result
   End Function

#End Region

End Class

End Namespace
