Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports Xunit
Imports C = StatusMonitor.Contracts

''' <summary>
''' Alerts and the console's test sends through the started service, to peers on this machine: mail to
''' Debian's aiosmtpd (a Maildir), V-Alert to stubs/VAlert (HTTPS on localhost; its certificate is trusted in Mono's
''' user store, ~/.config/.mono/new-certs/Trust, while a test runs), MQTT to mosquitto (watched by mosquitto_sub),
''' syslog to a UDP listener on 127.0.0.1:514. Settings: failures only (mail without send on normal, syslog level
''' Warning). Test hosts (tests/testhosts): 10.213.0.2 answers ping, 10.213.0.9 doesn't.
''' </summary>
<Collection("Service")>
Public Class AlertTests : Implements IDisposable
    ''' <summary>
    ''' The service's MQTT settings and the mosquitto_sub watcher both use this topic, so the
    ''' watcher sees only the service's publishes.
    ''' </summary>
    Private Const TOPIC As String = "statusmonitor/alerts"
    ''' <summary>
    ''' A fresh directory per instance holds mosquitto.conf and the aiosmtpd Maildir under mail.
    ''' Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly m_Root As String = Path.Combine(Path.GetTempPath(), "smalerts-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_Trust As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono/new-certs/Trust/ce275665.0")
    Private ReadOnly m_Peers As New List(Of Process)
    ''' <summary>
    ''' Process output handlers and the syslog thread add to this at the same time, hence a
    ''' concurrent queue. It only grows, so every count covers the whole instance.
    ''' </summary>
    Private ReadOnly m_Lines As New ConcurrentQueue(Of String)     ' "alert ...", "mqtt ...", "syslog ..." and the peers' other output
    ''' <summary>
    ''' The field initializer binds this ahead of the constructor's Try, so a taken port fails
    ''' construction before any peer starts.
    ''' </summary>
    Private ReadOnly m_Syslog As New UdpClient(New IPEndPoint(IPAddress.Loopback, 514))
    Private ReadOnly m_SmtpPort As Integer = ServiceFixture.FreePort()
    Private ReadOnly m_MqttPort As Integer = ServiceFixture.FreePort()
    Private ReadOnly m_VAlertPort As Integer

    Public Sub New()
        Try
            Dim stub = ServiceFixture.RepoPath("stubs/VAlert/bin")
            Directory.CreateDirectory(m_Root)
            Directory.CreateDirectory(Path.GetDirectoryName(m_Trust))
            File.Copy(Path.Combine(stub, "localhost.pem"), m_Trust, True)      ' openssl x509 -hash: ce275665
            ' The syslog reader runs before the service can send anything, so no datagram is
            ' missed.
            Call New Threading.Thread(AddressOf ReceiveSyslog) With {.IsBackground = True}.Start()
            File.WriteAllText(Path.Combine(m_Root, "mosquitto.conf"), $"listener {m_MqttPort} 127.0.0.1{vbLf}allow_anonymous true{vbLf}")
            Peer("/usr/sbin/mosquitto", "-c " & Path.Combine(m_Root, "mosquitto.conf"))
            Peer("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:{m_SmtpPort} -c aiosmtpd.handlers.Mailbox {m_Root}/mail")
            Peer("mono", Path.Combine(stub, "VAlert.exe") & " 0")
            Wait(Function() m_Lines.Any(Function(l) l.StartsWith("listening ")), "V-Alert stand-in listening")
            ' Skips the ten characters of "listening "; for example, "listening 40123" gives
            ' 40123.
            m_VAlertPort = CInt(m_Lines.First(Function(l) l.StartsWith("listening ")).Substring(10))
            Wait(Function() Accepts(m_MqttPort) AndAlso Accepts(m_SmtpPort), "mosquitto and aiosmtpd listening")
            ' Started only after the broker accepts connections. stdbuf -oL line-buffers its
            ' output, so each payload, printed as "mqtt <payload>" through -F, reaches m_Lines at
            ' once. -d makes it print the SUBACK awaited next.
            Peer("stdbuf", $"-oL mosquitto_sub -d -h 127.0.0.1 -p {m_MqttPort} -t {TOPIC} -F ""mqtt %p""")
            ' Waiting for SUBACK keeps a publish sent before the subscription exists from being
            ' lost to the tests.
            Wait(Function() m_Lines.Any(Function(l) l.Contains("SUBACK")), "mosquitto_sub subscribed")
        Catch
            Dispose()      ' xunit disposes no class whose constructor failed
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the socket makes the blocked Receive throw, which ends ReceiveSyslog.
        m_Syslog.Close()
        ' Kills only the peers already started, which matters when a failed constructor calls
        ' this.
        m_Peers.ForEach(Sub(p) p.Kill())
        File.Delete(m_Trust)
        Directory.Delete(m_Root, True)
    End Sub

    Private Sub ReceiveSyslog()
        Dim from As IPEndPoint = Nothing
        Try
            ' Each datagram becomes one line prefixed "syslog " for Seen. The sender's endpoint in
            ' from is not used.
            Do : m_Lines.Enqueue("syslog " & Text.Encoding.UTF8.GetString(m_Syslog.Receive(from))) : Loop
        Catch ex As Exception     ' closed by Dispose
        End Try
    End Sub

    Private Sub Peer(file As String, args As String)
        Dim p As New Process With {.StartInfo = New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}}
        ' A null Data marks the end of the stream and is skipped.
        AddHandler p.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then m_Lines.Enqueue(e.Data)
        AddHandler p.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then m_Lines.Enqueue(e.Data)
        p.Start()
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        ' Added only after Start succeeds, so Dispose kills only processes that started.
        m_Peers.Add(p)
    End Sub

    ''' <summary>
    ''' Probes by opening and closing a connection. Only SocketException counts as not listening
    ''' yet; other exceptions propagate.
    ''' </summary>
    Private Shared Function Accepts(port As Integer) As Boolean
        Try
            Call New TcpClient("127.0.0.1", port).Close()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Polls every 100 ms for up to 30 seconds. On timeout, the failed assertion carries all peer
    ''' output joined by " | ", showing what each peer said.
    ''' </summary>
    Private Sub Wait(condition As Func(Of Boolean), what As String)
        Dim until = DateTime.UtcNow.AddSeconds(30)
        Do Until condition()
            Assert.True(DateTime.UtcNow < until, "timed out waiting for: " & what & "; peers said: " & String.Join(" | ", m_Lines))
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary> Lines of one peer ("alert", "mqtt", "syslog") that hold every text. </summary>
    Private Function Seen(peer As String, ParamArray texts As String()) As Integer
        Return m_Lines.Where(Function(l) l.StartsWith(peer & " ") AndAlso texts.All(AddressOf l.Contains)).Count()
    End Function

    Private Function Mails(ParamArray texts As String()) As Integer
        ' Each delivered mail is one file in the Maildir's new folder. Before the first delivery
        ' the folder may not exist, and that counts as 0.
        Dim box = Path.Combine(m_Root, "mail/new")
        Return If(Directory.Exists(box), Directory.GetFiles(box).Count(Function(f) texts.All(AddressOf File.ReadAllText(f).Contains)), 0)
    End Function

    Private Sub Configure(s As ServerSettings)
        s.Mail = New MailSettings With {.Enabled = True, .Host = "127.0.0.1", .Port = m_SmtpPort, .FromAddress = "monitor", .ToAddressList = "ops",
            .Domain = "example.com", .SecureType = SecureMailTypes.None, .BufferMultiple = False, .MailMode = MailModes.Failures, .SendNormal = False}
        s.VAlert = New VAlertSettings With {.Enabled = True, .ServerName = "localhost:" & m_VAlertPort, .Token = "t0ken", .BufferLimit = 1, .Channels = New List(Of String) From {"ops"}}
        s.MQTT = New MQTTSettings With {.Enabled = True, .ServerName = "127.0.0.1", .ServerPort = m_MqttPort, .Topic = TOPIC, .MsgFormat = MQTTFormats.JSON}
        s.Syslog.LogLevel = LogLevels.Warning
        s.Syslog.SetAddressList(New List(Of SyslogAddress) From {New SyslogAddress With {.Enabled = True, .Address = "127.0.0.1"}})
    End Sub

    Private Shared Function Result(Of T As Class)(svc As ServiceFixture, id As String) As T
        ' Looks up MessageID late-bound over the fixture's received events. Gives Nothing until
        ' the console's result for that ID has arrived.
        Return svc.Events.Received.OfType(Of T).FirstOrDefault(Function(r) CObj(r).MessageID = id)
    End Function

    <Fact>
    Public Sub DeviceDownAlertsEveryChannelOnceAndBackToNormalOnlyWhereSettingsAllow()
        Using svc As New ServiceFixture(AddressOf Configure)
            Dim item = ServiceTests.Item("Gone", "10.213.0.9", TestMethods.Ping)
            item = svc.Call(Function(s) s.AddTestItem(item)).Item
            ' All four conditions must hold in the same poll. The exact count of one also rules
            ' out repeated failure alerts during the wait.
            Wait(Function() Mails("Gone (10.213.0.9): Failure") = 1 AndAlso Seen("alert", "t0ken", "Gone (10.213.0.9): Failure", """channels"":[""ops""]") = 1 AndAlso
                     Seen("mqtt", """name"":""Gone"",""status"":""down""") = 1 AndAlso Seen("syslog", "Gone (10.213.0.9): Failure") = 1, "one failure alert on each channel")

            item.PrimaryIP = "10.213.0.2"        ' the device answers again: V-Alert and MQTT tell it, mail and syslog (failures only) don't
            Assert.True(svc.Call(Function(s) s.EditTestItem(item)).Result)
            Wait(Function() Seen("alert", "Gone (10.213.0.2): Normal") = 1 AndAlso Seen("mqtt", """name"":""Gone"",""status"":""up""") = 1, "back to normal on V-Alert and MQTT")
            ' Leaves time for any unwanted normal mail or syslog line to arrive before the exact
            ' counts below.
            Threading.Thread.Sleep(1500)
            Assert.Equal(1, Mails("Gone"))
            Assert.Equal(1, Seen("syslog", "Gone"))
            ' The failure alert went out once only, even after the item was edited.
            Assert.Equal(1, Seen("alert", "Gone (10.213.0.9)"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleTestSendsReachThePeersAndABadMailServerReportsFailure()
        Using svc As New ServiceFixture(AddressOf Configure)
            Dim cur = svc.Call(Function(s) s.GetServerSettings())
            ' Four IDs: three for the successful mail, V-Alert and MQTT sends, and one for the
            ' failing mail. The syslog test send takes none.
            Dim ids = Enumerable.Range(0, 4).Select(Function(n) Guid.NewGuid.ToString()).ToArray()
            Assert.True(svc.Call(Function(s) s.SendTestEmail(ids(0), cur.Mail)))
            Assert.True(svc.Call(Function(s) s.SendTestVAlert(ids(1), cur.VAlert)))
            Assert.True(svc.Call(Function(s) s.SendTestMQTT(ids(2), cur.MQTT)))
            Assert.True(svc.Call(Function(s) s.SendTestSyslog(cur.Syslog)))
            Wait(Function() Mails("Subject: Test Message from") = 1 AndAlso Seen("alert", "to verify alert settings") = 1 AndAlso
                     Seen("mqtt", """status"":""test""") = 1 AndAlso Seen("syslog", "to verify syslog settings") = 1, "each test send at its peer")
            Wait(Function() Result(Of C.SendMailResult)(svc, ids(0)) IsNot Nothing AndAlso Result(Of C.SendVAlertResult)(svc, ids(1)) IsNot Nothing AndAlso
                     Result(Of C.SendMQTTResult)(svc, ids(2)) IsNot Nothing, "the console told of each test send")
            ' The error message serves as the assertion text, so a failure shows why the send
            ' failed.
            Assert.True(Result(Of C.SendMailResult)(svc, ids(0)).Result, Result(Of C.SendMailResult)(svc, ids(0)).ErrorMsg)
            Assert.True(Result(Of C.SendVAlertResult)(svc, ids(1)).SendResult, Result(Of C.SendVAlertResult)(svc, ids(1)).ErrorMsg)
            Assert.True(Result(Of C.SendMQTTResult)(svc, ids(2)).SendResult, Result(Of C.SendMQTTResult)(svc, ids(2)).ErrorMsg)

            cur.Mail.Port = ServiceFixture.FreePort()       ' nothing listens there
            Assert.True(svc.Call(Function(s) s.SendTestEmail(ids(3), cur.Mail)))
            svc.WaitFor(Function() Result(Of C.SendMailResult)(svc, ids(3)) IsNot Nothing, 20, "mail result")
            Assert.False(Result(Of C.SendMailResult)(svc, ids(3)).Result)
            Assert.NotEmpty(Result(Of C.SendMailResult)(svc, ids(3)).ErrorMsg)
            ' Still one test mail, so the failing send delivered nothing.
            Assert.Equal(1, Mails("Subject: Test Message from"))

            ' An alert mail there fails too: that failure, not the test send's, goes to the log file and syslog.
            Assert.DoesNotContain("Mail Failure", svc.Log())
            ' Saving the settings with the dead port makes the service's own alert mails fail.
            Assert.True(svc.Call(Function(s) s.SetServerSettings(cur)).Result)
            svc.Call(Function(s) s.AddTestItem(ServiceTests.Item("Gone", "10.213.0.9", TestMethods.Ping)))
            ' The failed alert mail must show up in both the service log and syslog.
            svc.WaitFor(Function() svc.Log().Contains("Mail Failure : ") AndAlso Seen("syslog", "Mail Failure") > 0, 30, "the failed alert mail logged")
        End Using
    End Sub
End Class
