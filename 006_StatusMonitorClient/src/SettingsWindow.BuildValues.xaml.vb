' Turns the settings window's controls into a ServerSettings object and also maintains the VAlert
' channel list, the generated syslog address rows, the mail security and MQTT format combo boxes,
' and the mail time selections. BuildAllValues calls one builder per section in a fixed order;
' each builder catches its own conversion errors and returns Nothing, and any Nothing makes the
' whole result Nothing. Shared fields connect the parts: m_LogCtrls, filled by CreateLogControls,
' is read back when syslog addresses are built, and m_ShowMQTTFormat, set by FillMQTTFormats,
' decides whether the MQTT format combo is read. Those setup routines therefore have to run before
' values are built. The m_Allow flags and the password-changed flags decide which controls are
' read and which defaults are used instead.
Imports MonitorContracts
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.CompilerServices
Imports StatusMonitor.Support
Imports Validation = StatusMonitor.Support.Validation
Imports StatusMonitor.Converters
Imports StatusMonitor.Settings
Imports StatusMonitor.Client.DataDisplay

Partial Friend Class SettingsWindow
    Inherits Window

#Region "Add - Delte VAlert Channels"

    ''' <summary>
    ''' Adds the trimmed entry text as a new list item unless an item with the same text is already
    ''' there. In both cases it clears the entry box, leaves only the added or found item selected,
    ''' scrolls to it and returns focus to the entry box. Nothing happens while m_Active is True or
    ''' when the text is blank.
    ''' </summary>
    Private Sub AddVAlertChannel()

        Dim ChanName As String
        Dim Existing As ListBoxItem = Nothing
        Dim NewItem As ListBoxItem = Nothing

        Try

            If m_Active Then Exit Sub

            ' Trim strips surrounding spaces, so " ch1 " and "ch1" count as the same channel when
            ' duplicates are checked.
            ChanName = Trim(txtVAlertChannels.Text)

            If String.IsNullOrWhiteSpace(ChanName) Then Exit Sub

            For Each Item As ListBoxItem In lstVAlertChannels.Items

                If Item.Content Is Nothing Then Continue For

                ' StrComp follows the module's Option Compare setting, so that setting decides
                ' whether names differing only in letter case count as duplicates.
                If StrComp(Item.Content.ToString, ChanName) = 0 Then
                    Existing = Item
                    Exit For
                End If

            Next Item

            'If Not already present, add and display
            If Existing Is Nothing Then
                NewItem = New ListBoxItem
                NewItem.Content = ChanName
                lstVAlertChannels.Items.Add(NewItem)
            End If

            'Clear entry text box and make sure item added/found is selected
            txtVAlertChannels.Text = ""
            ' The list may hold several selected items, so the selection is cleared first to leave
            ' only this channel highlighted.
            lstVAlertChannels.SelectedItems.Clear()
            If Existing IsNot Nothing Then
                Existing.IsSelected = True
                lstVAlertChannels.ScrollIntoView(Existing)
            Else
                ' Existing being Nothing means the branch above created NewItem, so it is not
                ' Nothing here.
                NewItem.IsSelected = True
                lstVAlertChannels.ScrollIntoView(NewItem)
            End If
            txtVAlertChannels.Focus()

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Removes every selected item from the channel list. When exactly one item was removed, it
    ''' selects the item that moved into its place, or the new last item. Example with five items:
    ''' deleting index 2 selects the former index 3, which is now index 2; deleting index 4 leaves
    ''' four items, and since 4 is not less than 4, index 3 is selected.
    ''' </summary>
    Private Sub DeleteVAlertChannels()

        Dim Index As Integer
        Dim ItemCount As Integer
        Dim SelectedItem As ListBoxItem
        Dim ItemsDeleted As Integer
        Dim LastDeletedIndex As Integer

        Try

            If m_Active Then Exit Sub

            ItemsDeleted = 0

            ' The entry box is cleared even when nothing ends up being deleted.
            txtVAlertChannels.Text = ""

            ItemCount = lstVAlertChannels.Items.Count
            If ItemCount <= 0 Then Exit Sub

            ' The loop walks from the end so that each RemoveAt only shifts items that have
            ' already been checked.
            For Index = ItemCount - 1 To 0 Step -1

                ' Every item must be a ListBoxItem; any other item raises a cast error, which is
                ' traced and stops the loop with only part of the selection removed.
                SelectedItem = CType(lstVAlertChannels.Items(Index), ListBoxItem)
                If SelectedItem.IsSelected Then
                    'delete, but note that deleting an item will change the
                    'indexes of everything else
                    lstVAlertChannels.Items.RemoveAt(Index)
                    ItemsDeleted += 1
                    ' Because the loop runs downward, this ends up holding the lowest removed
                    ' index, but it is only used when a single item was removed.
                    LastDeletedIndex = Index
                End If

            Next Index

            'May want to set a new default value
            If ItemsDeleted = 1 Then
                'Just select the next or previous item
                ItemCount = lstVAlertChannels.Items.Count
                If ItemCount > 0 Then
                    If LastDeletedIndex < ItemCount Then
                        SelectedItem = CType(lstVAlertChannels.Items(LastDeletedIndex), ListBoxItem)
                    Else
                        SelectedItem = CType(lstVAlertChannels.Items(ItemCount - 1), ListBoxItem)
                    End If
                    SelectedItem.IsSelected = True
                    lstVAlertChannels.ScrollIntoView(SelectedItem)
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region

