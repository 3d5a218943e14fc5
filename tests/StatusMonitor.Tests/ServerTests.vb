Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports StatusMonitor.Server
Imports StatusMonitor.StateManager
Imports StatusMonitor.Support
Imports Xunit
Imports C = StatusMonitor.Contracts
Imports E = StatusMonitor.Contracts.IMonitorEvents

''' <summary> The console's callback side; the tests need none of the events. </summary>
<CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class IgnoredEvents : Implements E
    ''' <summary>
    ''' One empty method can implement several callback operations through its Implements list, so
    ''' eight methods cover the contract. The CallbackBehavior lets callbacks arrive concurrently on
    ''' any thread, with no synchronization context.
    ''' </summary>
    Public Sub CloseAllRemotesRequested() Implements E.CloseAllRemotesRequested : End Sub
    Public Sub ServerStateEvent(o As C.ServerState) Implements E.ConfigFileOpened, E.MultiItemsChanged, E.NewSessionCreated, E.ServerStateChanged : End Sub
    Public Sub TestItemEvent(o As C.TestStateResult) Implements E.NotifyClearComplete, E.TestItemAdded, E.TestItemModified, E.TestItemRemoved, E.TestItemStateChanged : End Sub
    Public Sub MultiStateChanged(o As C.TestMultiResult) Implements E.MultiStateChanged : End Sub
    Public Sub SendMailComplete(o As C.SendMailResult) Implements E.SendMailComplete : End Sub
    Public Sub SendMQTTComplete(o As C.SendMQTTResult) Implements E.SendMQTTComplete : End Sub
    Public Sub SendVAlertComplete(o As C.SendVAlertResult) Implements E.SendVAlertComplete : End Sub
    Public Sub ServerPulse(o As C.TrackParams) Implements E.ServerPulse : End Sub
End Class

