Imports System.Collections.Concurrent
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports Xunit
Imports C = StatusMonitor.Contracts

''' <summary>
''' Issues 8 and 18: the heartbeat, relay, fire panel and external-supervision jobs of the running service against the stand-ins of stubs/Devices on
''' the test host 10.213.0.2 (network namespace smtest of tests/testhosts: needs root, as tests/run is).
''' </summary>
<Collection("Service")>
Public Class DeviceTests
    Private Const HOST As String = "10.213.0.2"

    ''' <summary> A stand-in started in the namespace; Lines holds what it printed. It ends when its stdin closes, so
    ''' none outlives the test run. </summary>
    Private Class StandIn : Implements IDisposable
        Public ReadOnly Lines As New ConcurrentQueue(Of String)
        Private ReadOnly m_Proc As Process

        ''' <summary>
        ''' Runs Devices.exe under mono inside the smtest network namespace through ip netns exec.
        ''' The sh wrapper backgrounds it, blocks on cat until stdin closes, then kills it.
        ''' Construction polls for a "listening" line with a limit of 10. If none comes, it disposes
        ''' and fails the test with stderr.
        ''' </summary>
        Sub New(ParamArray args As String())
            Dim exe = IO.Path.Combine(ServiceFixture.RepoPath("stubs/Devices/bin"), "Devices.exe")
            Dim cmd = "mono " & exe & " " & String.Join(" ", args) & " & p=$!; cat >/dev/null; kill $p"
            m_Proc = Process.Start(New ProcessStartInfo("ip", "netns exec smtest sh -c '" & cmd & "'") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' Output lines arrive on another thread, hence the concurrent queue. The Nothing Data
            ' that marks end of stream is dropped.
            AddHandler m_Proc.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Lines.Enqueue(e.Data)
            m_Proc.BeginOutputReadLine()
            If Not ServiceFixture.Poll(Function() Has("listening"), 10) Then
                Dispose()
                Assert.True(False, "stand-in did not start (run as root after tests/testhosts up): " & String.Join(" ", args) & ": " & m_Proc.StandardError.ReadToEnd())
            End If
        End Sub

        ''' <summary> A line printed after the first skip lines contains text. </summary>
        Function Has(text As String, Optional skip As Integer = 0) As Boolean
            ' skip lets a caller ignore lines printed before a mark, a Lines.Count taken earlier,
            ' so only output after that point counts.
            Return Lines.Skip(skip).Any(Function(l) l.Contains(text))
        End Function

        Sub Dispose() Implements IDisposable.Dispose
            ' Closing stdin ends cat in the wrapper, which then kills the device process.
            ' WaitForExit returns once the shell has gone.
            m_Proc.StandardInput.Close()
            m_Proc.WaitForExit()
        End Sub
    End Class

    <Fact>
    Public Sub HeartbeatFailureDrivesTheRelayUntilReset()
        Dim hbPort As Integer, relayPort = ServiceFixture.FreePort()
        Using relay As New StandIn("relay", HOST, relayPort.ToString()),
              svc As New ServiceFixture(Sub(s)
                                            s.Heartbeat.EnableHB = True : s.Heartbeat.PingFallback = False : hbPort = s.Heartbeat.ControlPort
                                            s.Relay.ManualReset = True
                                            s.Relay.Items.Add(New RelayItem With {.IPAddr = HOST, .Port = relayPort, .RelayNum = 3})
                                        End Sub)
            Dim hb As New StandIn("heartbeat", HOST, hbPort.ToString())
            Try
                Dim id = svc.Call(Function(c) c.AddTestItem(ServiceTests.Item("Beat", HOST, TestMethods.Heartbeat))).Item.ItemID
                svc.WaitFor(Function() svc.Events.Result(id) = TestResults.Success, 15, "heartbeat answered")
                svc.WaitFor(Function() relay.Has("relay 3 on"), 10, "relay on while every item is good")

                Dim mark = relay.Lines.Count
                hb.Dispose()
                svc.WaitFor(Function() svc.Events.Result(id) = TestResults.Failure, 25, "heartbeat failed once the stand-in stopped")
                svc.WaitFor(Function() relay.Has("relay 3 off", mark), 5, "failure drives the relay off")

                hb = New StandIn("heartbeat", HOST, hbPort.ToString())
                svc.WaitFor(Function() svc.Events.Result(id) = TestResults.Success, 15, "heartbeat answered again")
                mark = relay.Lines.Count
                ' The item is good again, yet the relay stays latched: RelayMustReset holds until
                ' ResetRelay.
                svc.WaitFor(Function() svc.Events.State.RelayState AndAlso svc.Events.State.RelayMustReset, 5, "relay latched off")
                Threading.Thread.Sleep(500)
                Assert.False(relay.Has("relay 3 on", mark), "latched relay stays off")
                Dim reset = svc.Call(Function(c) c.ResetRelay())
                Assert.True(reset.Result)
                Assert.False(reset.State.RelayMustReset)
                svc.WaitFor(Function() relay.Has("relay 3 on", mark), 5, "ResetRelay turns the relay on")
            Finally
                hb.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FirePanelItemsReportUnitStatesAndAlarm()
        Dim ports = {ServiceFixture.FreePort(), ServiceFixture.FreePort()}
        Using quiet As New StandIn("firepanel", HOST, ports(0).ToString(), "1=Normal,2=Trouble+Disabled"),
              alarm As New StandIn("firepanel", HOST, ports(1).ToString(), "7=Alarm"),
              svc As New ServiceFixture()
            Dim q = svc.Call(Function(c) c.AddTestItem(ServiceTests.Item("Panel", HOST, TestMethods.FirePanel, ports(0)))).Item.ItemID
            Dim a = svc.Call(Function(c) c.AddTestItem(ServiceTests.Item("Alarm", HOST, TestMethods.FirePanel, ports(1)))).Item.ItemID
            ' The panel with a Trouble unit and no alarm yields FirePanelWarning. The panel with
            ' an Alarm unit yields FirePanelAlarm.
            svc.WaitFor(Function() svc.Events.Result(q) = TestResults.FirePanelWarning AndAlso svc.Events.Result(a) = TestResults.FirePanelAlarm, 15, "panel results")
            Dim units = svc.Events.Results(q).FirePanelParams.Units
            Assert.Equal({1, 2}, units.Select(Function(u) u.UnitID))
            Assert.Equal({CInt(FirePanelStates.Normal)}, units(0).StateFlags)
            Assert.Equal({CInt(FirePanelStates.Trouble), CInt(FirePanelStates.Disabled)}, units(1).StateFlags)
            Assert.Equal({CInt(FirePanelStates.Alarm)}, svc.Events.Results(a).FirePanelParams.Units.Single().StateFlags)
            ' The alarm panel counts once in AlarmCount and the warning panel once in WarningCount
            ' of the server state.
            svc.WaitFor(Function() svc.Events.State.AlarmCount = 1 AndAlso svc.Events.State.WarningCount = 1, 5, "one item in alarm, one in warning")
        End Using
    End Sub

    <Fact>
    Public Sub ExtSupervisionInputsGiveTheResultAndAConsoleClearReachesTheBox()
        Dim ports = {ServiceFixture.FreePort(), ServiceFixture.FreePort()}
        Using retried As New StandIn("extsup", HOST, ports(0).ToString(), "1/3,1"),
              failing As New StandIn("extsup", HOST, ports(1).ToString(), "1,2"),
              svc As New ServiceFixture()
            Dim r = svc.Call(Function(c) c.AddTestItem(ServiceTests.Item("Retried", HOST, TestMethods.ExtSupervision, ports(0)))).Item.ItemID
            Dim f = svc.Call(Function(c) c.AddTestItem(ServiceTests.Item("Failing", HOST, TestMethods.ExtSupervision, ports(1)))).Item.ItemID
            Dim p = svc.Call(Function(c) c.AddTestItem(ServiceTests.Item("Ping", HOST, TestMethods.Ping))).Item.ItemID
            svc.WaitFor(Function() svc.Events.Result(r) = TestResults.ParentFailover AndAlso svc.Events.Result(f) = TestResults.ParentDown, 15, "box results")
            Assert.Equal({3, 0}, svc.Events.Results(r).ExtSuperParams.Items.Select(Function(i) i.FailCount))
            svc.WaitFor(Function() svc.Events.State.WarningCount = 1 AndAlso svc.Events.State.FailureCount = 1, 5, "one item in warning, one failed")

            ' RequestExtSuperClear returns False for an item whose test method is Ping.
            Assert.False(svc.Call(Function(c) c.RequestExtSuperClear("ping", p, New List(Of Boolean) From {True})), "no clear for a ping item")
            Dim mark = retried.Lines.Count
            ' The Boolean list marks which inputs to clear. The box receives it as the "extsup
            ' clear 2,1,0" line checked below.
            Assert.True(svc.Call(Function(c) c.RequestExtSuperClear("clear1", r, New List(Of Boolean) From {True, False})))
            Dim cleared As C.TestStateResult = Nothing
            svc.WaitFor(Function()
                            ' Scans the callbacks the fixture recorded for the NotifyClearComplete
                            ' result that carries this request ID. The lambda assigns cleared so
                            ' the result can be used after WaitFor.
                            cleared = svc.Events.Received.OfType(Of Tuple(Of String, C.TestStateResult)).Select(Function(t) t.Item2).FirstOrDefault(Function(x) x.RequestID = "clear1")
                            Return cleared IsNot Nothing
                        End Function, 10, "NotifyClearComplete")
            Assert.True(retried.Has("extsup clear 2,1,0", mark), "the clear reached the box")
            Assert.True(cleared.Result, "every marked input cleared")
            Assert.Equal({0, 0}, cleared.Item.ExtSuperParams.Items.Select(Function(i) i.FailCount))
            ' Once the clear succeeds, both fail counts are zero and the item's result returns to
            ' Good.
            svc.WaitFor(Function() svc.Events.Result(r) = TestResults.Good, 10, "all inputs normal: the item is normal")
        End Using
    End Sub
End Class
