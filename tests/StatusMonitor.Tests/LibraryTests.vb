Imports System.IO
Imports System.Runtime.Serialization
Imports StatusMonitor.Converters
Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Support
Imports StatusMonitor.Trackers
Imports Xunit
Imports C = StatusMonitor.Contracts
Imports H = StatusMonitor.Support.Validation.IPHOST_TYPE
Imports S = StatusMonitor.Settings

Public Class LibraryTests

    <Theory>
    <InlineData("10.0.0.255", False, False, True)>
    <InlineData("10.0.0.255", True, False, False)>
    <InlineData("127.0.0.1", False, False, False)>
    <InlineData("127.0.0.1", False, True, True)>
    <InlineData("224.0.0.1", False, False, False)>
    <InlineData("0.1.2.3", False, False, False)>
    <InlineData("1.0.0.0", False, False, False)>
    <InlineData("223.255.255.255", False, False, False)>
    <InlineData("10.0.256.1", False, True, False)>
    <InlineData("10.0.0", False, False, False)>
    <InlineData(Nothing, False, False, False)>
    Public Sub ValidIPRules(ip As String, limitEnd As Boolean, fullRange As Boolean, ok As Boolean)
        Assert.Equal(ok, ValidIP(ip, limitEnd, fullRange))
    End Sub

    ''' <summary>
    ''' ValidNetAddress sets its ByRef kind: a four-number form is IPAddr and a three-number form is
    ''' accepted as a HostName. On failure kind becomes None.
    ''' </summary>
    <Theory>
    <InlineData("10.1.2.3", True, H.IPAddr)>
    <InlineData("1.2.3.4444", False, H.None)>
    <InlineData("10.0.0", True, H.HostName)>
    <InlineData("Mail-1.example.com", True, H.HostName)>
    <InlineData("host..com", False, H.None)>
    <InlineData(" ", False, H.None)>
    Public Sub ValidNetAddressTellsIPFromHostName(addr As String, ok As Boolean, kind As H)
        ' Starts as HostName, so the None cases show that the call overwrote it.
        Dim t As H = H.HostName
        Assert.Equal(ok, ValidNetAddress(addr, t))
        Assert.Equal(kind, t)
    End Sub

    <Fact>
    Public Sub HostNameLengthLimits()
        ' Four 63-character labels joined by three dots make 255 characters, which is accepted.
        ' Adding ".b" goes over that, and a single 64-character label fails on its own.
        Dim label = New String("a"c, 63), name = String.Join(".", {label, label, label, label})
        Assert.True(ValidNetAddress(name, Nothing)) ' 255 long
        Assert.False(ValidNetAddress(name & ".b", Nothing))
        Assert.False(ValidNetAddress(label & "a.com", Nothing)) ' a 64-character label
    End Sub

    <Theory>
    <InlineData("", False, "The Host Name that")>
    <InlineData("", True, "The Domain Name that")>
    <InlineData("a.b", False, "and hyphen")>
    <InlineData("-ab", False, "must begin with")>
    <InlineData("ab-", True, "Domain Name section must end")>
    Public Sub HostNameSectionErrorsNameTheRule(sect As String, isDomain As Boolean, msg As String)
        Dim err As String = Nothing
        ' The first argument is empty in every case. err carries the message, and the test only
        ' looks for the phrase naming the broken rule: an empty section, a dot, or a leading or
        ' trailing hyphen.
        Assert.False(ValidHostNameSection("", sect, isDomain, err))
        Assert.Contains(msg, err)
    End Sub

    <Theory>
    <InlineData("ops@example.com", True)>
    <InlineData("ops@example", False)>
    <InlineData("ops @example.com", False)>
    <InlineData("ops@example.com<", False)>
    <InlineData(Nothing, False)>
    Public Sub ValidMailAddressRules(addr As String, ok As Boolean)
        ' Needs a dotted domain after the @. A space, a trailing "<" or Nothing is rejected.
        Assert.Equal(ok, ValidMailAddress(addr))
    End Sub

    <Theory>
    <InlineData("ops", "example.com", "ops@example.com")>
    <InlineData("ops@other.org", "example.com", "ops@other.org")>
    <InlineData("ops", "", "ops")>
    <InlineData(" ", "example.com", "")>
    Public Sub MailAddressGetsDomainOnlyWhenLacking(addr As String, domain As String, expected As String)
        ' "@" and the domain are appended only when addr has no @ and domain is not empty. A blank
        ' addr gives an empty string.
        Assert.Equal(expected, BuildMailAddressString(addr, domain))
    End Sub

    <Fact>
    Public Sub PortRules()
        ' ValidNormPort starts at 1024, and ValidFullPort accepts 1 through 65535.
        Assert.False(PortRange.ValidNormPort(1023)) : Assert.True(PortRange.ValidNormPort(1024))
        Assert.False(PortRange.ValidFullPort(0)) : Assert.True(PortRange.ValidFullPort(65535))
        Assert.False(PortRange.ValidFullPort(65536))
        Assert.Equal(0, New PortRange().ValidPort(2000)) ' no bounds set
        ' Built with both flags, ValidPortString accepts 25 but rejects text with a letter and a
        ' number too large for Integer. A PortRange built with one flag rejects 25.
        Dim full As New PortRange(True, True)
        Assert.True(full.ValidPortString("25"))
        Assert.False(full.ValidPortString("99999999999")) ' overflows Integer
        Assert.False(full.ValidPortString("2a"))
        Assert.False(New PortRange(True).ValidPortString("25"))
    End Sub

    <Fact>
    Public Sub ControlValidateResetsOnlyOutOfRangeValues()
        ' Out-of-range values are reset: UDPPort 1023 becomes 4125 even though Ctrl_DefUDPPort is
        ' 0, TestDelay 61 takes Ctrl_DefTestDelay 7, and DelayThreshold 14 becomes 120.
        ' DeviceTimeout 30 and FailsBeforeNotify 1 are kept.
        Dim p As New S.ServerParams With {.Ctrl_DefUDPPort = 0, .Ctrl_DefTestDelay = 7}
        Dim c As New S.ControlSettings With {.UDPPort = 1023, .TestDelay = 61, .DeviceTimeout = 30, .DelayThreshold = 14, .FailsBeforeNotify = 1}
        c.Validate(p)
        Assert.Equal({4125, 7, 30, 120, 1}, {c.UDPPort, c.TestDelay, c.DeviceTimeout, c.DelayThreshold, c.FailsBeforeNotify})
    End Sub

    <Fact>
    Public Sub MailValidateResetsBadValues()
        Dim p As New S.ServerParams : p.InitDefaults()
        ' Validate clears the user name, password and UseCurrentPasswd. Port 0 becomes 25,
        ' ServerTimeout 301 becomes 60 and BufferTimeout 29 becomes 300. SecureType takes
        ' p.Mail_DefSecureType, and the times {480, 600, 480, 1440} come back as {600, 480}.
        Dim m As New S.MailSettings With {.UserName = "u", .Passwd = "pw", .UseCurrentPasswd = True, .Port = 0, .ServerTimeout = 301,
            .BufferTimeout = 29, .SecureType = SecureMailTypes.StartTlsWhenAvailable, .MailMode = MailModes.UseSchedule}
        m.SetMailTimes(New List(Of Integer) From {480, 600, 480, 1440})
        m.Validate(p)
        Assert.Equal({"", ""}, {m.UserName, m.Passwd})
        Assert.False(m.UseCurrentPasswd)
        Assert.Equal({25, 60, 300}, {m.Port, m.ServerTimeout, m.BufferTimeout})
        Assert.Equal(p.Mail_DefSecureType, m.SecureType)
        Assert.Equal({600, 480}, m.GetMailTimes())
    End Sub

    <Fact>
    Public Sub MailValidateUndefinedModeTakesDefaultAndDropsTimes()
        ' An undefined MailMode value of 9 falls back to SMTP and drops the times. With
        ' ServerParams holding no secure-type list, SSL becomes STARTTLS.
        Dim m As New S.MailSettings With {.MailMode = CType(9, MailModes), .SecureType = SecureMailTypes.SSL}
        m.SetMailTimes(New List(Of Integer) From {480})
        m.Validate(New S.ServerParams) ' no secure-type list
        Assert.Equal(MailModes.SMTP, m.MailMode)
        Assert.Equal(SecureMailTypes.STARTTLS, m.SecureType)
        Assert.Empty(m.GetMailTimes())
    End Sub

    ' Gives every plain property of a settings section a value its constructor does not set.
    Private Shared Sub Fill(o As Object)
        ' n rises with each property, so Integer and enum properties get distinct values from 101
        ' up. Enums take the raw number whether or not it is a defined member. Booleans are
        ' flipped, strings take their own property name, and other types are left alone.
        Dim n = 100
        For Each p In o.GetType().GetProperties().Where(Function(x) x.CanWrite)
            Dim t = p.PropertyType : n += 1
            If t Is GetType(String) Then
                p.SetValue(o, p.Name)
            ElseIf t Is GetType(Boolean) Then
                p.SetValue(o, Not CBool(p.GetValue(o)))
            ElseIf t Is GetType(Integer) OrElse t.IsEnum Then
                p.SetValue(o, If(t.IsEnum, [Enum].ToObject(t, n), n))
            End If
        Next
    End Sub

    <Fact>
    Public Sub ServerSettingsRoundTripKeepsEverySection()
        Dim s As New S.ServerSettings
        ' Fills every section of a fresh ServerSettings in place, then adds the list entries Fill
        ' cannot reach.
        For Each sect In GetType(S.ServerSettings).GetProperties()
            Fill(sect.GetValue(s))
        Next
        s.Mail.SetMailTimes(New List(Of Integer) From {480, 1020})
        s.Relay.Items.Add(New S.RelayItem With {.IPAddr = "10.0.0.9", .Port = 5002, .RelayNum = 3})
        s.Syslog.SetAddressList(New List(Of S.SyslogAddress) From {New S.SyslogAddress With {.Enabled = True, .Address = "10.0.0.7"}})
        s.VAlert.Channels.AddRange({"c1", "c2"})

        ' Two round trips are checked: a direct convert to the contract type and back, and a trip
        ' through DataContractSerializer XML. Any section a converter or the contract loses fails
        ' with that section's name.
        Dim ser As New DataContractSerializer(GetType(C.ServerSettings)), ms As New MemoryStream()
        ser.WriteObject(ms, ServerSettingsConverter.Convert(s))
        ms.Position = 0
        For Each back In {ServerSettingsConverter.Convert(ServerSettingsConverter.Convert(s)),
                          ServerSettingsConverter.Convert(CType(ser.ReadObject(ms), C.ServerSettings))}
            For Each prop In GetType(S.ServerSettings).GetProperties()
                Assert.True(prop.GetValue(s).Equals(prop.GetValue(back)), prop.Name)
            Next
        Next
    End Sub

    <Fact>
    Public Sub TestHashFollowsItemChanges()
        Dim ts As New TrackState() : ts.Initialize(TRACK_VERSION)
        Dim a As New TestBase With {.ItemID = "a", .Title = "A"}, b As New TestBase With {.ItemID = "b", .Title = "B"}
        ts.SaveTestItems({a, b}, True)
        Dim r0 = a.Result, h0 = ts.TestHash, hb = ts.GetTestItemHash("b")
        ' Saving an unchanged item leaves TestHash as it was.
        ts.SaveTestItem(a)
        Assert.Equal(h0, ts.TestHash) ' nothing changed
        a.Title = "A2" : ts.SaveTestItem(a)
        Dim h1 = ts.TestHash
        Assert.NotEqual(h0, h1)
        ' Changing a leaves b's own hash untouched.
        Assert.Equal(hb, ts.GetTestItemHash("b"))
        a.Result = TestResults.Down
        ' UpdateTestItemState changes TestHash through the result alone. It returns True for a
        ' known item and False for the unknown ID x below.
        Assert.True(ts.UpdateTestItemState(a))
        Assert.NotEqual(h1, ts.TestHash)
        ts.SaveTestItem(New TestBase With {.ItemID = "c", .Title = "C"})
        ' Restoring a's title and result and removing c brings TestHash back to h0, so the hash
        ' follows item contents, not the history of edits.
        a.Title = "A" : a.Result = r0 : ts.SaveTestItem(a)
        Assert.True(ts.RemoveTestItem("c"))
        Assert.Equal(h0, ts.TestHash) ' same items give the same hash
        Assert.False(ts.UpdateTestItemState(New TestBase With {.ItemID = "x"}))
    End Sub

    <Theory, InlineData(6, False), InlineData(7, True)>
    Public Sub AlarmCountHashedFromVersion7(vers As Integer, changes As Boolean)
        ' TrackTest's version decides whether AlarmCount enters HashString: at 6 raising it to 2
        ' leaves the hash unchanged, and at 7 it changes it.
        Dim t As New TrackTest(vers)
        Dim item As New TestBase With {.ItemID = "m", .TestMethod = TestMethods.MonitorStatus, .MonitorParams = New MonitorResponse()}
        t.UpdateItem(item)
        Dim h = t.HashString
        item.MonitorParams.AlarmCount = 2 : t.UpdateState(item)
        Assert.Equal(changes, h <> t.HashString)
    End Sub

End Class
