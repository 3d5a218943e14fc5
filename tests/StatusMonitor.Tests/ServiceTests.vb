Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Net.Sockets
Imports System.ServiceModel
Imports StatusMonitor.Support
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Enums
Imports Xunit
Imports C = StatusMonitor.Contracts
Imports E = StatusMonitor.Contracts.IMonitorEvents

''' <summary>
''' Issues 6 and 18: the service start, the UDP status query, session operations and the network interface, through the real MonitorService and a console over net.tcp. Test hosts come from
''' tests/testhosts (run as root by tests/run): 10.213.0.2 answers ping, nothing answers at 10.213.0.9.
''' </summary>
<Collection("Service")>
Public Class ServiceTests
    ''' <summary>
    ''' Builds the contract form of an item for calls over net.tcp, with the same title, address,
    ''' DevType 1, method and Standard type that StateRig.Device gives the state manager's
    ''' TestServer; Port stays 0 unless given.
    ''' </summary>
    Friend Shared Function Item(title As String, ip As String, method As TestMethods, Optional port As Integer = 0) As C.TestItem
        Return New C.TestItem With {.Title = title, .PrimaryIP = ip, .DevType = 1, .TestMethod = method, .ItemType = TestTypes.Standard, .Port = port}
    End Function

    <Fact>
    Public Sub ConsoleSeesItemStatesAndStopClosesEveryHost()
        Using svc As New ServiceFixture()
            ' The two addresses are the test host that answers ping and the one where nothing
            ' answers, so each item should end with a different result.
            Dim up = svc.Call(Function(s) s.AddTestItem(Item("Up", "10.213.0.2", TestMethods.Ping)))
            Dim down = svc.Call(Function(s) s.AddTestItem(Item("Down", "10.213.0.9", TestMethods.Ping)))
            Assert.True(up.Result And down.Result, "items added")
            ' Results are filled only from callbacks, and ServiceEvents.Result gives -1 until one
            ' arrives, so this waits up to 20 s for a test cycle to report both items.
            svc.WaitFor(Function() svc.Events.Result(up.Item.ItemID) = TestResults.Success AndAlso svc.Events.Result(down.Item.ItemID) = TestResults.Failure, 20,
                        "ping results: answering host good, silent host failed")
            ' State stays Nothing until a callback brings a ServerState; Poll treats the
            ' NullReferenceException from State.NormalCount as not yet.
            svc.WaitFor(Function() svc.Events.State.NormalCount = 1 AndAlso svc.Events.State.FailureCount = 1, 5, "server state counts one normal, one failed")

            ' After OnStop both RemotePort and RemotePort + 1, the file transfer host, must refuse
            ' a connection, so a host left listening fails the test.
            svc.Stop()
            For Each port In {svc.RemotePort, svc.RemotePort + 1}
                ' Call lets the constructor, which connects at once, and Close stand as one
                ' statement; a refused connect throws from the constructor.
                Dim ex = Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", port).Close())
                Assert.Equal(SocketError.ConnectionRefused, ex.SocketErrorCode)
            Next
            ' The count is taken, then checked again 1.5 s later, so any pulse or other callback
            ' after the stop changes it and fails the assert.
            Dim n = svc.Events.Received.Count
            Threading.Thread.Sleep(1500)
            Assert.Equal(n, svc.Events.Received.Count)      ' no pulse, no callback
            Assert.Contains("Service started", svc.Log())
            Assert.Contains("Service stopping", svc.Log())
        End Using
    End Sub

    ''' <summary>
    ''' A local console's save config and CSV import over the service's pipe endpoint, with the console's headers
    ''' (ClientMsgBehavior) and its FileTransferPipeBinding (006 App.config) made in code: Mono's client can't apply a
    ''' netNamedPipeBinding configuration either, so FileTransferProxy can't run here (README). The service runs in a
    ''' process of its own: a closed pipe host under Mono goes on listening, and holds the pipe names in its process.
    ''' </summary>
    <Fact>
    Public Sub LocalConsoleSavesConfigAndImportsOverThePipe()
        Using svc As New ServiceFixture(seed:=Sub(m) m.AddTestItem(Device("Cam", "10.213.0.2")), ownProcess:=True)
            ' The pipe channel gets no headers from TcpConsole, so the session the fixture's
            ' console got at connect is copied into ClientHeaders for ClientMsgBehavior to send.
            ClientHeaders.AccessToken = svc.Console.Token : ClientHeaders.SystemID = svc.Console.SystemID
            Dim saved = Path.Combine(svc.DataPath, "saved.ini"), csv = Path.Combine(svc.DataPath, "import.csv")
            ' A download takes two steps: net.tcp hands out a file name, then the pipe streams
            ' that file.
            Dim request As New C.DownloadRequest With {.FileName = svc.Call(Function(s) s.RequestConfigDownload()).FileName}
            Dim sum = Pipe(Function(t)
                               Dim r = t.DownloadFile(request)
                               Using f = File.Create(saved)
                                   r.DataStream.CopyTo(f)
                               End Using
                               Return r.CheckSum
                           End Function)
            ' The checksum sent with the stream must equal the MD5 of the bytes written to
            ' saved.ini.
            Assert.Equal(sum, FileValidation.GetMD5HashFromFile(saved))
            Assert.Contains("10.213.0.2", File.ReadAllText(saved))

            ' Over the pipe binding's 64 KB default: one new device, the rest repeats of it.
            File.WriteAllText(csv, "ipaddress,typeid,boxname" & vbCrLf & String.Concat(Enumerable.Repeat("10.213.0.9,1,Door" & vbCrLf, 5000)))
            Dim name = svc.Call(Function(s) s.RequestFileUpload()).FileName
            Using data = File.OpenRead(csv)
                Assert.True(Pipe(Function(t) t.UploadFile(New C.UploadRequest With {.FileName = name, .CheckSum = FileValidation.GetMD5HashFromFile(csv), .DataStream = data})).UploadSucceeded)
            End Using
            ' Although 5000 rows name that one device, exactly one item is added, so the repeats
            ' are not added again.
            Assert.Equal(1, svc.Call(Function(s) s.OpenImportFile(name)).ItemsAdded)
        End Using
    End Sub

    <Fact>
    Public Sub UdpStatusQueryIsAnsweredWithTheItemCounts()
        Dim udpPort As Integer
        ' The settings edit runs inside the fixture's constructor and copies the free UDP port the
        ' fixture chose for Ctrl.UDPPort; query binds port 0, so the system picks its reply port.
        Using svc As New ServiceFixture(Sub(s) udpPort = s.Ctrl.UDPPort),
              query As New UdpClient(0)
            svc.Call(Function(s) s.AddTestItem(Item("Up", "10.213.0.2", TestMethods.Ping)))
            svc.Call(Function(s) s.AddTestItem(Item("Down", "10.213.0.9", TestMethods.Ping)))
            ' The query is sent only after the counts settle, so the answer holds fixed numbers.
            svc.WaitFor(Function() svc.Events.State.NormalCount = 1 AndAlso svc.Events.State.FailureCount = 1, 20, "one item normal, one failed")
            Dim ip = svc.Events.State.NetInfo.IPAddr

            ' UDPManager's form: a 64-byte header "type,version,call ID,hops,channel", then the data: the port to answer.
            Dim packet = Encoding.ASCII.GetBytes("15000,0,77,128,0".PadRight(64, ChrW(0)) & CType(query.Client.LocalEndPoint, IPEndPoint).Port & ChrW(0))
            query.Send(packet, packet.Length, If(ip = "0.0.0.0", "127.0.0.1", ip), udpPort)
            ' Without this timeout a lost answer would block Receive for good; with it Receive
            ' throws after 5 s and the test fails.
            query.Client.ReceiveTimeout = 5000
            Dim answer = query.Receive(Nothing)
            ' The answer's header must carry the query's call ID 77 and the type 15001.
            Assert.StartsWith("15001,0,77,", Encoding.ASCII.GetString(answer, 0, 64))
            ' main state, paused, total, unknown, normal, warning, failure, disabled, version, alarms, fire tests
            Dim values = Encoding.ASCII.GetString(answer, 64, answer.Length - 64).TrimEnd(ChrW(0)).Split(","c)
            ' After the first value is skipped, the seven fields are paused 0, total 2, unknown 0,
            ' normal 1, warning 0, failure 1 and disabled 0, matching one item up and one down.
            Assert.Equal({"0", "2", "0", "1", "0", "1", "0"}, values.Skip(1).Take(7))
        End Using
    End Sub

    <Fact>
    Public Sub SessionOperationsReachTheConsoles()
        Using svc As New ServiceFixture(seed:=Sub(m) m.AddTestItem(Device("Cam", "10.213.0.2"))),
              other As New TcpConsole(svc.RemotePort, "other-console")
            ' Poll retries TryConnect, which opens a new channel after each failure, for up to 10
            ' s.
            Assert.True(ServiceFixture.Poll(AddressOf other.TryConnect, 10), "a second console connects: " & other.LastError)
            Dim paused = svc.Call(Function(s) s.SetPausedState(True))
            Assert.True(paused.Result AndAlso paused.State.Paused, "paused")
            ' Pause and resume are checked only through the other console's callbacks, so each
            ' change must be sent to every connected console, not just to the caller.
            svc.WaitFor(Function() other.Events.State.Paused, 5, "the other console sees the pause")
            Assert.False(svc.Call(Function(s) s.SetPausedState(False)).State.Paused, "resumed")
            svc.WaitFor(Function() Not other.Events.State.Paused, 5, "the other console sees the pause end")

            Assert.True(svc.Call(Function(s) s.CloseAllRemotes()))
            ' CloseAllRemotesRequested is recorded as its name string, so Contains compares
            ' strings in both consoles' queues.
            svc.WaitFor(Function() svc.Events.Received.Contains(NameOf(E.CloseAllRemotesRequested)) AndAlso other.Events.Received.Contains(NameOf(E.CloseAllRemotesRequested)), 5, "CloseAllRemotesRequested at both consoles")

            Dim session = svc.Call(Function(s) s.CreateNewSession())
            ' A new session starts empty even though an item was seeded.
            Assert.True(session.Result AndAlso session.State.TotalItems = 0, "a new session without the items")
            ' NewSessionCreated is queued as a (name, state) tuple, which is why OfType picks out
            ' tuples here.
            svc.WaitFor(Function() other.Events.Received.OfType(Of Tuple(Of String, C.ServerState)).Any(Function(t) t.Item1 = NameOf(E.NewSessionCreated)), 5, "NewSessionCreated at the other console")
            ' The stored SystemID is the one from connect; a pulse carrying a different one shows
            ' that the new session got a new system ID.
            svc.WaitFor(Function() svc.Events.Received.OfType(Of C.TrackParams).Any(Function(p) p.SystemID <> svc.Console.SystemID), 5, "a new system ID in the pulse")
        End Using
    End Sub

    <Fact>
    Public Sub ChosenNetInterfaceIsReadBackAfterARestart()
        Using svc As New ServiceFixture()
            Dim listed = svc.Call(Function(s) s.GetNetInterfaces())
            Dim machine = NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso n.NetworkInterfaceType <> NetworkInterfaceType.Tunnel)
            ' The interface IDs are sorted before the compare, so only the sets must match, with
            ' loopback and tunnel interfaces left out of the machine's list.
            Assert.Equal(machine.Select(Function(n) n.Id).OrderBy(Function(id) id), listed.Select(Function(n) n.ID).OrderBy(Function(id) id))
            ' On a fresh DataPath no interface is marked active yet.
            Assert.DoesNotContain(listed, Function(n) n.IsActive)

            ' First throws when no interface has an address, which fails the test.
            Dim chosen = listed.First(Function(n) n.IPAddr <> "")
            Assert.Equal(chosen.IPAddr, svc.Call(Function(s) s.SetNetInterface(chosen.ID)).State.NetInfo.IPAddr)
            ' Restart keeps DataPath, so the interface after it must be read back from the saved
            ' files; Single also fails if two are active.
            svc.Restart()
            Assert.Equal(chosen.ID, svc.Call(Function(s) s.GetNetInterfaces()).Single(Function(n) n.IsActive).ID)
        End Using
    End Sub

    Private Shared Function Pipe(Of T)(f As Func(Of C.IFileTransferService, T)) As T
        ' The 104857600-byte limits, 100 × 1024 × 1024, let the 95,000-byte streamed upload
        ' through.
        Dim binding As New NetNamedPipeBinding With {.TransferMode = TransferMode.Streamed, .MaxReceivedMessageSize = 104857600}
        binding.ReaderQuotas.MaxStringContentLength = 104857600
        binding.ReaderQuotas.MaxArrayLength = 104857600
        Dim factory As New ChannelFactory(Of C.IFileTransferService)(binding, "net.pipe://localhost/StatusMonitor/FileTransfer")
        factory.Endpoint.Behaviors.Add(New ClientMsgBehavior())
        Try
            ' Mono's pipe client waits on past its timeouts where the endpoint's binding doesn't match.
            Dim answer = Task.Run(Function() f(factory.CreateChannel()))
            Assert.True(answer.Wait(30000), "no answer over the pipe")
            Return answer.Result
        Finally
            ' Abort is used in Finally so the factory is torn down even after a failed or
            ' timed-out call.
            factory.Abort()
        End Try
    End Function
End Class
