Imports System.IO
Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports StatusMonitor.StateManager
Imports Xunit

''' <summary> Shared setup: an empty data folder per test and a state manager on it, as the service makes one. </summary>
Friend Module StateRig
    ''' <summary>
    ''' A GUID in N format gives each test a folder of its own under the temporary path.
    ''' </summary>
    Function NewDataDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "smtest_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' The default phrase is the one FlawedFilesStillLoadEveryRelayAndItem hands CryptoFile, so
    ''' files it writes read back with that phrase.
    ''' </summary>
    Function Manager(dir As String, Optional phrase As String = "phrase-one") As ServerStateManager
        Return New ServerStateManager With {.DataPath = dir, .CryptoPhrase = phrase, .ToolVersion = "1.0"}
    End Function

    Function Device(title As String, ip As String) As TestServer
        Return New TestServer With {.Title = title, .PrimaryIP = ip, .DevType = 1, .TestMethod = TestMethods.Ping, .ItemType = TestTypes.Standard}
    End Function
End Module

Public Class StateManagerTests : Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test and then calls Dispose, so every test gets a fresh
    ''' folder, deleted afterwards.
    ''' </summary>
    Private ReadOnly m_Dir As String = NewDataDir()

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_Dir, True)
    End Sub

    Private Function Secure(pass As String) As SecureSettings
        Return New SecureSettings With {.AllowRemote = True, .Password = pass}
    End Function

    <Fact>
    Public Sub SecondManagerReadsBackItemsAndSettings()
        Dim id, monID As String, changed As Boolean
        Using m = Manager(m_Dir)
            Assert.True(m.InitializeFromFiles())
            monID = m.MonitorID
            Assert.True(Guid.TryParse(monID, Nothing))
            ' A new folder has no status file yet, so the read result is MissingFile.
            Assert.Equal(ReadResults.MissingFile, CType(m.GetServerState().FileResult, ReadResults))
            Dim added = m.AddTestItem(Device("Cam", "192.0.2.10"))
            Assert.True(added.Result)
            id = added.Item.ItemID
            Dim edit = m.GetItem(id)
            edit.Title = "Cam 2"
            Assert.True(m.EditTestItem(edit).Result)
            Dim s = m.GetServerSettings()
            s.MQTT.UseCurrentPasswd = True : s.MQTT.AuthRequired = True : s.MQTT.UserName = "someone"
            Assert.False(m.SetServerSettings(s).Result)        ' no stored MQTT password to merge
            s = m.GetServerSettings()
            s.Ctrl.UDPPort = 4321
            Assert.True(m.SetServerSettings(s).Result)
            Assert.False(m.SetSecureSettings(Secure("abc"), changed))      ' shorter than the minimum
            Assert.True(m.SetSecureSettings(Secure("secret1"), changed))
            Assert.True(changed)
        End Using
        ' A second manager on the same folder proves that every change the first one accepted was
        ' written to disk.
        Using m = Manager(m_Dir)
            Assert.True(m.InitializeFromFiles())
            Assert.Equal(monID, m.MonitorID)
            Assert.Equal("Cam 2", m.GetItem(id).Title)
            Assert.Equal(1, m.GetAllItems().Count)
            Assert.Equal(4321, m.GetServerSettings().Ctrl.UDPPort)
            Dim acc = m.GetAccessInfo()
            Assert.True(acc.AllowRemote)
            Assert.True(acc.ValidPassword("secret1"))
        End Using
    End Sub

    <Fact>
    Public Sub DamagedDataFileAndWrongPhraseAreErrors()
        Using m = Manager(m_Dir)
            m.InitializeFromFiles()
            Assert.True(m.AddTestItem(Device("Cam", "192.0.2.10")).Result)
            Assert.True(m.SetSecureSettings(Secure("secret1"), False))
        End Using
        ' Plain text overwrites the status file while the encrypted files stay as they are.
        File.WriteAllText(Path.Combine(m_Dir, "VIPStatusMonitor.ini"), "not a status file")
        Using m = Manager(m_Dir)
            Assert.False(m.InitializeFromFiles())
            Assert.Equal(ReadResults.InvalidFile, CType(m.GetServerState().FileResult, ReadResults))
            ' While the status file is invalid, adding an item is refused.
            Assert.False(m.AddTestItem(Device("Other", "192.0.2.11")).Result)
            Assert.True(m.GetAccessInfo().ValidPassword("secret1"))      ' the encrypted files still read
        End Using
        ' With another phrase the encrypted files can't be read, and access falls back to no
        ' remote and an empty password.
        Using m = Manager(m_Dir, "another phrase")
            Assert.False(m.InitializeFromFiles())
            Dim acc = m.GetAccessInfo()
            Assert.False(acc.AllowRemote)
            Assert.Equal("", acc.Password)
        End Using
    End Sub

    <Fact>
    Public Sub CsvImportKeepsGoodRowsAndDropsBadOnes()
        Dim csv = Path.Combine(m_Dir, "import.csv")
        ' The second row has the octet 999, so its address is invalid.
        File.WriteAllText(csv, "ipaddress,typeid,boxname" & vbCrLf & "192.0.2.20,1,Door" & vbCrLf & "192.0.2.999,1,Bad" & vbCrLf)
        Using m = Manager(m_Dir)
            m.InitializeFromFiles()
            Dim r = m.ImportCSVDataFile(csv)
            Assert.True(r.Result)
            Assert.Equal(ReadResults.OK, CType(r.FileResult, ReadResults))
            ' The import still reports Result True and OK; ItemsAdded counts only the good row.
            Assert.Equal(1, r.ItemsAdded)
        End Using
        Using m = Manager(m_Dir)
            Assert.True(m.InitializeFromFiles())
            Dim item = Assert.Single(m.GetAllItems())
            Assert.Equal("192.0.2.20", item.PrimaryIP)
            Assert.Equal("Door", item.Title)
        End Using
    End Sub

    <Fact>
    Public Sub FlawedFilesStillLoadEveryRelayAndItem()
        Dim camID, doorID As String
        Using m = Manager(m_Dir)
            m.InitializeFromFiles()
            camID = m.AddTestItem(Device("Cam", "192.0.2.10")).Item.ItemID
            doorID = m.AddTestItem(Device("Door", "192.0.2.11")).Item.ItemID
            Dim s = m.GetServerSettings()
            s.Relay.Items.Add(New RelayItem With {.IPAddr = "192.0.2.30", .Port = 4099, .RelayNum = 1})
            Assert.True(m.SetServerSettings(s).Result)
        End Using
        ' A settings file with a bad value ahead of the relay lines (written with the state
        ' manager's own CryptoFile, a Friend class), and a status file whose two items carry the
        ' same ID.
        Dim crypto = Activator.CreateInstance(GetType(ServerStateManager).Assembly.GetType("StatusMonitor.StateManager.CryptoFile"), "phrase-one")
        Dim text As String = Nothing
        Dim settingsFile = Path.Combine(m_Dir, "MonitorSettings.ini")
        ' crypto is typed Object, so these calls bind at run time; text receives the decrypted
        ' settings through the ByRef argument.
        Assert.True(crypto.DecryptFromFile(settingsFile, text))
        ' The prepended line gives a timeout that is not a number, ahead of the relay lines
        ' already in the file.
        Assert.True(crypto.EncryptToFile(settingsFile, "devicetimeout=soon" & vbCrLf & text))
        Dim statusFile = Path.Combine(m_Dir, "VIPStatusMonitor.ini")
        ' Writing Cam's ID over Door's gives both items the same ID in the status file.
        File.WriteAllText(statusFile, File.ReadAllText(statusFile).Replace(doorID, camID))
        Using m = Manager(m_Dir)
            m.InitializeFromFiles()
            Assert.Equal("192.0.2.30", Assert.Single(m.GetServerSettings().Relay.Items).IPAddr)
            Dim items = m.GetAllItems()
            Assert.Equal({"Cam", "Door"}, items.Select(Function(i) i.Title).OrderBy(Function(t) t))
            ' Both items load and end with distinct IDs, so the duplicate ID is not kept on
            ' loading.
            Assert.Equal(2, items.Select(Function(i) i.ItemID).Distinct().Count())
        End Using
    End Sub
End Class
