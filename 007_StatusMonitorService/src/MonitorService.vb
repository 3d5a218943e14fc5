Imports System.Configuration
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Threading
Imports StatusMonitor.DataItems
Imports StatusMonitor.Server
Imports StatusMonitor.Settings
Imports StatusMonitor.StateManager

' My.Application.Info.Title (ping payload, mail subjects) is Nothing under Mono without it.
<Assembly: Reflection.AssemblyTitle("VIP Status Monitor Service")>

''' <summary>
''' The service itself: creates the state manager, hosts the WCF server for the console clients and
''' sets every manager going. DataPath, CryptoPhrase, ToolVersion and the remote port come from the
''' program's app.config.
''' </summary>
Public Class MonitorService
    Inherits ServiceBase

    ''' <summary>
    ''' One tick per second means every clock minute gets at least one tick, so SendScheduledMail
    ''' can match each mail time; its stored minute stops a second mail within that same minute.
    ''' </summary>
    Private Const PULSE_MS As Integer = 1000
    ''' <summary>
    ''' Upper bound on waiting for remote consoles to let go before the tcp hosts close; past it the
    ''' hosts close anyway.
    ''' </summary>
    Private Const CLOSE_REMOTES_MS As Integer = 5000

    Private m_State As ServerStateManager
    Private m_Server As MonitorServer
    Private m_Files As FileTransferServer
    ''' <summary>
    ''' Pipe hosts are opened once in OnStart; tcp hosts are opened and closed by
    ''' HandleRemoteSettingsChanged, which also locks this list.
    ''' </summary>
    Private m_LocalHosts As New List(Of ServiceHost)
    Private m_RemoteHosts As New List(Of ServiceHost)
    ''' <summary>
    ''' Port the open tcp hosts listen on; a different port in new remote settings makes them
    ''' reopen.
    ''' </summary>
    Private m_RemotePort As Integer
    Private m_Log As LogFileManager
    Private m_UDP As UDPManager
    Private m_Test As TestManager
    Private m_HB As HBManager
    Private m_Fire As FirePanelManager
    Private m_Relay As RelayManager
    Private m_Mail As MailManager
    Private m_VAlert As VAlertManager
    Private m_MQTT As MQTTManager
    Private m_Syslog As SyslogManager
    Private m_Pulse As Timer

    Public Shared Sub Main()
        ServiceBase.Run(New MonitorService())
    End Sub

    Public Sub New()
        ServiceName = "VIPStatusMonitorSvc"
    End Sub

    ''' <summary>
    ''' The order matters: the data folder exists before the log file manager uses it, the log
    ''' handler is hooked before later steps log anything, and the state manager is loaded from
    ''' files before its settings are read.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim Config = ConfigurationManager.AppSettings
        Dim DataPath As String = Path.GetFullPath(Config("DataPath"))

        Directory.CreateDirectory(DataPath)
        m_Log = New LogFileManager(DataPath)
        m_Syslog = New SyslogManager()
        AddHandler Common.LogEvent, AddressOf HandleLogEvent

        m_State = New ServerStateManager()
        m_State.DataPath = DataPath
        m_State.CryptoPhrase = Config("CryptoPhrase")
        m_State.ToolVersion = Config("ToolVersion")
        m_State.InitializeFromFiles()
        m_State.StartTestResultsManager()
        m_State.SetRemotePortDefault(CInt(Config("RemotePort")))

        Dim Values As ServerSettings = m_State.GetServerSettings()
        Dim LocalIP As String = m_State.GetLocalIP()

        m_Syslog.LocalIP = LocalIP
        m_Syslog.LogValues = Values.Syslog
        m_Syslog.StartManager()

        m_UDP = New UDPManager(LocalIP, Values.Ctrl.UDPPort)
        AddHandler m_UDP.UDPStartFailure, AddressOf HandleUDPState
        AddHandler m_UDP.UDPStateChanged, AddressOf HandleUDPState
        AddHandler m_UDP.MonitorStatusRequested, AddressOf HandleMonitorStatusRequested
        m_UDP.StartClient()

        m_HB = New HBManager(m_State)
        AddHandler m_HB.StartFailure, AddressOf HandleHeartbeatState
        AddHandler m_HB.StateChanged, AddressOf HandleHeartbeatState
        m_HB.StartClient(LocalIP, Values.Heartbeat)

        m_Fire = New FirePanelManager(m_State)
        m_Fire.StartManager(LocalIP, Values.FirePanel)
        m_Relay = New RelayManager(m_State)
        m_Relay.InitManager(LocalIP, Values.Relay)

        m_Mail = New MailManager()
        m_Mail.LocalIP = LocalIP
        m_Mail.MailValues = Values.Mail
        m_Mail.StartMailManager(True)
        m_VAlert = New VAlertManager(m_State.GetVAlertAPI())
        m_VAlert.LocalIP = LocalIP
        m_VAlert.AlertValues = Values.VAlert
        m_VAlert.StartManager(True)
        m_MQTT = New MQTTManager()
        UpdateMQTT(Values.MQTT)
        m_MQTT.StartManager(True)
        ' The alert handlers are added only after mail, V-Alert and MQTT exist, because SendAlerts
        ' uses all three, and before the test manager starts producing results.
        AddHandler m_State.TestResultSingleChanged, Sub(sender, e) SendAlerts(e)
        AddHandler m_State.TestResultMultiChanged, Sub(sender, e) e.ResultList.ForEach(AddressOf SendAlerts)
        AddHandler m_State.InitialTestsComplete, AddressOf HandleInitialTestsComplete

        m_Test = New TestManager(Values.Ctrl, m_UDP, m_State)
        m_Test.LocalIP = LocalIP
        m_Test.StartMonitor()

        m_Server = New MonitorServer(m_State)
        m_Files = New FileTransferServer(m_Server)
        ' Transfer files left by the last run; while consoles are attached a reserved file waits for its transfer.
        m_Server.CleanTempFiles()
        ' With no arguments StartClient restarts the client on its current settings.
        AddHandler m_Server.ActivateHeartRequested, Sub(sender, e) m_HB.StartClient()
        AddHandler m_Server.ActivateUDPRequested, Sub(sender, e) m_UDP.StartClient()
        AddHandler m_Server.ClearExtSuperRequested, AddressOf HandleClearExtSuperRequested
        AddHandler m_Server.TestEMailRequested, Sub(sender, e) m_Mail.SendTestMessage(e.MessageID, e.TestVals)
        AddHandler m_Server.TestEMailCanceled, Sub(sender, e) m_Mail.CancelTestMessage()
        AddHandler m_Mail.SendMailComplete, Sub(sender, e) m_Server.NotifyMailResult(e)
        AddHandler m_Mail.SendMailComplete, Sub(sender, e) LogFailedSend(e.Result, e.IsTestMessage, Enums.LogStyles.MailSend, e.ErrorMsg)
        AddHandler m_Server.TestVAlertRequested, Sub(sender, e) m_VAlert.SendTestMessage(e.MessageID, e.TestVals)
        AddHandler m_Server.TestVAlertCanceled, Sub(sender, e) m_VAlert.CancelTestMessage()
        AddHandler m_VAlert.SendAlertComplete, Sub(sender, e) m_Server.NotifyVAlertResult(e)
        AddHandler m_VAlert.SendAlertComplete, Sub(sender, e) LogFailedSend(e.SendResult, e.IsTestMessage, Enums.LogStyles.vAlertSend, e.ErrorMsg)
        AddHandler m_Server.TestMQTTRequested, Sub(sender, e) m_MQTT.SendTestMessage(New MQTTManager.BaseMQTTMsg(e.MessageID) With {.IsTestMessage = True,
            .Payload = MQTTPayload(e.TestVals, JSON.STATUS_TEST, "This is a test message from '" & My.Application.Info.Title & "' to verify MQTT settings.", {})}, e.TestVals)
        AddHandler m_Server.TestMQTTCanceled, Sub(sender, e) m_MQTT.CancelTestMessage(e.MessageID)
        AddHandler m_MQTT.SendMessageComplete, Sub(sender, e) m_Server.NotifyMQTTResult(e)
        AddHandler m_MQTT.SendMessageComplete, Sub(sender, e) LogFailedSend(e.SendResult, e.IsTestMessage, Enums.LogStyles.MQTTSend, e.ErrorMsg)
        AddHandler m_Server.TestSyslogRequested, Sub(sender, e) m_Syslog.SendAbsolute(Enums.LogLevels.Notice, Enums.LogStyles.None,
            "This is a test message from '" & My.Application.Info.Title & "' to verify syslog settings.", Now, SyslogManager.Facilities.NONE, "", "", e)
        ' Local consoles come over named pipes (Windows); the tcp hosts follow the remote settings.
        OpenHosts(m_LocalHosts, Uri.UriSchemeNetPipe, 0)

        ' Handlers are attached before ActivateRemote, so any remote settings event it raises
        ' reaches HandleRemoteSettingsChanged and the tcp hosts can open.
        AddHandler m_State.ServerSettingsChanged, AddressOf HandleServerSettingsChanged
        AddHandler m_State.HeartbeatSettingsChanged, Sub(sender, e) m_HB.StartClient(e)
        AddHandler m_State.NetworkAddressChanged, AddressOf HandleNetworkAddressChanged
        AddHandler m_State.RemoteSettingsChanged, AddressOf HandleRemoteSettingsChanged
        m_State.ActivateRemote()

        ' The first tick comes one period after start, once every manager exists.
        m_Pulse = New Timer(AddressOf HandlePulse, Nothing, PULSE_MS, PULSE_MS)
        Common.RaiseLog(Me, New LogEventArgs(Enums.LogLevels.Notice, Enums.LogStyles.Startup, "Service started (" & m_State.ToolVersion & ")"))
    End Sub

    ''' <summary>
    ''' The pulse stops first so no tick touches a stopped manager; syslog stops last so log events
    ''' raised during shutdown still reach it before the handler is removed.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Common.RaiseLog(Me, New LogEventArgs(Enums.LogLevels.Notice, Enums.LogStyles.Shutdown, "Service stopping"))
        m_Pulse.Dispose()
        m_Test.StopMonitor(True)
        m_Test.Dispose()
        m_HB.StopClient()
        m_HB.Dispose()
        m_Fire.StopManager(True)
        m_Fire.Dispose()
        m_Relay.StopManager()
        m_Relay.Dispose()
        m_UDP.StopClient()
        m_UDP.Dispose()
        m_Mail.StopMailManager()
        m_Mail.Dispose()
        m_VAlert.StopManager()
        m_VAlert.Dispose()
        m_MQTT.StopManager()
        m_MQTT.Dispose()
        m_State.StopTestResultsManager()
        m_State.Dispose()
        CloseHosts(m_RemoteHosts)
        CloseHosts(m_LocalHosts)
        m_Syslog.StopManager()
        m_Syslog.Dispose()
        RemoveHandler Common.LogEvent, AddressOf HandleLogEvent
    End Sub

    ''' <summary>
    ''' The app.config services hold the pipe and the tcp endpoints; each host keeps those of one
    ''' scheme. Mono's net.tcp can not share a port between listeners, so the file transfer host
    ''' listens FileTransferPortOffset ports above the monitor's (0 shares it on Windows).
    ''' </summary>
    Private Sub OpenHosts(ByVal Hosts As List(Of ServiceHost), ByVal Scheme As String, ByVal Port As Integer)
        Dim Offset As Integer = CInt(ConfigurationManager.AppSettings("FileTransferPortOffset"))
        ' Each object is hosted as a single service instance. Both hosts use the same base
        ' addresses, except for the file transfer tcp port.
        For Each Instance As Object In New Object() {m_Server, m_Files}
            ' Example: monitor port 8000 with offset 1 gives file transfer 8001; offset 0 keeps
            ' both on 8000.
            Dim TcpPort As Integer = If(Instance Is m_Files, Port + Offset, Port)
            ' For pipe hosts Port is 0; Math.Max gives the tcp base address port 1 so the Uri is
            ' still valid.
            Dim Host As New ServiceHost(Instance, New Uri("net.pipe://localhost/StatusMonitor/"), New Uri("net.tcp://localhost:" & Math.Max(TcpPort, 1) & "/StatusMonitor/"))
            ' ToList copies the endpoints so removing one does not break the enumeration.
            For Each Endpoint In Host.Description.Endpoints.ToList()
                If Endpoint.Address.Uri.Scheme <> Scheme Then Host.Description.Endpoints.Remove(Endpoint)
                If TypeOf Endpoint.Binding Is NetNamedPipeBinding Then Endpoint.Binding = PipeBinding(Instance Is m_Files)
            Next
            ' A host that fails to open is aborted and left out of the list, so an empty remote
            ' list later reports Failed.
            Try
                Host.Open()
                Hosts.Add(Host)
            Catch ex As Exception
                Host.Abort()
                Common.RaiseLog(Me, New LogEventArgs(Enums.LogLevels.Error, Enums.LogStyles.SvcError, "Unable to open " & Scheme & " host: " & ex.Message))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The console's MonitorPipeBinding or, streamed, FileTransferPipeBinding (006 App.config), made
    ''' here: Mono can not apply a netNamedPipeBinding configuration.
    ''' </summary>
    Private Shared Function PipeBinding(ByVal Streamed As Boolean) As NetNamedPipeBinding
        ' 100 MiB for streamed file transfers, 4 MiB otherwise.
        Dim Size As Integer = If(Streamed, 104857600, 4194304)
        Dim Binding As New NetNamedPipeBinding With {.MaxReceivedMessageSize = Size}
        ' The reader quotas are raised to the same size, so large strings or arrays are not
        ' refused below the message limit.
        Binding.ReaderQuotas.MaxStringContentLength = Size
        Binding.ReaderQuotas.MaxArrayLength = Size
        If Streamed Then
            Binding.TransferMode = TransferMode.Streamed
            ' Ten-minute timeouts leave room for long streamed transfers.
            Binding.SendTimeout = TimeSpan.FromMinutes(10)
            Binding.ReceiveTimeout = TimeSpan.FromMinutes(10)
        End If
        Return Binding
    End Function

    Private Sub CloseHosts(ByVal Hosts As List(Of ServiceHost))
        For Each Host In Hosts
            ' Close can throw on a faulted host; Abort then tears it down. Clearing the list lets
            ' Count = 0 mean no hosts open.
            Try
                Host.Close()
            Catch ex As Exception
                Host.Abort()
            End Try
        Next
        Hosts.Clear()
    End Sub

    Private Sub HandleRemoteSettingsChanged(ByVal sender As Object, ByVal e As RemoteEventArgs)
        ' A positive override wins; override 0 with default 8000 gives 8000.
        Dim Port As Integer = If(e.RemotePortOverride > 0, e.RemotePortOverride, e.RemotePortDefault)
        ' Holds concurrent settings events to one at a time, so hosts are not opened or closed
        ' twice.
        SyncLock m_RemoteHosts
            ' Example: hosts open on 8000 and the new port is 8001, so they close here and reopen
            ' below. Remote access being turned off also closes them.
            If m_RemoteHosts.Count > 0 AndAlso (Not e.AllowRemote OrElse Port <> m_RemotePort) Then
                ' Asks the server to drop remote consoles and waits for the signal, at most
                ' CLOSE_REMOTES_MS.
                Using Done As New ManualResetEvent(False)
                    m_Server.RaiseCloseAllRemotes(Done)
                    Done.WaitOne(CLOSE_REMOTES_MS)
                End Using
                CloseHosts(m_RemoteHosts)
            End If
            ' Opens only when none are open, so an unchanged port with hosts already open keeps
            ' them.
            If e.AllowRemote AndAlso m_RemoteHosts.Count = 0 Then OpenHosts(m_RemoteHosts, Uri.UriSchemeNetTcp, Port)
            m_RemotePort = Port
            ' Active when any tcp host is open, Failed when remote is allowed but none opened,
            ' None when remote is off.
            m_State.SetRemoteStateArgs(If(m_RemoteHosts.Count > 0, Enums.PortStates.Active, If(e.AllowRemote, Enums.PortStates.Failed, Enums.PortStates.None)), Port, 0)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pushes each section to its manager. Heartbeat settings arrive through their own
    ''' HeartbeatSettingsChanged handler.
    ''' </summary>
    Private Sub HandleServerSettingsChanged(ByVal sender As Object, ByVal e As ServerSettings)
        m_Test.ControlValues = e.Ctrl
        m_UDP.StartClient(e.Ctrl.UDPPort)
        m_Fire.StartManager(e.FirePanel)
        m_Relay.InitManager(e.Relay)
        m_Mail.MailValues = e.Mail
        m_VAlert.AlertValues = e.VAlert
        UpdateMQTT(e.MQTT)
        m_Syslog.LogValues = e.Syslog
    End Sub

    ''' <summary>
    ''' Every manager that binds or reports the local address gets the new one; UpdateMQTT rebuilds
    ''' the up and down payloads, whose JSON reporter holds the state manager's local IP.
    ''' </summary>
    Private Sub HandleNetworkAddressChanged(ByVal sender As Object, ByVal e As NetworkAddressArgs)
        m_Syslog.LocalIP = e.NewAddress
        m_Mail.LocalIP = e.NewAddress
        UpdateMQTT(m_MQTT.SettingValues)
        m_VAlert.LocalIP = e.NewAddress
        m_Test.LocalIP = e.NewAddress
        m_UDP.StartClient(e.NewAddress)
        m_HB.StartClient(e.NewAddress)
        m_Fire.StartManager(e.NewAddress)
        m_Relay.InitManager(e.NewAddress)
    End Sub

    Private Sub HandleUDPState(ByVal sender As Object, ByVal e As PortStateEventArgs)
        m_State.SetUDPState(e)
    End Sub

    Private Sub HandleHeartbeatState(ByVal sender As Object, ByVal e As PortStateEventArgs)
        m_State.SetHeartbeatState(e)
    End Sub

    ''' <summary>
    ''' The state manager's response goes back through the UDP manager, which is given the request
    ''' as well.
    ''' </summary>
    Private Sub HandleMonitorStatusRequested(ByVal sender As Object, ByVal e As UDPManager.RequestEventArgs)
        m_UDP.SendMonitorResponse(e, m_State.GetMonitorResponse())
    End Sub

    Private Sub HandleClearExtSuperRequested(ByVal sender As Object, ByVal e As ClearItemEventArgs)
        ' The test manager does the clear; its result is handed back to the server to notify
        ' consoles.
        m_Server.NotifyClearItemResult(m_Test.PerformExtSuperClear(e.RequestID, e.ItemID, e.ClearFlags))
    End Sub

    ''' <summary> A failed alert send, not a console's test, goes to the log file and syslog too (HandleLogEvent). </summary>
    Private Sub LogFailedSend(ByVal Sent As Boolean, ByVal IsTest As Boolean, ByVal Style As Enums.LogStyles, ByVal ErrorMsg As String)
        ' Logged only when the send failed and was not a test; test results reach the console
        ' through the server's Notify calls instead.
        If Not (Sent Or IsTest) Then Common.RaiseLog(Me, New LogEventArgs(Enums.LogLevels.Error, Style, ErrorMsg))
    End Sub

    Private Sub HandleLogEvent(ByVal sender As Object, ByVal e As LogEventArgs)
        ' Each log event goes to the log file and to syslog.
        m_Log.WriteMessage(HelperFuncs.BuildLogMessage(e.LogStyle, e.Content))
        m_Syslog.SendMessage(e.Severity, e.LogStyle, e.Content)
    End Sub

    Private Sub HandlePulse(ByVal state As Object)
        ' The timer runs this on a thread-pool thread, where an unhandled exception would end the
        ' process, so errors are only traced.
        Try
            Dim Raised As Boolean
            Dim Params As Trackers.TrackParams = Nothing
            ' ValidateState fills Params by reference; they go with the pulse to the server.
            m_State.ValidateState(False, m_UDP.GetPortStateEventArgs(), m_HB.GetPortStateEventArgs(), Raised, Params)
            m_Server.RaiseServerPulse(Params)
            m_Server.CheckClientConnections()
            ' Called on every tick; SendScheduledMail sends only at a configured mail minute.
            SendScheduledMail()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

End Class