''' <summary>
''' MonitorServer and FileTransferServer hosted on loopback net.tcp over a state manager that allows
''' remote access, with a duplex console channel that sends the custom headers. Faults are checked on the
''' streamed channel only: Mono's duplex client can't parse a binary SOAP 1.2 fault ("Sender" code without
''' namespace) and the call times out.
''' </summary>
Public Class ServerTests : Implements IDisposable
    ''' <summary>
    ''' The password put into SecureSettings in the constructor; Connect succeeds only with it.
    ''' </summary>
    Private Const PASS As String = "secret1"
    Private ReadOnly m_Dir As String = NewDataDir()
    Private ReadOnly m_State As ServerStateManager = Manager(m_Dir)
    Private ReadOnly m_Hosts As New List(Of ServiceHost)
    Private ReadOnly m_Svc As C.IMonitorService
    Private ReadOnly m_FileAddr As String
    ''' <summary>
    ''' Set by a successful Connect and sent as headers on every later call. The test refreshes
    ''' m_SysID after a config load.
    ''' </summary>
    Private m_Token As String = "", m_SysID As String = ""

    Public Sub New()
        ' Remote access and the password are set before any host opens.
        m_State.InitializeFromFiles()
        m_State.SetSecureSettings(New StatusMonitor.Settings.SecureSettings With {.AllowRemote = True, .Password = PASS}, False)
        Dim server As New MonitorServer(m_State)
        Dim svcAddr = Host(server, GetType(C.IMonitorService), New NetTcpBinding(SecurityMode.None))
        ' FileTransferServer is built on the same MonitorServer and is hosted on the streamed
        ' binding.
        m_FileAddr = Host(New FileTransferServer(server), GetType(C.IFileTransferService), Streamed())
        ' A duplex channel whose callbacks go to IgnoredEvents; it is shared by every Svc call.
        m_Svc = New DuplexChannelFactory(Of C.IMonitorService)(New InstanceContext(New IgnoredEvents), New NetTcpBinding(SecurityMode.None), svcAddr).CreateChannel()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CType(m_Svc, ICommunicationObject).Abort()     ' Close hangs on Mono's duplex channels
        m_Hosts.ForEach(Sub(h) h.Close(TimeSpan.FromSeconds(10)))
        m_State.Dispose()
        Directory.Delete(m_Dir, True)
    End Sub

    Private Function Host(service As Object, contract As Type, binding As Binding) As String
        ' Binding port 0 lets the OS pick a free loopback port. The listener is stopped so
        ' ServiceHost can bind that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim addr = "net.tcp://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        l.Stop()
        Dim h As New ServiceHost(service, New Uri(addr))
        h.AddServiceEndpoint(contract, binding, "")
        h.Open()
        m_Hosts.Add(h)
        Return addr
    End Function

    Private Shared Function Streamed() As NetTcpBinding
        ' Uses 16 MiB limits (1 << 24) for messages, buffers, strings and arrays. Both host and
        ' client call this, so the two bindings match.
        Dim b As New NetTcpBinding(SecurityMode.None) With {.TransferMode = TransferMode.Streamed, .MaxReceivedMessageSize = 1 << 24, .MaxBufferSize = 1 << 24}
        b.ReaderQuotas.MaxStringContentLength = 1 << 24
        b.ReaderQuotas.MaxArrayLength = 1 << 24
        Return b
    End Function

    Private Sub AddHeaders(Optional withToken As Boolean = True)
        ' Works only inside an OperationContextScope on the channel, which Svc and Transfer open.
        Dim h = OperationContext.Current.OutgoingMessageHeaders
        h.Add(MessageHeader.CreateHeader(CustomHeaders.CLIENT_ID, CustomHeaders.NAME_SPACE, "console-1"))
        h.Add(MessageHeader.CreateHeader(CustomHeaders.SYSTEM_ID, CustomHeaders.NAME_SPACE, m_SysID))
        ' Leaving out the token lets a test check that the file service denies a call without it.
        If withToken Then h.Add(MessageHeader.CreateHeader(CustomHeaders.ACCESS_TOKEN, CustomHeaders.NAME_SPACE, m_Token))
    End Sub

    Private Function Svc(Of T)(f As Func(Of C.IMonitorService, T)) As T
        ' The scope makes the headers apply to this one call on the shared monitor channel.
        Using New OperationContextScope(CType(m_Svc, IContextChannel))
            AddHeaders()
            Return f(m_Svc)
        End Using
    End Function

    ''' <summary> One call per streamed channel (Mono); aborting a channel also ends its factory there. </summary>
    Private Function Transfer(Of T)(f As Func(Of C.IFileTransferService, T), Optional withToken As Boolean = True) As T
        ' A new factory and channel for each call. The Abort in Finally runs whether f returns or
        ' throws.
        Dim ch = New ChannelFactory(Of C.IFileTransferService)(Streamed(), m_FileAddr).CreateChannel()
        Try
            Using New OperationContextScope(CType(ch, IContextChannel))
                AddHeaders(withToken)
                Return f(ch)
            End Using
        Finally
            CType(ch, ICommunicationObject).Abort()
        End Try
    End Function

    Private Function Connect(version As Integer, pass As String) As C.ConnectParams
        Dim r = Svc(Function(s) s.Connect(version, 8, pass))
        ' On success the token and system ID are kept for the headers of later calls. On failure
        ' the earlier values stay.
        If r.ResultCode = C.ConnectParams.ResultCodes.Success Then m_Token = r.AccessToken : m_SysID = r.ServiceState.SystemID
        Return r
    End Function

    ''' <summary>
    ''' FileValidation hashes from a path, so the bytes go through sum.bin in the data directory,
    ''' which each call overwrites.
    ''' </summary>
    Private Function MD5(data As Byte()) As String
        Dim f = Path.Combine(m_Dir, "sum.bin")
        File.WriteAllBytes(f, data)
        Return FileValidation.GetMD5HashFromFile(f)
    End Function

    Private Function Upload(data As Byte(), Optional sum As String = Nothing) As String
        ' RequestFileUpload supplies the name. UploadSucceeded decides whether that name or
        ' Nothing is returned, and passing sum sends a checksum other than the data's MD5.
        Dim name = Svc(Function(s) s.RequestFileUpload()).FileName
        Dim req As New C.UploadRequest With {.FileName = name, .CheckSum = If(sum, MD5(data)), .DataStream = New MemoryStream(data)}
        Return If(Transfer(Function(t) t.UploadFile(req).UploadSucceeded), name, Nothing)
    End Function

    <Fact>
    Public Sub ConnectChecksContractVersionAndPassword()
        ' Contract version 7 gives InvalidContractVersion. A wrong password gives an empty token,
        ' and the right one returns the state manager's current access token.
        Assert.Equal(C.ConnectParams.ResultCodes.InvalidContractVersion, Connect(7, PASS).ResultCode)
        Dim bad = Connect(8, "wrong1")
        Assert.Equal(C.ConnectParams.ResultCodes.InvalidPassword, bad.ResultCode)
        Assert.Equal("", bad.AccessToken)
        Dim ok = Connect(8, PASS)
        Assert.Equal(C.ConnectParams.ResultCodes.Success, ok.ResultCode)
        Assert.Equal(m_State.GetAccessInfo().AccessToken, ok.AccessToken)
        ' A call made with the saved headers after Connect gets an answer.
        Assert.NotNull(Svc(Function(s) s.GetTrackParams()))
    End Sub

    <Fact>
    Public Sub ItemAddEditRemoveReadBackThroughSyncCalls()
        Connect(8, PASS)
        Dim added = Svc(Function(s) s.AddTestItem(New C.TestItem With {.Title = "Cam", .PrimaryIP = "192.0.2.10", .DevType = 1, .TestMethod = 1, .ItemType = 1}))
        Assert.True(added.Result)
        Dim id = added.Item.ItemID, ids = New List(Of String) From {id}
        Assert.Equal(1, Svc(Function(s) s.GetTrackParams()).TotalItems)
        ' The hash is read before the edit so the test can show that a title change alters it.
        Dim hash = Svc(Function(s) s.GetItemHashes())(id)
        Dim item = Assert.Single(Svc(Function(s) s.GetItemsByID(ids)))
        Assert.Equal("Cam", item.Title)

        item.Title = "Cam 2"
        Assert.True(Svc(Function(s) s.EditTestItem(item)).Result)
        Assert.NotEqual(hash, Svc(Function(s) s.GetItemHashes())(id))
        Assert.Equal("Cam 2", Svc(Function(s) s.GetItemsByID(ids)).Single().Title)

        Assert.True(Svc(Function(s) s.RemoveTestItem(id)).Result)
        Assert.Empty(Svc(Function(s) s.GetItemHashes()))
        Assert.Equal(0, Svc(Function(s) s.GetTrackParams()).TotalItems)
    End Sub

    <Fact>
    Public Sub ConfigDownloadAndUploadsThroughFileTransfer()
        Assert.True(m_State.AddTestItem(Device("Cam", "192.0.2.10")).Result)
        Connect(8, PASS)
        Dim name = Svc(Function(s) s.RequestConfigDownload()).FileName
        Dim req As New C.DownloadRequest With {.FileName = name}
        ' Without the access token header, the download faults with ServiceDeniedException. This
        ' is the fault checked, on the streamed channel.
        Assert.Throws(Of FaultException(Of C.ServiceDeniedException))(Function() Transfer(Function(t) t.DownloadFile(req), withToken:=False))
        Dim sum As String = Nothing
        Dim data = Transfer(Function(t)
                                ' The stream is copied inside f because Transfer aborts the
                                ' channel once f returns.
                                Dim r = t.DownloadFile(req), ms As New MemoryStream()
                                r.DataStream.CopyTo(ms)
                                sum = r.CheckSum
                                Return ms.ToArray()
                            End Function)
        ' The server's checksum must equal the MD5 of the bytes received.
        Assert.Equal(MD5(data), sum)

        ' A second item is added after the download, so loading the saved config must bring the
        ' list back to Cam alone.
        Assert.True(m_State.AddTestItem(Device("Other", "192.0.2.11")).Result)
        Dim cfg = Upload(data)
        Assert.NotNull(cfg)
        Assert.True(Svc(Function(s) s.OpenConfigFile(cfg, "saved.ini")).Result)
        Assert.Equal("Cam", Assert.Single(m_State.GetAllItems()).Title)

        m_SysID = Svc(Function(s) s.GetTrackParams()).SystemID        ' a loaded config is a new system
        Dim csv = Text.Encoding.ASCII.GetBytes("ipaddress,typeid,boxname" & vbCrLf & "192.0.2.20,1,Door" & vbCrLf)
        ' A checksum that doesn't match makes UploadSucceeded false, so Upload returns Nothing.
        Assert.Null(Upload(csv, "bad checksum"))
        Dim imp = Upload(csv)
        ' The CSV has a header line and one device row, so one item is added beside Cam.
        Assert.Equal(1, Svc(Function(s) s.OpenImportFile(imp)).ItemsAdded)
        Assert.Equal(2, m_State.GetAllItems().Count)
    End Sub
End Class
