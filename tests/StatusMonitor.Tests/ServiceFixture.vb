Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports StatusMonitor.Settings
Imports StatusMonitor.StateManager
Imports StatusMonitor.Support
Imports Xunit
Imports C = StatusMonitor.Contracts
Imports E = StatusMonitor.Contracts.IMonitorEvents

''' <summary>
''' The real service (007 MonitorService) started in-process, with a console connected over net.tcp.
'''   Using svc As New ServiceFixture(Sub(s) s.Heartbeat.EnableHB = True, Sub(m) m.AddTestItem(...))
'''       Dim id = svc.Call(Function(c) c.AddTestItem(item)).Item.ItemID   ' IMonitorService call with the console's headers
'''       svc.WaitFor(Function() svc.Events.Result(id) = 2, 20, "item good")   ' polls; fails the test with the text
'''       svc.Stop()          ' OnStop (Dispose stops too, then drops the client and deletes the folders)
'''       svc.Restart()       ' OnStop, then a new start on the same DataPath; the console connects again
'''   End Using
''' - The service runs in an AppDomain of its own (ApplicationBase: the built service's bin folder; configuration: a copy
'''   of its StatusMonitorService.exe.config with DataPath set to a temporary folder), so its app.config is in force. The
'''   domain is made once and kept (Mono crashes on a domain made after an unloaded one, and at exit with two; it
'''   reads the configuration once), so every fixture gets the same DataPath, emptied, and a new MonitorService. With
'''   ownProcess it is started as README starts it, by mono-service in the DataPath's parent folder, and stopped by kill.
''' - Before the start a ServerStateManager with the config's CryptoPhrase seeds DataPath: remote access allowed with
'''   Password on RemotePort (free; the file transfer host takes RemotePort + 1), free UDP ports for Ctrl.UDPPort and
'''   Heartbeat.ControlPort, the shortest timings the validation allows (test delay, timeouts 1 s, fails before
'''   notify 1, heartbeat and fire panel intervals 5 s); then the caller's settings edit and seed run.
''' - Console (TcpConsole, client ID "test-console") makes the calls; a test can attach another with its own ID.
''' - Events (ServiceEvents) keeps every callback payload (Received), the last result per item ID and the last ServerState.
''' - Tests that use it go in &lt;Collection("Service")&gt;, so two services never run at once.
''' </summary>
Public Class ServiceFixture : Implements IDisposable
    Public Const Password As String = "secret1"
    Private Shared ReadOnly s_Root As String = Path.Combine(Path.GetTempPath(), "smtest_service_" & Process.GetCurrentProcess().Id)
    Public ReadOnly DataPath As String = Path.Combine(s_Root, "Data")
    Public ReadOnly RemotePort As Integer = FreePort()
    Public ReadOnly Console As New TcpConsole(RemotePort, "test-console")
    Public ReadOnly Events As ServiceEvents = Console.Events
    Private Shared s_Domain As AppDomain
    Private m_Starter As ServiceStarter
    Private ReadOnly m_Bin As String = RepoPath("007_StatusMonitorService/src/bin"), m_ConfigFile As String = Path.Combine(s_Root, "service.config")
    ''' <summary> ownProcess: the service started as README starts it (mono-service), in a process of its own. </summary>
    Private m_Process As Process
    Private ReadOnly m_OwnProcess As Boolean
    Private m_Stopped As Boolean

    Public Sub New(Optional settings As Action(Of ServerSettings) = Nothing, Optional seed As Action(Of ServerStateManager) = Nothing, Optional ownProcess As Boolean = False)
        Dim config = XDocument.Load(Path.Combine(m_Bin, "StatusMonitorService.exe.config"))
        Dim app = config.Root.Element("appSettings").Elements("add").ToDictionary(Function(a) a.@key, Function(a) a)
        app("DataPath").@value = DataPath
        If Directory.Exists(DataPath) Then Directory.Delete(DataPath, True)
        Directory.CreateDirectory(DataPath)
        config.Save(m_ConfigFile)
        Using m As New ServerStateManager With {.DataPath = DataPath, .CryptoPhrase = app("CryptoPhrase").@value, .ToolVersion = "1.0"}
            m.InitializeFromFiles()
            m.SetSecureSettings(New SecureSettings With {.AllowRemote = True, .Password = Password, .RemotePortOverride = RemotePort}, False)
            Dim s = m.GetServerSettings()
            s.Ctrl.UDPPort = FreePort() : s.Ctrl.TestDelay = 1 : s.Ctrl.DeviceTimeout = 1 : s.Ctrl.FailsBeforeNotify = 1
            s.Heartbeat.ControlPort = FreePort() : s.Heartbeat.SendInterval = 5 : s.Heartbeat.FailThreshold = 2
            s.FirePanel.SendInterval = 5 : s.FirePanel.DeviceTimeout = 1
            If settings IsNot Nothing Then settings(s)
            Assert.True(m.SetServerSettings(s).Result, "seed settings")
            If seed IsNot Nothing Then seed(m)
        End Using
        m_OwnProcess = ownProcess
        Try
            Start()
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Private Sub Start()
        If m_OwnProcess Then     ' its app.config DataPath "Data" is in the working folder
            m_Process = Process.Start(New ProcessStartInfo("mono-service", $"--no-daemon -l:{s_Root}/service.lock -d:{s_Root} {m_Bin}/StatusMonitorService.exe") With {.UseShellExecute = False})
        Else
            If s_Domain Is Nothing Then s_Domain = AppDomain.CreateDomain("service", Nothing, New AppDomainSetup With {.ApplicationBase = m_Bin, .ConfigurationFile = m_ConfigFile})
            m_Starter = CType(s_Domain.CreateInstanceFromAndUnwrap(GetType(ServiceStarter).Assembly.Location, GetType(ServiceStarter).FullName), ServiceStarter)
            m_Starter.Start()
        End If
        If Not Poll(AddressOf Console.TryConnect, 20) Then Assert.True(False, "console did not connect over net.tcp: " & Console.LastError & " log: " & Log())
    End Sub

    ''' <summary> Stops the service and starts it again on its DataPath as it stands; the console connects again. </summary>
    Public Sub Restart()
        [Stop]()
        m_Stopped = False
        Start()
    End Sub

    ''' <summary> A folder of this checkout; "bin" ends up in the build's configuration folder (Release/net48). </summary>
    Public Shared Function RepoPath(relative As String) As String
        Dim here = Path.GetDirectoryName(GetType(ServiceFixture).Assembly.Location)     ' tests/StatusMonitor.Tests/bin/<cfg>/net48
        Dim p = Path.GetFullPath(Path.Combine(here, "../../../../..", relative))
        Return If(relative.EndsWith("/bin"), Path.Combine(p, Path.GetFileName(Path.GetDirectoryName(here)), "net48"), p)
    End Function

    Public Shared Function FreePort() As Integer
        Do
            Dim l As New TcpListener(IPAddress.Any, 0)
            l.Start()
            Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            Try
                Using a As New UdpClient(p), b As New UdpClient(p + 1)
                End Using
                Dim l2 As New TcpListener(IPAddress.Any, p + 1)
                l2.Start() : l2.Stop()
                Return p
            Catch ex As SocketException
            End Try
        Loop
    End Function

    ''' <summary> The service's log files (DataPath/LogFiles) as one text. </summary>
    Public Function Log() As String
        Return String.Join("", Directory.GetFiles(DataPath, "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function

    ''' <summary> Calls the service as the fixture's console. </summary>
    Public Function [Call](Of T)(f As Func(Of C.IMonitorService, T)) As T
        Return Console.Call(f)
    End Function

    ''' <summary> Polls every 100 ms (a NullReferenceException counts as not yet); False when the time ran out. </summary>
    Public Shared Function Poll(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until = DateTime.UtcNow.AddSeconds(seconds)
        Do
            Try
                If condition() Then Return True
            Catch ex As NullReferenceException
            End Try
            If DateTime.UtcNow > until Then Return False
            Threading.Thread.Sleep(100)
        Loop
    End Function

    ''' <summary> Polls, then fails the test with what and the callbacks seen. </summary>
    Public Sub WaitFor(condition As Func(Of Boolean), seconds As Integer, what As String)
        If Not Poll(condition, seconds) Then Assert.True(False, "timed out (" & seconds & " s) waiting for: " & what & "; seen: " & Events.ToString())
    End Sub

    Public Sub [Stop]()
        If m_Stopped Then Return
        m_Stopped = True
        If m_Process Is Nothing Then
            m_Starter.Stop()
        Else
            Process.Start("kill", CStr(m_Process.Id)).WaitForExit()     ' mono-service runs OnStop
            Assert.True(m_Process.WaitForExit(20000), "service process ended")
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            [Stop]()
        Finally
            Console.Dispose()
            Try
                Directory.Delete(s_Root, True)
            Catch ex As IOException
            End Try
        End Try
    End Sub
End Class

''' <summary> A console attached to the service over net.tcp under its own client ID; its callbacks go to Events. </summary>
Public Class TcpConsole : Implements IDisposable
    Public ReadOnly Events As New ServiceEvents
    ''' <summary> The console's session: its access token and the service's system ID. </summary>
    Public Token As String = "", SystemID As String = "", LastError As String = ""
    Private ReadOnly m_Address As String, m_ClientID As String
    Private m_Svc As C.IMonitorService

    Public Sub New(port As Integer, clientID As String)
        m_Address = "net.tcp://127.0.0.1:" & port & "/StatusMonitor/Monitor" : m_ClientID = clientID
    End Sub

    ''' <summary> Connects with the fixture's password, on a new channel after a failure. </summary>
    Public Function TryConnect() As Boolean
        Try
            If m_Svc Is Nothing Then m_Svc = New DuplexChannelFactory(Of C.IMonitorService)(New InstanceContext(Events), New NetTcpBinding(SecurityMode.None) With {.SendTimeout = TimeSpan.FromSeconds(5)}, m_Address).CreateChannel()
            Dim r = [Call](Function(s) s.Connect(8, 8, ServiceFixture.Password))
            Token = r.AccessToken : SystemID = r.ServiceState.SystemID
            Return r.ResultCode = C.ConnectParams.ResultCodes.Success
        Catch ex As Exception
            LastError = ex.Message
            Dispose()
            m_Svc = Nothing
            Threading.Thread.Sleep(200)
            Return False
        End Try
    End Function

    ''' <summary> Calls the service with the console's headers (client ID, system ID, access token). </summary>
    Public Function [Call](Of T)(f As Func(Of C.IMonitorService, T)) As T
        Using New OperationContextScope(CType(m_Svc, IContextChannel))
            Dim h = OperationContext.Current.OutgoingMessageHeaders
            h.Add(MessageHeader.CreateHeader(CustomHeaders.CLIENT_ID, CustomHeaders.NAME_SPACE, m_ClientID))
            h.Add(MessageHeader.CreateHeader(CustomHeaders.SYSTEM_ID, CustomHeaders.NAME_SPACE, SystemID))
            h.Add(MessageHeader.CreateHeader(CustomHeaders.ACCESS_TOKEN, CustomHeaders.NAME_SPACE, Token))
            Return f(m_Svc)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Svc IsNot Nothing Then CType(m_Svc, ICommunicationObject).Abort()     ' Close hangs on Mono's duplex channels
    End Sub
End Class

''' <summary> Lives in the service's AppDomain: creates MonitorService and runs its protected OnStart / OnStop. </summary>
Public Class ServiceStarter : Inherits MarshalByRefObject
    Private m_Service As Object

    Public Sub Start()
        m_Service = Activator.CreateInstance("StatusMonitorService", "StatusMonitor.Service.MonitorService").Unwrap()
        Run("OnStart", New Object() {New String() {}})
    End Sub

    Public Sub [Stop]()
        Run("OnStop", Nothing)
    End Sub

    Private Sub Run(name As String, args As Object())
        Try
            m_Service.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(m_Service, args)
        Catch ex As TargetInvocationException
            Throw New Exception(name & ": " & ex.InnerException.ToString())
        End Try
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary> The console's callback side: keeps every payload, the last result of each item and the last server state. </summary>
<CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class ServiceEvents : Implements E
    ''' <summary> Every payload; NewSessionCreated and NotifyClearComplete come as (name, payload). </summary>
    Public ReadOnly Received As New ConcurrentQueue(Of Object)
    Public ReadOnly Results As New ConcurrentDictionary(Of String, C.ResultParams)
    Public Property State As C.ServerState

    ''' <summary> The last result reported for the item (-1: none yet). </summary>
    Public Function Result(id As String) As Integer
        Dim r As C.ResultParams = Nothing
        Return If(Results.TryGetValue(id, r), r.Result, -1)
    End Function

    Public Overrides Function ToString() As String
        Return String.Join(", ", Results.Values.Select(Function(r) r.ItemID & "=" & r.Result)) & " state " & If(State Is Nothing, "-", $"normal {State.NormalCount} failure {State.FailureCount} alarm {State.AlarmCount} relay {State.RelayState}") &
            " (" & String.Join(" ", Received.Select(Function(o) o.GetType().Name).Distinct()) & ")"
    End Function

    Private Sub Add(o As Object, state As C.ServerState, ParamArray items As C.ResultParams())
        Received.Enqueue(o)
        If state IsNot Nothing Then Me.State = state
        For Each x In items
            Results(x.ItemID) = x
        Next
    End Sub

    Public Sub CloseAllRemotesRequested() Implements E.CloseAllRemotesRequested
        Add(NameOf(E.CloseAllRemotesRequested), Nothing)
    End Sub
    Public Sub ServerStateEvent(o As C.ServerState) Implements E.ConfigFileOpened, E.MultiItemsChanged, E.ServerStateChanged
        Add(o, o)
    End Sub
    Public Sub NewSessionCreated(o As C.ServerState) Implements E.NewSessionCreated
        Add(Tuple.Create(NameOf(E.NewSessionCreated), o), o)
    End Sub
    Public Sub TestItemEvent(o As C.TestStateResult) Implements E.TestItemAdded, E.TestItemModified, E.TestItemStateChanged
        Add(o, o.State, New C.ResultParams With {.ItemID = o.Item.ItemID, .Result = o.Item.Result, .FirePanelParams = o.Item.FirePanelParams, .ExtSuperParams = o.Item.ExtSuperParams})
    End Sub
    Public Sub TestItemRemoved(o As C.TestStateResult) Implements E.TestItemRemoved
        Add(o, o.State)
    End Sub
    Public Sub NotifyClearComplete(o As C.TestStateResult) Implements E.NotifyClearComplete
        Add(Tuple.Create(NameOf(E.NotifyClearComplete), o), o.State)
    End Sub
    Public Sub MultiStateChanged(o As C.TestMultiResult) Implements E.MultiStateChanged
        Add(o, o.State, o.Items.ToArray())
    End Sub
    Public Sub SendMailComplete(o As C.SendMailResult) Implements E.SendMailComplete
        Add(o, Nothing)
    End Sub
    Public Sub SendMQTTComplete(o As C.SendMQTTResult) Implements E.SendMQTTComplete
        Add(o, Nothing)
    End Sub
    Public Sub SendVAlertComplete(o As C.SendVAlertResult) Implements E.SendVAlertComplete
        Add(o, Nothing)
    End Sub
    Public Sub ServerPulse(o As C.TrackParams) Implements E.ServerPulse
        Add(o, Nothing)
    End Sub
End Class