#Region "Build Values"

    ''' <summary>
    ''' Builds the complete settings object in a fixed order: control, fire panel, heartbeat, mail,
    ''' relay, syslog, VAlert, MQTT. Once any builder returns Nothing, OK turns False and the later
    ''' sections are skipped. Fire panel, VAlert and MQTT are built only when their m_Allow flags
    ''' are set; otherwise those properties keep whatever the constructor assigned. Secure and
    ''' Network are not edited in this window and are taken as clones from AllSettings.
    ''' </summary>
    Private Function BuildAllValues() As ServerSettings

        Dim OK As Boolean
        Dim CurSettings As ServerSettings = Nothing

        Try

            OK = True
            CurSettings = New ServerSettings
            If OK Then
                CurSettings.Ctrl = BuildControlValues()
                If CurSettings.Ctrl Is Nothing Then OK = False
            End If
            If OK AndAlso m_AllowFirePanel Then
                CurSettings.FirePanel = BuildFirePanelValues()
                If CurSettings.FirePanel Is Nothing Then OK = False
            End If
            If OK Then
                CurSettings.Heartbeat = BuildHeartbeatValues()
                If CurSettings.Heartbeat Is Nothing Then OK = False
            End If
            If OK Then
                CurSettings.Mail = BuildMailValues()
                If CurSettings.Mail Is Nothing Then OK = False
            End If
            If OK Then
                CurSettings.Relay = BuildRelayValues()
                If CurSettings.Relay Is Nothing Then OK = False
            End If
            If OK Then
                CurSettings.Syslog = BuildSyslogValues()
                If CurSettings.Syslog Is Nothing Then OK = False
            End If
            If OK AndAlso m_AllowVAlert Then
                CurSettings.VAlert = BuildVAlertValues()
                If CurSettings.VAlert Is Nothing Then OK = False
            End If
            If OK AndAlso m_AllowMQTT Then
                CurSettings.MQTT = BuildMQTTValues()
                If CurSettings.MQTT Is Nothing Then OK = False
            End If
            If OK Then CurSettings.Secure = AllSettings.Secure.Clone
            If OK Then CurSettings.Network = AllSettings.Network.Clone

        Catch ex As Exception
            OK = False
            Trace.WriteLine(ex.ToString)
        Finally
            ' The Finally block runs after an exception as well, so callers always get either a
            ' fully built object or Nothing, never a partial one.
            If Not OK Then
                CurSettings = Nothing
            End If
        End Try

        Return CurSettings

    End Function

    ''' <summary>
    ''' CInt throws on empty, non-numeric or out-of-range text, for example "" or "abc". The throw
    ''' is caught here and the method returns Nothing, which makes BuildAllValues fail. Numeric text
    ''' with a fraction is rounded, so "7.6" becomes 8.
    ''' </summary>
    Private Function BuildControlValues() As ControlSettings

        Dim TempSettings As ControlSettings = Nothing

        Try

            TempSettings = New ControlSettings

            TempSettings.DeviceTimeout = CInt(txtDeviceTimeout.Text)
            TempSettings.TestDelay = CInt(txtTestDelay.Text)
            TempSettings.DelayThreshold = CInt(txtDelayThreshold.Text)
            TempSettings.UDPPort = CInt(txtUDPPort.Text)
            If cboFailsBeforeNotify.SelectedItem Is Nothing Then
                TempSettings.FailsBeforeNotify = Params.Ctrl_DefFailsBeforeNotify
            Else
                ' The fail count is parsed from the selected item's ToString, so the combo items
                ' must show plain integer text.
                TempSettings.FailsBeforeNotify = CInt(cboFailsBeforeNotify.SelectedItem.ToString)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            TempSettings = Nothing
        End Try

        Return TempSettings

    End Function

    Private Function BuildFirePanelValues() As FirePanelSettings

        Dim TempSettings As FirePanelSettings = Nothing

        Try

            TempSettings = New FirePanelSettings

            TempSettings.SendInterval = CInt(txtFireInterval.Text)
            ' The fire panel timeout is read from the same txtDeviceTimeout box as the control
            ' settings, so both sections always get the same value.
            TempSettings.DeviceTimeout = CInt(txtDeviceTimeout.Text)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            TempSettings = Nothing
        End Try

        Return TempSettings

    End Function

    Private Function BuildHeartbeatValues() As HeartbeatSettings

        Dim TempSettings As HeartbeatSettings = Nothing

        Try

            TempSettings = New HeartbeatSettings

            ' IsChecked.Value throws when a check box is in the indeterminate (Nothing) state. The
            ' exception is caught and the section comes back as Nothing; the same holds for every
            ' IsChecked.Value read in this file.
            TempSettings.EnableHB = chkEnableHB.IsChecked.Value
            TempSettings.PingFallback = chkPingFallback.IsChecked.Value
            TempSettings.SendInterval = CInt(txtSendInterval.Text)
            TempSettings.ControlPort = CInt(txtControlPort.Text)
            If cboFailThreshold.SelectedItem Is Nothing Then
                TempSettings.FailThreshold = Params.HB_DefFailThreshold
            Else
                TempSettings.FailThreshold = CInt(cboFailThreshold.SelectedItem.ToString)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            TempSettings = Nothing
        End Try

        Return TempSettings

    End Function

    ''' <summary>
    ''' Reads the general mail fields and then takes one of two security paths, depending on
    ''' m_AllowMailSecure. It chooses whether to send a new password or keep the stored one, and
    ''' fills the mode-specific fields. Only the Alarm and TimeOfDay modes are handled; any other
    ''' mode leaves those fields at their constructor values.
    ''' </summary>
    Private Function BuildMailValues() As MailSettings

        Dim BufferTimeoutText As String
        Dim CurMailCall As Integer
        Dim CurMailCalls As List(Of Integer)
        Dim TempSettings As MailSettings = Nothing

        Try

            TempSettings = New MailSettings

            TempSettings.Enabled = chkMailEnabled.IsChecked.Value
            TempSettings.Domain = txtMailDomain.Text
            TempSettings.FromAddress = txtMailFrom.Text
            TempSettings.ToAddressList = txtMailTo.Text
            TempSettings.Host = txtMailHost.Text
            TempSettings.Port = CInt(txtMailPort.Text)
            TempSettings.ServerTimeout = CInt(txtMailServerTimeout.Text)
            ' Without security-type selection, the SSL check box sets UseSSL directly and
            ' SecureType is fixed at SSL. With it, only SecureType is taken from the combo, and
            ' SynchUseSslFlag is called afterwards instead of reading the check box.
            If m_AllowMailSecure = False Then
                TempSettings.UseSSL = chkMailUseSSL.IsChecked.Value
                TempSettings.SecureType = Enums.SecureMailTypes.SSL
                TempSettings.IgnoreCerts = False
            Else
                If cboMailSecureType.SelectedItem Is Nothing Then
                    TempSettings.SecureType = Params.Mail_DefSecureType
                Else
                    ' ItemVal holds the enum as an Integer, as stored by FillMailSecureType, and
                    ' is cast back to SecureMailTypes here.
                    TempSettings.SecureType = CType(CType(cboMailSecureType.SelectedItem, ItemForList).ItemVal, Enums.SecureMailTypes)
                End If
                TempSettings.SynchUseSslFlag()
                TempSettings.IgnoreCerts = chkMailIgnoreCerts.IsChecked.Value
            End If
            TempSettings.AuthRequired = chkMailAuthRequired.IsChecked.Value
            ' When authentication is off, UserName and Passwd are not assigned and keep their
            ' constructor values.
            If TempSettings.AuthRequired Then
                TempSettings.UserName = txtMailUserName.Text
                ' An unedited password is sent as an empty string with UseCurrentPasswd True, so
                ' whatever the password box holds is only sent after the user has changed it.
                If m_MailPasswdChanged = True Then
                    'Password has been changed so use what was entered
                    TempSettings.UseCurrentPasswd = False
                    TempSettings.Passwd = txtMailPasswd.Password
                Else
                    'Password hasn't been changed so use what is currently in use
                    TempSettings.UseCurrentPasswd = True
                    TempSettings.Passwd = ""
                End If
            End If
            TempSettings.MailMode = GetSelectedMailMode()
            Select Case TempSettings.MailMode
                Case Enums.MailModes.Alarm
                    TempSettings.BufferMultiple = chkMailBufferMultiple.IsChecked.Value
                    BufferTimeoutText = txtMailBufferTimeout.Text
                    ' Unlike the other numeric fields, bad buffer timeout text does not fail the
                    ' section; it falls back to the default value. For example, "abc" gives
                    ' Mail_DefBufferTimeout.
                    If Validation.IsDigitString(BufferTimeoutText) Then
                        TempSettings.BufferTimeout = CInt(BufferTimeoutText)
                    Else
                        TempSettings.BufferTimeout = Params.Mail_DefBufferTimeout
                    End If
                    If m_AllowMailOnNormal Then
                        TempSettings.SendNormal = chkMailSendNormal.IsChecked.Value
                        TempSettings.InitMsg = chkMailInitMsg.IsChecked.Value
                    Else
                        TempSettings.SendNormal = Params.Mail_DefSendNormal
                        TempSettings.InitMsg = Params.Mail_DefInitMsg
                    End If
                ' In time-of-day mode the buffer and initial-message settings revert to their
                ' defaults, while SendNormal comes from the check box even when
                ' m_AllowMailOnNormal is False. A daily schedule becomes a one-element list; for
                ' example, 7:30 PM gives {1170}.
                Case Enums.MailModes.TimeOfDay
                    TempSettings.BufferMultiple = Params.Mail_DefBufferMultiple
                    TempSettings.BufferTimeout = Params.Mail_DefBufferTimeout
                    TempSettings.SendNormal = chkMailSendNormal.IsChecked.Value
                    TempSettings.InitMsg = Params.Mail_DefInitMsg
                    If rbMailHourly.IsChecked.GetValueOrDefault Then
                        CurMailCalls = GetHourlyMailTimes()
                    Else
                        CurMailCall = GetDailyMailTime()
                        CurMailCalls = New List(Of Integer)
                        CurMailCalls.Add(CurMailCall)
                    End If
                    TempSettings.SetMailTimes(CurMailCalls)
            End Select

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            TempSettings = Nothing
        End Try

        Return TempSettings

    End Function

    ''' <summary>
    ''' Reads the MQTT connection, topic, authentication and format settings. Password handling
    ''' follows the same changed or unchanged rule as mail. UseSecure can only become True when
    ''' Params.MQTT_AllowSecure is set.
    ''' </summary>
    Private Function BuildMQTTValues() As MQTTSettings

        Dim TempSettings As MQTTSettings = Nothing

        Try

            TempSettings = New MQTTSettings

            TempSettings.Enabled = chkMQTTEnabled.IsChecked.Value
            TempSettings.InitMsg = chkMQTTInitMsg.IsChecked.Value
            If Params.MQTT_AllowSecure Then
                TempSettings.UseSecure = chkMQTTUseSecure.IsChecked.Value
            Else
                TempSettings.UseSecure = False
            End If
            TempSettings.ServerName = txtMQTTServerName.Text
            TempSettings.ServerPort = CInt(txtMQTTServerPort.Text)
            TempSettings.Topic = txtMQTTTopic.Text
            TempSettings.AuthRequired = chkMQTTAuthRequired.IsChecked.Value
            If TempSettings.AuthRequired Then
                TempSettings.UserName = txtMQTTUserName.Text
                If m_MQTTPasswdChanged = True Then
                    'Password has been changed so use what was entered
                    TempSettings.UseCurrentPasswd = False
                    TempSettings.Passwd = txtMQTTPasswd.Password
                Else
                    'Password hasn't been changed so use what is currently in use
                    TempSettings.UseCurrentPasswd = True
                    TempSettings.Passwd = ""
                End If
            End If
            ' The combo is read only when FillMQTTFormats decided to show it and something is
            ' selected, so a hidden combo never overrides MQTT_DefFormat. Both operands are
            ' evaluated because And does not short-circuit.
            If m_ShowMQTTFormat And cboMQTTMsgFormat.SelectedItem IsNot Nothing Then
                TempSettings.MsgFormat = CType(CType(cboMQTTMsgFormat.SelectedItem, ItemForList).ItemVal, Enums.MQTTFormats)
            Else
                TempSettings.MsgFormat = Params.MQTT_DefFormat
            End If
            ' When area IDs are not allowed, AreaID keeps its constructor value.
            If m_AllowAreaID Then TempSettings.AreaID = Trim(txtMQTTAreaID.Text)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            TempSettings = Nothing
        End Try

        Return TempSettings

    End Function

    ''' <summary>
    ''' Produces at most one relay item, and only when an IP address was entered; a blank address
    ''' leaves Items empty. If the address is filled in but the port or relay number is not numeric,
    ''' CInt throws and the section fails.
    ''' </summary>
    Private Function BuildRelayValues() As RelaySettings

        Dim CurAddress As String
        Dim CurRelayItem As RelayItem
        Dim TempSettings As RelaySettings = Nothing

        Try

            TempSettings = New RelaySettings

            TempSettings.ManualReset = chkRelayManual.IsChecked.Value
            CurAddress = Trim(txtRelayIP.Text)
            If CurAddress.Length > 0 Then
                CurRelayItem = New RelayItem
                CurRelayItem.IPAddr = CurAddress
                CurRelayItem.Port = CInt(txtRelayPort.Text)
                'Subtract 1 to convert from 1-based to 0-based
                CurRelayItem.RelayNum = CInt(txtRelayNum.Text) - 1
                TempSettings.Items.Add(CurRelayItem)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            TempSettings = Nothing
        End Try

        Return TempSettings

    End Function

    ''' <summary>
    ''' Reads the log level and the optional status and initial-message settings, then gathers the
    ''' addresses from the generated rows in m_LogCtrls. Blank rows are skipped, and rows whose box
    ''' is unchecked are still kept with Enabled False. If SetAddressList rejects the list, the
    ''' section becomes Nothing. If m_LogCtrls was never created, the address list is not set at
    ''' all.
    ''' </summary>
    Private Function BuildSyslogValues() As SyslogSettings

        Dim CurAddress As String
        Dim CurEnabled As Boolean
        Dim CurSyslogAddress As SyslogAddress
        Dim CurSyslogList As List(Of SyslogAddress)
        Dim TempSettings As SyslogSettings

        Try

            TempSettings = New SyslogSettings
            CurSyslogList = New List(Of SyslogAddress)

            If cboSyslogLevel.SelectedItem Is Nothing Then
                TempSettings.LogLevel = Params.Syslog_DefLogLevel
            Else
                TempSettings.LogLevel = CType(CType(cboSyslogLevel.SelectedItem, ItemForList).ItemVal, Enums.LogLevels)
            End If
            If m_AllowSyslogOps Then
                TempSettings.InitMsg = chkSyslogInitMsg.IsChecked.Value
                ' An unchecked status box stores StatusTime 0; a checked one requires numeric text
                ' in txtSyslogTime, or CInt throws.
                If chkSyslogStatus.IsChecked.GetValueOrDefault Then
                    TempSettings.StatusTime = CInt(txtSyslogTime.Text)
                Else
                    TempSettings.StatusTime = 0
                End If
            End If

            If m_LogCtrls IsNot Nothing Then
                For Each LogCtrl As LogControls In m_LogCtrls
                    CurAddress = Trim(LogCtrl.EntryBox.Text)
                    CurEnabled = LogCtrl.Toggle.IsChecked.Value
                    If CurAddress.Length > 0 Then
                        CurSyslogAddress = New SyslogAddress
                        CurSyslogAddress.Enabled = CurEnabled
                        CurSyslogAddress.Address = CurAddress
                        CurSyslogList.Add(CurSyslogAddress)
                    End If
                Next LogCtrl
                If TempSettings.SetAddressList(CurSyslogList) = False Then TempSettings = Nothing
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            TempSettings = Nothing
        End Try

        Return TempSettings

    End Function

    ''' <summary>
    ''' Copies the VAlert server, token and timing fields, then adds each channel's text to Channels
    ''' unless Channels.Contains already reports it, so repeated entries are stored once. Every item
    ''' in the list must be a ListBoxItem for the loop's cast to succeed.
    ''' </summary>
    Private Function BuildVAlertValues() As VAlertSettings

        Dim ChannelText As String
        Dim TempItem As ListBoxItem
        Dim TempSettings As VAlertSettings

        Try

            TempSettings = New VAlertSettings

            TempSettings.Enabled = chkVAlertEnabled.IsChecked.Value
            TempSettings.InitMsg = chkVAlertInitMsg.IsChecked.Value
            TempSettings.ServerName = txtVAlertServerName.Text
            TempSettings.Token = txtVAlertToken.Text
            TempSettings.SendTimeout = CInt(txtVAlertSendTimeout.Text)
            TempSettings.BufferTimeout = CInt(txtVAlertBufferTimeout.Text)
            TempSettings.BufferLimit = CInt(txtVAlertBufferLimit.Text)

            For Each TempItem In lstVAlertChannels.Items
                If TempItem.Content Is Nothing Then Continue For
                ChannelText = TempItem.Content.ToString
                If TempSettings.Channels.Contains(ChannelText) = False Then
                    TempSettings.Channels.Add(ChannelText)
                End If
            Next TempItem

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            TempSettings = Nothing
        End Try

        Return TempSettings

    End Function

