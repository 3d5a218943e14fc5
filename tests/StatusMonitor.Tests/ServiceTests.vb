Imports System.IO
Imports System.Net.Sockets
Imports StatusMonitor.Enums
Imports Xunit
Imports C = StatusMonitor.Contracts

''' <summary>
''' Issue 6: the service start, through the real MonitorService and a console over net.tcp. Test hosts come from
''' tests/testhosts (run as root by tests/run): 10.213.0.2 answers ping, nothing answers at 10.213.0.9.
''' </summary>
<Collection("Service")>
Public Class ServiceTests
    Friend Shared Function Item(title As String, ip As String, method As TestMethods, Optional port As Integer = 0) As C.TestItem
        Return New C.TestItem With {.Title = title, .PrimaryIP = ip, .DevType = 1, .TestMethod = method, .ItemType = TestTypes.Standard, .Port = port}
    End Function

    <Fact>
    Public Sub ConsoleSeesItemStatesAndStopClosesEveryHost()
        Using svc As New ServiceFixture()
            Dim up = svc.Call(Function(s) s.AddTestItem(Item("Up", "10.213.0.2", TestMethods.Ping)))
            Dim down = svc.Call(Function(s) s.AddTestItem(Item("Down", "10.213.0.9", TestMethods.Ping)))
            Assert.True(up.Result And down.Result, "items added")
            svc.WaitFor(Function() svc.Events.Result(up.Item.ItemID) = TestResults.Success AndAlso svc.Events.Result(down.Item.ItemID) = TestResults.Failure, 20,
                        "ping results: answering host good, silent host failed")
            svc.WaitFor(Function() svc.Events.State.NormalCount = 1 AndAlso svc.Events.State.FailureCount = 1, 5, "server state counts one normal, one failed")

            svc.Stop()
            For Each port In {svc.RemotePort, svc.RemotePort + 1}
                Dim ex = Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", port).Close())
                Assert.Equal(SocketError.ConnectionRefused, ex.SocketErrorCode)
            Next
            Dim n = svc.Events.Received.Count
            Threading.Thread.Sleep(1500)
            Assert.Equal(n, svc.Events.Received.Count)      ' no pulse, no callback
            Dim log = String.Join("", Directory.GetFiles(Path.Combine(svc.DataPath, "LogFiles")).Select(AddressOf File.ReadAllText))
            Assert.Contains("Service started", log)
            Assert.Contains("Service stopping", log)
        End Using
    End Sub
End Class
