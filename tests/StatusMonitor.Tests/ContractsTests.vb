Imports System.IO
Imports System.Runtime.Serialization
Imports StatusMonitor.Contracts
Imports Xunit

Public Class ContractsTests

    ' Settings sent by a client that predates VAlert/MQTT/FirePanel still reach the server with those sections.
    <Fact>
    Public Sub ServerSettingsWithoutNewSectionsGetThem()
        ' Writes a ServerSettings with only Syslog set, then strips the VAlert, MQTT and FirePanel
        ' elements, so the read-back sees a message that lacks those sections.
        Dim ser As New DataContractSerializer(GetType(ServerSettings))
        Dim ms As New MemoryStream()
        ser.WriteObject(ms, New ServerSettings With {.Syslog = New SyslogSettings()})
        ms.Position = 0
        Dim xml = XElement.Load(ms)
        xml.Elements().Where(Function(e) {"VAlert", "MQTT", "FirePanel"}.Contains(e.Name.LocalName)).Remove()

        Dim s = CType(ser.ReadObject(xml.CreateReader()), ServerSettings)

        ' Mail was never set, so it stays Nothing. The three stripped sections come back non-null,
        ' so reading must create them when they are absent.
        Assert.NotNull(s.Syslog)
        Assert.Null(s.Mail)
        Assert.NotNull(s.VAlert)
        Assert.NotNull(s.MQTT)
        Assert.NotNull(s.FirePanel)
    End Sub

End Class