#End Region

#Region "Build/Fill User Controls"

    ''' <summary>
    ''' Generates Params.Syslog_MaxAddresses rows in GridSyslog, each made of a label, an enable
    ''' check box and an address box. The new controls are saved in a fresh m_LogCtrls list, which
    ''' BuildSyslogValues later reads. Each call creates a new list and adds another full set of
    ''' rows to the grid.
    ''' </summary>
    Private Function CreateLogControls() As Boolean

        Dim AllBinding As System.Windows.Data.Binding
        Dim CheckStyle As Style
        Dim InsertIndex As Integer
        Dim LineIndex As Integer
        Dim NewCheck As CheckBox
        Dim NewDesc As Label
        Dim NewRowDefinition As RowDefinition
        Dim NewText As TextBox
        Dim TextStyle As Style
        Dim TempLogControls As LogControls
        Dim OK As Boolean

        Try

            'set up space for the new controls
            m_LogCtrls = New List(Of LogControls)

            'get our standard styles
            CheckStyle = CType(Me.FindResource("MiddleCheckBoxStyle"), Style)
            TextStyle = CType(Me.FindResource("ControlStyle"), Style)

            For LineIndex = 1 To Params.Syslog_MaxAddresses

                'build a combined set of controls
                'index them 0-based to match settings
                TempLogControls = New LogControls
                ' The index is 0-based, while the label text uses the 1-based LineIndex; the first
                ' row is named with 0 and captioned "Syslog Address 1:".
                TempLogControls.Index = LineIndex - 1

                'build a label
                NewDesc = New Label
                NewDesc.Name = "lblSyslog" & CStr(TempLogControls.Index)
                NewDesc.Content = "Syslog Address " & CStr(LineIndex) & ":"
                TempLogControls.Desc = NewDesc

                'build a check box with event handlers
                NewCheck = New CheckBox
                NewCheck.Name = "chkSyslog" & CStr(TempLogControls.Index)
                NewCheck.Style = CheckStyle
                AddHandler NewCheck.Checked, AddressOf SyslogCheckChanged
                AddHandler NewCheck.Unchecked, AddressOf SyslogCheckChanged
                TempLogControls.Toggle = NewCheck

                'build a binding for the text box
                AllBinding = New Windows.Data.Binding
                ' This binding ties the address box's IsEnabled to the check box's IsChecked, so
                ' the entry box is disabled whenever its row is unchecked.
                AllBinding.Source = NewCheck
                AllBinding.Path = New PropertyPath("IsChecked")

                'build an entry box with event handlers
                NewText = New TextBox
                NewText.Name = "txtSyslog" & CStr(TempLogControls.Index)
                NewText.Style = TextStyle
                ' Fifteen characters is the length of the longest dotted IPv4 address,
                ' 255.255.255.255.
                NewText.MaxLength = 15
                NewText.SetBinding(IsEnabledProperty, AllBinding)
                AddHandler NewText.TextChanged, AddressOf SyslogTextChanged
                AddHandler NewText.PreviewKeyDown, AddressOf IPAddress_PreviewKeyDown
                AddHandler NewText.PreviewTextInput, AddressOf IPAddress_PreviewTextInput
                TempLogControls.EntryBox = NewText

                'Save control to our list
                m_LogCtrls.Add(TempLogControls)

                'insert a new row before the line with the defaults in it
                InsertIndex = GridSyslog.RowDefinitions.Count - 1
                NewRowDefinition = New RowDefinition
                NewRowDefinition.Height = New GridLength(0, GridUnitType.Auto)
                ' Each new row is inserted just before the last row definition. For example, a
                ' grid with 3 rows gets its new rows at indexes 2, 3, 4 and so on. Children keep
                ' their Grid.Row numbers when rows are inserted, so the defaults button ends up in
                ' a generated row until the Finally block moves it back to the last row. That move
                ' also happens after a failure.
                GridSyslog.RowDefinitions.Insert(InsertIndex, NewRowDefinition)

                'put in controls and set position via attached properties
                GridSyslog.Children.Add(NewDesc)
                NewDesc.SetValue(Grid.ColumnProperty, 0)
                NewDesc.SetValue(Grid.RowProperty, InsertIndex)
                GridSyslog.Children.Add(NewCheck)
                NewCheck.SetValue(Grid.ColumnProperty, 1)
                NewCheck.SetValue(Grid.RowProperty, InsertIndex)
                GridSyslog.Children.Add(NewText)
                NewText.SetValue(Grid.ColumnProperty, 2)
                NewText.SetValue(Grid.RowProperty, InsertIndex)
            Next LineIndex

            OK = True

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            OK = False
        Finally
            'move default buttons
            cmdDefaultsSyslog.SetValue(Grid.RowProperty, GridSyslog.RowDefinitions.Count - 1)
        End Try

        Return OK

    End Function

    ''' <summary>
    ''' Fills the mail security combo in the fixed order None, SSL, TLS, STARTTLS_IF_AVAIL,
    ''' STARTTLS_REQUIRED. None, SSL and the configured default are always offered; the other types
    ''' appear only if they are in Params.Mail_AllSecureTypes. Any type whose description comes back
    ''' blank is left out. The Finally block selects the default entry even when filling fails.
    ''' </summary>
    Private Function FillMailSecureType() As Boolean

        Dim CurValue As Enums.SecureMailTypes
        Dim IncludeBestFit As Boolean
        Dim Limited As List(Of Enums.SecureMailTypes)
        Dim LimitDefault As Enums.SecureMailTypes
        Dim LimitedCheck As List(Of Enums.SecureMailTypes)
        Dim TempDesc As String
        Dim OK As Boolean

        Try

            OK = True

            'get our allowed list and also the default
            Limited = Params.Mail_AllSecureTypes
            LimitDefault = Params.Mail_DefSecureType

            'set up a list for canonical sequence
            LimitedCheck = New List(Of Enums.SecureMailTypes)
            LimitedCheck.Add(Enums.SecureMailTypes.None)
            LimitedCheck.Add(Enums.SecureMailTypes.SSL)
            LimitedCheck.Add(Enums.SecureMailTypes.TLS)
            LimitedCheck.Add(Enums.SecureMailTypes.STARTTLS_IF_AVAIL)
            LimitedCheck.Add(Enums.SecureMailTypes.STARTTLS_REQUIRED)

            'See if we can incorporate best fit
            If Limited IsNot Nothing AndAlso
                (Limited.Contains(Enums.SecureMailTypes.STARTTLS_IF_AVAIL) And
                Limited.Contains(Enums.SecureMailTypes.STARTTLS_REQUIRED)) Then
                IncludeBestFit = True
            End If

            cboMailSecureType.Items.Clear()
            For Each CurValue In LimitedCheck
                TempDesc = String.Empty
                If CurValue = Enums.SecureMailTypes.None Or CurValue = LimitDefault Or CurValue = Enums.SecureMailTypes.SSL Then
                    'Always keep None, the default value, or SSL since it was previously the default
                    TempDesc = ValueConverters.SecureMailTypeDesc(CurValue, IncludeBestFit)
                ElseIf Limited IsNot Nothing AndAlso Limited.Contains(CurValue) Then
                    'Only included if in our current enumeration
                    TempDesc = ValueConverters.SecureMailTypeDesc(CurValue, IncludeBestFit)
                End If
                If Not String.IsNullOrWhiteSpace(TempDesc) Then
                    cboMailSecureType.Items.Add(New ItemForList(CInt(CurValue), TempDesc))
                End If
            Next CurValue

        Catch ex As Exception
            OK = False
            Trace.WriteLine(ex.ToString)
        Finally
            SelectDefaultMailSecureType()
        End Try

        Return OK

    End Function

    ''' <summary>
    ''' Lists the available MQTT formats in the order STP, VAlert and decides whether the format
    ''' choice is shown. It is shown for two or more formats, or for a single format that is not
    ''' MQTT_DefFormat. For example, if only the default format is available, the label and combo
    ''' are collapsed and BuildMQTTValues uses the default.
    ''' </summary>
    Private Function FillMQTTFormats() As Boolean

        Dim Available As List(Of Enums.MQTTFormats)
        Dim LimitedCheck As List(Of Enums.MQTTFormats)
        Dim OK As Boolean
        Dim TempValue As Enums.MQTTFormats

        Try

            OK = True
            ' The flag is reset first, so an exception before the count checks leaves the combo
            ' hidden; the Finally block still selects the default and applies the visibility.
            m_ShowMQTTFormat = False
            Available = Params.MQTT_AvailFormats

            'set up a list for canonical sequence
            LimitedCheck = New List(Of Enums.MQTTFormats)
            LimitedCheck.Add(Enums.MQTTFormats.STP)
            LimitedCheck.Add(Enums.MQTTFormats.VAlert)

            cboMQTTMsgFormat.Items.Clear()
            For Each TempValue In LimitedCheck
                If Available IsNot Nothing AndAlso Available.Contains(TempValue) Then
                    cboMQTTMsgFormat.Items.Add(New ItemForList(CInt(TempValue), ValueConverters.MQTTFormatDesc(TempValue)))
                End If
            Next TempValue

            If cboMQTTMsgFormat.Items.Count > 1 Then
                'More than one item in list, show
                m_ShowMQTTFormat = True
            ElseIf cboMQTTMsgFormat.Items.Count = 1 AndAlso
                CType(cboMQTTMsgFormat.Items(0), ItemForList).ItemVal <> Params.MQTT_DefFormat Then
                'Only one item in list and it is not our default, show
                m_ShowMQTTFormat = True
            End If

        Catch ex As Exception
            OK = False
            Trace.WriteLine(ex.ToString)
        Finally
            SelectDefaultMQTTFormat()
            If m_ShowMQTTFormat Then
                lblMQTTMsgFormat.Visibility = Windows.Visibility.Visible
                cboMQTTMsgFormat.Visibility = Windows.Visibility.Visible
            Else
                lblMQTTMsgFormat.Visibility = Windows.Visibility.Collapsed
                cboMQTTMsgFormat.Visibility = Windows.Visibility.Collapsed
            End If
        End Try

        Return OK

    End Function

