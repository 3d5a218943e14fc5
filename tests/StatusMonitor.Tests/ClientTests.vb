Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.Threading
Imports StatusMonitor.Client
Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Server
Imports StatusMonitor.StateManager
Imports Xunit

''' <summary>
''' The console's core as AppController joins it (ClientStateManager, ClientProxy, SessionInfo,
''' StartSession) against a MonitorServer hosted on loopback net.tcp at the address the client's
''' MonitorTcpEndpoint (test App.config) gets from SetRemoteEndpoint, as ConnectWindow sets it.
''' tests/run runs the classes one at a time: MonitorServer hands its access token to the Shared
''' FileTransferServer.AccessToken, so two servers in one process at once break each other's
''' file transfers.
''' </summary>
Public Class ClientTests : Implements IDisposable
    Private Const PASS As String = "secret1"
    Private ReadOnly m_Dir As String = NewDataDir()
    Private ReadOnly m_Svc As ServerStateManager = Manager(m_Dir)
    Private ReadOnly m_Host As ServiceHost
    Private ReadOnly m_Port As Integer
    ' Made on a pool thread: no synchronization context, so its work runs on the caller's thread.
    Private ReadOnly m_State As ClientStateManager = Task.Run(Function() New ClientStateManager).Result
    Private ReadOnly m_Proxy As ClientProxy

    Public Sub New()
        m_Svc.InitializeFromFiles()
        m_Svc.SetSecureSettings(New Settings.SecureSettings With {.AllowRemote = True, .Password = PASS}, False)
        m_Svc.AddTestItem(Device("Cam", "192.0.2.10"))
        m_Svc.AddTestItem(Device("Door", "192.0.2.11"))
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        m_Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        m_Host = New ServiceHost(New MonitorServer(m_Svc), New Uri("net.tcp://127.0.0.1:" & m_Port & "/StatusMonitor/Monitor"))
        m_Host.AddServiceEndpoint(GetType(Contracts.IMonitorService), New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = 4194304}, "")
        m_Host.Open()
        ClientHeaders.ClientID = "console-test"          ' Application.vb sets it at startup
        m_Proxy = New ClientProxy(m_State, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Proxy.Dispose()
        ' Close, not Abort: Mono's Abort stops the listener while it still reads Opened and gives its
        ' dispatcher loop one tick; the accept callback or the loop then throws on a pool or loop
        ' thread, which ends the process. Close returns as soon as the loop has ended.
        m_Host.Close(TimeSpan.FromSeconds(10))
        m_Svc.Dispose()
        Directory.Delete(m_Dir, True)
    End Sub

    Private Function Start(password As String) As ProxyResult(Of Contracts.ConnectParams)
        Dim si As New SessionInfo
        Assert.True(si.SetRemoteEndpoint("MonitorTcpEndpoint", "127.0.0.1", m_Port))
        Return m_Proxy.StartSession(si, password)
    End Function

    Private Shared Function Until(cond As Func(Of Boolean), ms As Integer) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until cond()
            If sw.ElapsedMilliseconds > ms Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private Function HashesMatch() As Boolean
        Dim mine = m_State.GetItemHashes(), theirs = m_Svc.GetItemHashes()
        Return mine.Count = theirs.Count AndAlso theirs.All(Function(p) mine.ContainsKey(p.Key) AndAlso mine(p.Key) = p.Value) AndAlso
            m_State.GetTrackParams().TestHash = m_Svc.GetTrackParams().TestHash AndAlso m_State.GetTrackParams().StateHash = m_Svc.GetTrackParams().StateHash
    End Function

    <Fact>
    Public Sub SessionSyncsItemsThenTakesServiceChangesByCallback()
        Dim synched As New ManualResetEventSlim, starts = 0
        AddHandler m_Proxy.ProxyEventRaised, Sub(s, e)
                                                 If e.EventType = ProxySupport.ProxyEvents.SynchStarted Then Interlocked.Increment(starts)
                                                 If e.EventType = ProxySupport.ProxyEvents.SynchComplete Then synched.Set()
                                             End Sub
        Assert.Equal(ProxySupport.ProxyCodes.Success, Start(PASS).Code)
        Assert.True(m_Proxy.SessionActive AndAlso m_Proxy.IsRemote)
        Assert.True(synched.Wait(10000))
        Assert.Equal(2, m_State.ItemCount)
        Assert.True(HashesMatch())
        Assert.Equal(m_Svc.GetTrackParams().SystemID, ClientHeaders.SystemID)

        ' A test result on the service reaches the console's item by callback: no second synch ran.
        Dim id = m_Svc.GetAllItems().First(Function(i) i.Title = "Door").ItemID
        Assert.True(m_Svc.FinalizeStandardResult(m_Svc.GetItem(id), "", True, New ResultParams With {.ItemID = id, .Result = TestResults.Failure}).Result)
        Assert.True(Until(Function() m_State.GetItem(id).Status = TestStates.Failure, 15000))
        Assert.Equal(1, starts)
        Assert.Equal(1, m_State.FailureCount)
        Assert.True(HashesMatch())
    End Sub

    <Fact>
    Public Sub WrongPasswordIsServiceDenied()
        Assert.Equal(ProxySupport.ProxyCodes.ServiceDenied, Start("wrong1").Code)
        Assert.False(m_Proxy.SessionActive)
        Assert.Equal(0, m_State.ItemCount)
    End Sub

    <Fact>
    Public Sub TrayComponentIsMadeWithItsMenuAndSilenceAlarmImage()
        ' As AppController.InitializeNotifyComponent makes it; Windows Forms runs under Xvfb (tests/run).
        Using tray As New NotifyIconWrapper
            tray.InitNotifyIcon(False, Nothing, Nothing, Nothing)
            Assert.Same(tray.MainContextMenuStrip, tray.MainNotifyIcon.ContextMenuStrip)
            Assert.Contains(tray.mnuSilenceAlarm, tray.MainContextMenuStrip.Items.Cast(Of Object))
            Assert.NotNull(tray.mnuSilenceAlarm.Image)
            Assert.Equal("Exit", tray.mnuExit.Text)
        End Using
    End Sub

    <Fact>
    Public Sub FilterNeverHidesARequiredState()
        Dim f As New TestItemFilter(New HashSet(Of TestStates) From {TestStates.Muted})
        Assert.False(f.HideState(TestStates.Muted))
        Assert.True(f.HideState(TestStates.Failure))
        Assert.False(f.IsVisible(New TestClient With {.Result = TestResults.Failure}))
        Assert.True(f.IsVisible(New TestClient With {.Result = TestResults.Success}))
        Assert.True(f.AnyHiddenStates())
    End Sub
End Class