#End Region

#Region "Get Selected Mail Times"

    ''' <summary>
    ''' Converts the 12-hour selection into minutes after midnight, defaulting to 0:00 AM for any
    ''' combo with no selection. Hour 12 maps to 0 in AM and 12 in PM; other PM hours add 12.
    ''' Examples: 12:00 AM gives 0, 12:15 PM gives 735, and 7:30 PM gives 19 * 60 + 30 = 1170. Any
    ''' exception returns 0, because MinuteOfDay is only assigned at the end.
    ''' </summary>
    Private Function GetDailyMailTime() As Integer

        Dim CurHour As Integer
        Dim CurHourVal As Integer
        Dim CurMinutes As Integer
        Dim CurPeriod As TimePeriods
        Dim MinuteOfDay As Integer

        Try

            'default to hour zero, minute zero, AM
            CurHour = 0
            CurMinutes = 0
            CurPeriod = TimePeriods.AM

            If cboMailHours.SelectedItem IsNot Nothing Then
                CurHour = CInt(cboMailHours.SelectedItem.ToString)
            End If
            If cboMailMinutes.SelectedItem IsNot Nothing Then
                CurMinutes = CInt(cboMailMinutes.SelectedItem.ToString)
            End If
            If cboMailPeriod.SelectedItem IsNot Nothing Then
                CurPeriod = CType(CType(cboMailPeriod.SelectedItem, ItemForList).ItemVal, TimePeriods)
            End If

            'Convert 12 hour time to military
            If CurHour = 12 Then
                If CurPeriod = TimePeriods.AM Then
                    CurHourVal = 0
                Else
                    CurHourVal = 12
                End If
            Else
                If CurPeriod = TimePeriods.AM Then
                    CurHourVal = CurHour
                Else
                    CurHourVal = CurHour + 12
                End If
            End If

            'return in minutes
            MinuteOfDay = (CurHourVal * 60) + CurMinutes

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return MinuteOfDay

    End Function

    Private Function GetHourlyMailTimes() As List(Of Integer)

        Dim TempList As List(Of Integer)

        ' The hourly times are the List(Of Integer) kept in txtMultiMailTimes.Tag, and the same
        ' list object is returned. An empty Tag gives an empty list. A Tag of any other type makes
        ' the cast throw here, and BuildMailValues catches it and returns Nothing.
        If txtMultiMailTimes.Tag Is Nothing Then
            TempList = New List(Of Integer)
        Else
            TempList = CType(txtMultiMailTimes.Tag, List(Of Integer))
        End If

        Return TempList

    End Function

#End Region

End Class
