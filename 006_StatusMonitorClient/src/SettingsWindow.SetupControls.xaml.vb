' Loads the stored settings into the settings window's controls. SetupControls runs first: it
' shows or hides controls according to feature flags, fills the fixed combo boxes, sets text
' lengths and range labels, then passes each settings section to its own setup function. A missing
' section is replaced by a freshly constructed settings object, and any failed step turns the
' overall result False without stopping the rest. SetupMailControls always finishes by calling
' SetupForMailMode, which shows or hides mail controls for the selected mode. SetupControlsForTest
' locks the window while a test runs and leaves only the tab that started it enabled.
#Region "Imports"
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports Nortavio.LogWriters
Imports MonitorContracts
Imports MonitorGlobals
Imports MonitorSupport
Imports System.ServiceProcess
Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.ListCtrlComboValues

#End Region

Partial Class SettingsWindow
    Inherits Window

#Disable Warning IDE0060 ' Remove unused parameter
    ''' <summary>
    ''' The order matters: the combo boxes are filled before the section setup functions try to
    ''' select stored values in them. Returns False if any section is missing or any sub-setup
    ''' reports a failure, but keeps going so every tab is still populated. Returns False if an
    ''' exception is thrown, and the exception is traced.
    ''' </summary>
    Private Function SetupControls() As Boolean

        Try
            Dim Result As Boolean = True

            ' Auto start is only offered when the proxy is not remote, so the registry is read
            ' only in that case and the hidden checkbox is never touched otherwise.
            m_AllowAutoStart = Not Me.Proxy.IsRemote
            If Not m_AllowAutoStart Then
                lblAutoStart.Visibility = Windows.Visibility.Hidden
                chkAutoStart.Visibility = Windows.Visibility.Hidden
            End If

            ' A missing "AutoStart" registry value defaults to True, so the box starts checked on
            ' a machine that has never saved it.
            If m_AllowAutoStart Then chkAutoStart.IsChecked = RegSettings.GetBoolFromReg("AutoStart", True)
            TabVAlert.Header = "V-Alert"
            lblVAlertEnabled.Content = String.Format("Enable {0}:", "V-Alert")

            ' Exactly one of the two mail security layouts is visible: either the single SSL
            ' checkbox, or the secure type combo together with the ignore certificates checkbox.
            If m_AllowMailSecure Then
                lblMailUseSSL.Visibility = Windows.Visibility.Collapsed
                chkMailUseSSL.Visibility = Windows.Visibility.Collapsed
                lblMailSecureType.Visibility = Windows.Visibility.Visible
                cboMailSecureType.Visibility = Windows.Visibility.Visible
                lblMailIgnoreCerts.Visibility = Windows.Visibility.Visible
                chkMailIgnoreCerts.Visibility = Windows.Visibility.Visible
            Else
                lblMailUseSSL.Visibility = Windows.Visibility.Visible
                chkMailUseSSL.Visibility = Windows.Visibility.Visible
                lblMailSecureType.Visibility = Windows.Visibility.Collapsed
                cboMailSecureType.Visibility = Windows.Visibility.Collapsed
                lblMailIgnoreCerts.Visibility = Windows.Visibility.Collapsed
                chkMailIgnoreCerts.Visibility = Windows.Visibility.Collapsed
            End If
            ' This block and the ones below only collapse controls when a feature is not allowed,
            ' so when the feature is allowed the controls keep whatever visibility they already
            ' had.
            If Not m_AllowMailSchedule Then
                lblMailMode.Visibility = Windows.Visibility.Collapsed
                cboMailMode.Visibility = Windows.Visibility.Collapsed
            End If

            If Not m_AllowSyslogOps Then
                lblSyslogInitMsg.Visibility = Windows.Visibility.Collapsed
                chkSyslogInitMsg.Visibility = Windows.Visibility.Collapsed
                lblSyslogStatus.Visibility = Windows.Visibility.Collapsed
                chkSyslogStatus.Visibility = Windows.Visibility.Collapsed
                lblSyslogTime.Visibility = Windows.Visibility.Collapsed
                txtSyslogTime.Visibility = Windows.Visibility.Collapsed
            End If

            If Not m_AllowFirePanel Then
                lblFireInterval.Visibility = Windows.Visibility.Collapsed
                txtFireInterval.Visibility = Windows.Visibility.Collapsed
            End If

            If Not m_AllowAreaID Then
                lblMQTTAreaID.Visibility = Windows.Visibility.Collapsed
                txtMQTTAreaID.Visibility = Windows.Visibility.Collapsed
            End If

            If Not Params.MQTT_AllowSecure Then
                lblMQTTUseSecure.Visibility = Windows.Visibility.Collapsed
                chkMQTTUseSecure.Visibility = Windows.Visibility.Collapsed
            End If

            'Fill various combo boxes
            If Not FillMQTTFormats() Then Result = False

            'populate the fails before notify combo box
            Dim MinFailBeforeNotify As Integer = Params.Ctrl_MinFailsBeforeNotify
            ' The range is inclusive. For example, a minimum of 1 and a maximum of 5 gives items 1
            ' through 5. Index 0 selects the minimum as a placeholder until SetupTestControls
            ' selects the stored value.
            For Idx As Integer = MinFailBeforeNotify To Params.Ctrl_MaxFailsBeforeNotify
                cboFailsBeforeNotify.Items.Add(Idx)
            Next
            ' If the minimum is greater than the maximum, the loop adds nothing, and setting index
            ' 0 on the empty list would throw into the Catch block.
            cboFailsBeforeNotify.SelectedIndex = 0

            'populate the fail count threshold combo box
            For Idx As Integer = Params.HB_MinFailThreshold To Params.HB_MaxFailThreshold
                cboFailThreshold.Items.Add(Idx)
            Next
            cboFailThreshold.SelectedIndex = 0

            'Fill in the hours combo box
            For Idx As Integer = 1 To 12
                ' Items.Add returns the new item's index, so hour 12 lands at index 11 and becomes
                ' the default hour.
                Dim ItemIdx As Integer = cboMailHours.Items.Add(Idx)
                If Idx = 12 Then cboMailHours.SelectedIndex = ItemIdx
            Next

            'Fill in the minutes combo box
            Dim CurVal As String
            ' Minutes are added as two-digit strings "00" to "59". For example, 5 becomes "05" and
            ' 42 becomes "42". The items are strings, not integers, so any code that matches a
            ' minute must compare text.
            For Idx As Integer = 0 To 59
                If Idx < 10 Then
                    CurVal = String.Format("0{0}", Idx)
                Else
                    CurVal = CStr(Idx)
                End If
                cboMailMinutes.Items.Add(CurVal)
            Next
            cboMailMinutes.SelectedIndex = 0

            cboMailPeriod.Items.Clear()
            ' The AM and PM items carry the values 0 and 1, so code that reads the period uses the
            ' item value rather than the display text.
            cboMailPeriod.Items.Add(New ItemForList(0, "AM"))
            cboMailPeriod.Items.Add(New ItemForList(1, "PM"))
            cboMailPeriod.SelectedIndex = 0

            'Fill the logging levels into the combo box
            Dim LogLevels() As Integer = [Enum].GetValues(GetType(Enums.LogLevels))
            ' Each log level becomes an ItemForList item holding the enum value and showing the
            ' enum name. The level equal to Params.Syslog_DefLogLevel becomes the selection. If no
            ' level matches that default, nothing is selected here.
            If LogLevels.Length > 0 Then
                For Idx As Integer = 0 To LogLevels.Length - 1
                    Dim CurLevelValue As Enums.LogLevels = CType(LogLevels(Idx), Enums.LogLevels)
                    Dim CurLevelName As String = [Enum].GetName(GetType(Enums.LogLevels), CurLevelValue)
                    Dim ItemIdx As Integer = cboSyslogLevel.Items.Add(New ItemForList(CurLevelValue, CurLevelName))
                    ' Items.Add returns the index of the new item, which is then used for the
                    ' selection.
                    If ItemIdx >= 0 Then
                        If CurLevelValue = Params.Syslog_DefLogLevel Then
                            cboSyslogLevel.SelectedIndex = ItemIdx
                        End If
                    End If
                Next
            End If

            cboMailMode.Items.Clear()
            ' The "Failures" text maps to MailModes.Daily, so the value that is stored and
            ' compared is Daily even though the user sees "Failures".
            cboMailMode.Items.Add(New ItemForList(Enums.MailModes.Daily, "Failures"))
            cboMailMode.Items.Add(New ItemForList(Enums.MailModes.Schedule, "Schedule"))
            cboMailMode.SelectedIndex = 0

            ' Like FillMQTTFormats, a failed fill only clears Result. Setup continues, and
            ' SetupMailControls later falls back to a default secure type if the stored one cannot
            ' be selected.
            If Not FillMailSecureType() Then Result = False

            chkAlarmNotify.IsChecked = RegSettings.GetBoolFromReg("AlarmNotifications", True)
            chkTrayNotify.IsChecked = RegSettings.GetBoolFromReg("TrayNotifications", True)
            chkShowWindowFail.IsChecked = RegSettings.GetBoolFromReg("ShowWindowOnFail", True)

            'set the maximum length of the port entry text boxes
            Dim MaxPortLen As Integer = CStr(StatusMonitor.Support.PortRange.MAX_PORT).Length
            txtUDPPort.MaxLength = MaxPortLen
            txtControlPort.MaxLength = MaxPortLen
            txtMailPort.MaxLength = MaxPortLen
            txtRelayPort.MaxLength = MaxPortLen
            txtMQTTServerPort.MaxLength = MaxPortLen

            'Set max length for time fields
            txtDeviceTimeout.MaxLength = CStr(Params.Ctrl_MaxDeviceTimeout).Length
            txtTestDelay.MaxLength = CStr(Params.Ctrl_MaxTestDelay).Length
            txtDelayThreshold.MaxLength = CStr(Params.Ctrl_MaxDelayThreshold).Length
            txtSendInterval.MaxLength = CStr(Params.HB_MaxSendInterval).Length
            txtMailServerTimeout.MaxLength = CStr(Params.Mail_MaxServerTimeout).Length
            txtMailBufferTimeout.MaxLength = CStr(Params.Mail_MaxBufferTimeout).Length
            txtSyslogTime.MaxLength = CStr(Params.Syslog_MaxStatusTime).Length
            txtRelayIP.MaxLength = 15
            txtRelayNum.MaxLength = CStr(Params.Relay_MaxCount).Length
            txtVAlertSendTimeout.MaxLength = CStr(Params.VAlert_MaxSendTimeout).Length
            txtVAlertBufferTimeout.MaxLength = CStr(Params.VAlert_MaxBufferTimeout).Length
            txtVAlertBufferLimit.MaxLength = CStr(Params.VAlert_MaxBufferLimit).Length
            txtFireInterval.MaxLength = CStr(Params.FirePanel_MaxInterval).Length
            ' A configured area length of zero or less falls back to a fixed 30 characters.
            If Params.MQTT_MaxAreaLength > 0 Then
                txtMQTTAreaID.MaxLength = Params.MQTT_MaxAreaLength
            Else
                txtMQTTAreaID.MaxLength = 30
            End If

            'Set labels that bridge the ranges of the text boxes
            lblDeviceTimeout.Content = $"Device Timeout ({Params.Ctrl_MinDeviceTimeout} - {Params.Ctrl_MaxDeviceTimeout} secs):"
            lblTestDelay.Content = $"Delay Between Tests ({Params.Ctrl_MinTestDelay} - {Params.Ctrl_MaxTestDelay} secs):"
            lblDelayThreshold.Content = $"Ignore Delay Threshold ({Params.Ctrl_MinDelayThreshold} - {Params.Ctrl_MaxDelayThreshold} secs):"
            lblSendInterval.Content = $"Send Interval ({Params.HB_MinSendInterval} - {Params.HB_MaxSendInterval} secs):"
            lblMailServerTimeout.Content = $"Server Timeout ({Params.Mail_MinServerTimeout} - {Params.Mail_MaxServerTimeout} secs):"
            lblMailBufferTimeout.Content = $"Buffer Timeout ({Params.Mail_MinBufferTimeout} - {Params.Mail_MaxBufferTimeout} secs):"
            ' The relay number always starts at 1 here; only its upper end comes from Params.
            lblRelayNum.Content = $"Relay Number (1 - {Params.Relay_MaxCount}):"
            lblVAlertSendTimeoutRange.Content = $"({Params.VAlert_MinSendTimeout} - {Params.VAlert_MaxSendTimeout} secs)"
            lblVAlertBufferTimeoutRange.Content = $"({Params.VAlert_MinBufferTimeout} - {Params.VAlert_MaxBufferTimeout} secs)"
            lblVAlertBufferLimitRange.Content = $"({Params.VAlert_MinBufferLimit} - {Params.VAlert_MaxBufferLimit} alerts)"
            lblFireInterval.Content = $"Fire Panel Interval ({Params.FirePanel_MinInterval} - {Params.FirePanel_MaxInterval} secs):"

            ' Preview handlers run before the text box accepts a key or text, which lets them
            ' filter what can be typed into the relay IP box.
            AddHandler txtRelayIP.PreviewKeyDown, AddressOf IPAddress_PreviewKeyDown
            AddHandler txtRelayIP.PreviewTextInput, AddressOf IPAddress_PreviewTextInput

            'get the control data
            Dim TempCtrl As Settings.ControlSettings
            ' When a section is missing, Result is set False, but a default-constructed object
            ' still fills the tab so no control is left empty. Each section below follows this
            ' same pattern.
            If AllSettings.Ctrl Is Nothing Then
                Result = False
                TempCtrl = New Settings.ControlSettings
            Else
                TempCtrl = AllSettings.Ctrl
            End If
            If Not SetupTestControls(TempCtrl) Then Result = False

            'get the firepanel data
            Dim TempFire As Settings.FirePanelSettings
            If AllSettings.FirePanel Is Nothing Then
                Result = False
                TempFire = New Settings.FirePanelSettings
            Else
                TempFire = AllSettings.FirePanel
            End If
            If Not SetupFirePanelControls(TempFire) Then Result = False

            'get the heartbeat data
            Dim TempHB As Settings.HeartbeatSettings
            If AllSettings.Heartbeat Is Nothing Then
                Result = False
                TempHB = New Settings.HeartbeatSettings
            Else
                TempHB = AllSettings.Heartbeat
            End If
            ' PreserveEnabled is False here, so the heartbeat enable checkbox is loaded from the
            ' stored settings.
            If Not SetupHeartbeatControls(TempHB, False) Then Result = False

            'get the mail data
            Dim TempMail As Settings.MailSettings
            If AllSettings.Mail Is Nothing Then
                Result = False
                TempMail = New Settings.MailSettings
            Else
                TempMail = AllSettings.Mail
            End If
            If Not SetupMailControls(TempMail) Then Result = False

            'get the syslog data
            Dim TempSyslog As Settings.SyslogSettings
            If AllSettings.Syslog Is Nothing Then
                Result = False
                TempSyslog = New Settings.SyslogSettings
            Else
                TempSyslog = AllSettings.Syslog
            End If
            If Not SetupLogControls(TempSyslog) Then Result = False

            'get the relay data
            Dim AllRelays As Settings.RelaySettings
            If AllSettings.Relay Is Nothing Then
                Result = False
                AllRelays = New Settings.RelaySettings
            Else
                AllRelays = AllSettings.Relay
            End If
            If Not SetupRelayControls(AllRelays) Then Result = False

            'get the voice alert data
            Dim AllVAlerts As Settings.VAlertSettings
            If AllSettings.VAlert Is Nothing Then
                Result = False
                AllVAlerts = New Settings.VAlertSettings
            Else
                AllVAlerts = AllSettings.VAlert
            End If
            If Not SetupVAlertControls(AllVAlerts) Then Result = False

            'get the MQTT data
            Dim AllMQTT As Settings.MQTTSettings
            If AllSettings.MQTT Is Nothing Then
                Result = False
                AllMQTT = New Settings.MQTTSettings
            Else
                AllMQTT = AllSettings.MQTT
            End If
            If Not SetupMQTTControls(AllMQTT) Then Result = False

            Return Result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False

        End Try

    End Function
#Enable Warning IDE0060 ' Remove unused parameter

    ''' <summary>
    ''' When Enabled is False, every tab except the one named by SrcTabName is disabled, and all
    ''' buttons are disabled, including OK, Cancel and every Defaults button. When Enabled is True,
    ''' every tab and button is re-enabled whatever SrcTabName holds. For example, Enabled False
    ''' with SrcTabName equal to TabMail.Name leaves only the mail tab usable.
    ''' </summary>
    Private Sub SetupControlsForTest(Enabled As Boolean, SrcTabName As String)

        Try
            'Set the Source tab name to empty to toggle the tab that had the test initiated on it
            'We leave that tab enabled so that the user can still cancel the test
            SrcTabName = If(String.IsNullOrWhiteSpace(SrcTabName), String.Empty, SrcTabName)

            ' A tab is changed when enabling, or when it is not the source tab. The source tab is
            ' skipped only while disabling.
            If Enabled Or Not SrcTabName = TabGeneral.Name Then TabGeneral.IsEnabled = Enabled
            If Enabled Or Not SrcTabName = TabTestControl.Name Then TabTestControl.IsEnabled = Enabled
            If Enabled Or Not SrcTabName = TabMail.Name Then TabMail.IsEnabled = Enabled
            If Enabled Or Not SrcTabName = TabSyslog.Name Then TabSyslog.IsEnabled = Enabled
            If Enabled Or Not SrcTabName = TabRelays.Name Then TabRelays.IsEnabled = Enabled
            If Enabled Or Not SrcTabName = TabVAlert.Name Then TabVAlert.IsEnabled = Enabled
            If Enabled Or Not SrcTabName = TabMQTT.Name Then TabMQTT.IsEnabled = Enabled

            'buttons
            cmdOK.IsEnabled = Enabled
            cmdCancel.IsEnabled = Enabled
            cmdDefaultsGeneral.IsEnabled = Enabled
            cmdDefaultsControl.IsEnabled = Enabled
            cmdDefaultsMail.IsEnabled = Enabled
            cmdDefaultsSyslog.IsEnabled = Enabled
            cmdDefaultsRelay.IsEnabled = Enabled
            cmdDefaultsVAlert.IsEnabled = Enabled
            cmdDefaultsMQTT.IsEnabled = Enabled

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)

        End Try

    End Sub


    ''' <summary>
    ''' Only the send interval is loaded for the fire panel. The function always returns True unless
    ''' the assignment throws.
    ''' </summary>
    Private Function SetupFirePanelControls(ByVal FireValues As Settings.FirePanelSettings) As Boolean

        Try
            Dim Result As Boolean = True

            txtFireInterval.Text = FireValues.SendInterval

            Return Result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Daily mode, shown as "Failures", shows the buffer controls and hides every schedule panel.
    ''' In this mode the send-normal and init-message rows appear only when m_AllowMailOnNormal is
    ''' set. Schedule mode hides the buffer controls, always shows send-normal, hides init-message,
    ''' and shows either the hourly grid or the daily panel. Any other mode value changes nothing. A
    ''' missing tooltip resource makes FindResource throw, which returns False.
    ''' </summary>
    Private Function SetupForMailMode() As Boolean

        Try
            Dim Result As Boolean = True
            Dim CurMode As Enums.MailModes = GetSelectedMailMode()

            Select Case CurMode
                Case Enums.MailModes.Daily
                    lblMailBufferMultiple.Visibility = Windows.Visibility.Visible
                    lblMailBufferTimeout.Visibility = Windows.Visibility.Visible
                    chkMailBufferMultiple.Visibility = Windows.Visibility.Visible
                    txtMailBufferTimeout.Visibility = Windows.Visibility.Visible
                    If m_AllowMailOnNormal Then
                        lblMailSendNormal.Visibility = Windows.Visibility.Visible
                        chkMailSendNormal.Visibility = Windows.Visibility.Visible
                        lblMailInitMsg.Visibility = Windows.Visibility.Visible
                        chkMailInitMsg.Visibility = Windows.Visibility.Visible
                    Else
                        lblMailSendNormal.Visibility = Windows.Visibility.Collapsed
                        chkMailSendNormal.Visibility = Windows.Visibility.Collapsed
                        lblMailInitMsg.Visibility = Windows.Visibility.Collapsed
                        chkMailInitMsg.Visibility = Windows.Visibility.Collapsed
                    End If
                    MailSchedulePanel.Visibility = Windows.Visibility.Collapsed
                    MailDailyPanel.Visibility = Windows.Visibility.Collapsed
                    MailHourlyGrid.Visibility = Windows.Visibility.Collapsed
                    ' The label and checkbox share one tooltip object, and that tooltip is swapped
                    ' per mode so its wording fits the mode.
                    lblMailSendNormal.ToolTip = CType(Me.FindResource("MailSendNormalFailTip"), Controls.ToolTip)
                    chkMailSendNormal.ToolTip = lblMailSendNormal.ToolTip

                Case Enums.MailModes.Schedule
                    lblMailBufferMultiple.Visibility = Windows.Visibility.Collapsed
                    lblMailBufferTimeout.Visibility = Windows.Visibility.Collapsed
                    chkMailBufferMultiple.Visibility = Windows.Visibility.Collapsed
                    txtMailBufferTimeout.Visibility = Windows.Visibility.Collapsed
                    lblMailSendNormal.Visibility = Windows.Visibility.Visible
                    chkMailSendNormal.Visibility = Windows.Visibility.Visible
                    lblMailInitMsg.Visibility = Windows.Visibility.Collapsed
                    chkMailInitMsg.Visibility = Windows.Visibility.Collapsed
                    MailSchedulePanel.Visibility = Windows.Visibility.Visible
                    ' IsChecked is a nullable Boolean. A null value falls to the Else branch, so
                    ' the daily panel is shown.
                    If rbMailHourly.IsChecked Then
                        MailHourlyGrid.Visibility = Windows.Visibility.Visible
                        MailDailyPanel.Visibility = Windows.Visibility.Collapsed
                    Else
                        MailDailyPanel.Visibility = Windows.Visibility.Visible
                        MailHourlyGrid.Visibility = Windows.Visibility.Collapsed
                    End If
                    lblMailSendNormal.ToolTip = CType(Me.FindResource("MailSendNormalSchedTip"), Controls.ToolTip)
                    chkMailSendNormal.ToolTip = lblMailSendNormal.ToolTip

            End Select

            Return Result

        Catch ex As Exception
            Dim Result As Boolean = False
            Trace.WriteLine(ex.ToString)
            Return Result

        End Try

    End Function


#Disable Warning IDE0060 ' Remove unused parameter
    ''' <summary>
    ''' When PreserveEnabled is True, the enable checkbox keeps its current state and only the other
    ''' heartbeat values are reloaded.
    ''' </summary>
    Private Function SetupHeartbeatControls(ByVal HBValues As Settings.HeartbeatSettings, ByVal PreserveEnabled As Boolean) As Boolean

        Try
            Dim Result As Boolean = True

            If Not PreserveEnabled Then chkEnableHB.IsChecked = HBValues.EnableHB
            chkPingFallback.IsChecked = HBValues.PingFallback
            txtSendInterval.Text = HBValues.SendInterval
            txtControlPort.Text = HBValues.ControlPort

            ' Fails when the stored threshold is not among the items, for example a value outside
            ' the HB minimum and maximum that the combo was filled with.
            If Not ComboCtrl.SelectComboValue(cboFailThreshold, HBValues.FailThreshold) Then Result = False

            Return Result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False

        End Try

    End Function
#Enable Warning IDE0060 ' Remove unused parameter

    ''' <summary>
    ''' Loads the syslog level, the init message flag, the status timer and each address row.
    ''' Finally runs SetSyslogTestAllowed on every path, including after an exception.
    ''' </summary>
    Private Function SetupLogControls(ByVal LogValues As Settings.SyslogSettings) As Boolean

        Try
            Dim Result As Boolean = True

            If Not ComboCtrl.SelectComboByValue(cboSyslogLevel, LogValues.LogLevel) Then Result = False
            chkSyslogInitMsg.IsChecked = LogValues.InitMsg
            ' A status time of zero or less means periodic status is off. The box still shows the
            ' default time so that checking the box later starts from a valid value. For example,
            ' StatusTime 0 gives an unchecked box and Params.Syslog_DefStatusTime in the text.
            If LogValues.StatusTime > 0 Then
                chkSyslogStatus.IsChecked = True
                txtSyslogTime.Text = LogValues.StatusTime
            Else
                chkSyslogStatus.IsChecked = False
                txtSyslogTime.Text = Params.Syslog_DefStatusTime
            End If

            ' Each row of controls is matched to an address by its Index. Rows past the end of the
            ' list, and rows whose list entry is Nothing, are cleared and unchecked. For example,
            ' 2 addresses and 4 rows fill rows 0 and 1 and clear rows 2 and 3.
            If m_LogCtrls IsNot Nothing Then
                Dim TempAddrList As List(Of Settings.SyslogAddress) = LogValues.GetAddressList
                Dim CurAddress As Settings.SyslogAddress
                For Each CurCtrls As LogControls In m_LogCtrls
                    If TempAddrList.Count > CurCtrls.Index Then
                        CurAddress = TempAddrList(CurCtrls.Index)
                    Else
                        CurAddress = Nothing
                    End If

                    If CurAddress Is Nothing Then
                        CurCtrls.Toggle.IsChecked = False
                        CurCtrls.EntryBox.Text = ""
                    Else
                        CurCtrls.Toggle.IsChecked = CurAddress.Enabled
                        CurCtrls.EntryBox.Text = CurAddress.Address
                    End If
                Next
            End If

            Return Result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False

        Finally
            SetSyslogTestAllowed()

        End Try

    End Function


#Disable Warning IDE0060 ' Remove unused parameter
    ''' <summary>
    ''' Result is declared outside the Try block so that the Finally block can clear it after
    ''' SetupForMailMode runs. The daily radio button is checked first, and only switches to hourly
    ''' when the stored schedule holds more than one time.
    ''' </summary>
    Private Function SetupMailControls(ByVal MailValues As Settings.MailSettings) As Boolean

        Dim Result As Boolean

        Try
            Result = True
            Dim CanSetupDaily As Boolean = True

            Dim CanSetupHourly As Boolean = True
            Dim CurMailHour As Integer

            'always start off in daily mode
            rbMailDaily.IsChecked = True

            txtMailDomain.Text = MailValues.Domain
            txtMailFrom.Text = MailValues.FromAddress
            txtMailTo.Text = MailValues.ToAddressList
            txtMailHost.Text = MailValues.Host
            txtMailPort.Text = MailValues.Port
            txtMailServerTimeout.Text = MailValues.ServerTimeout
            txtMailBufferTimeout.Text = MailValues.BufferTimeout
            chkMailEnabled.IsChecked = MailValues.Enabled
            chkMailUseSSL.IsChecked = MailValues.UseSSL
            chkMailIgnoreCerts.IsChecked = MailValues.IgnoreCerts

            'Handle selecting the appropriate secure type
            If Not ComboCtrl.SelectComboByValue(cboMailSecureType, MailValues.SecureType) Then
                Result = False
                SelectDefaultMailSecureType()
            End If

            chkMailAuthRequired.IsChecked = MailValues.AuthRequired
            chkMailBufferMultiple.IsChecked = MailValues.BufferMultiple
            chkMailSendNormal.IsChecked = MailValues.SendNormal
            chkMailInitMsg.IsChecked = MailValues.InitMsg

            If MailValues.AuthRequired Then
                txtMailUserName.Text = MailValues.UserName
                ' When the current password is to be kept, the password box shows USE_CURRENT_TAG
                ' rather than a password, so the real password is not placed in the control.
                If MailValues.UseCurrentPasswd Then
                    txtMailPasswd.Password = USE_CURRENT_TAG
                Else
                    txtMailPasswd.Password = MailValues.Passwd
                End If
            Else
                ' Without authentication, both credential fields are blanked so that values from
                ' an earlier load do not remain.
                txtMailUserName.Text = ""
                txtMailPasswd.Password = ""
            End If

            ' When scheduling is not allowed, Daily is forced whatever mode is stored, and no
            ' stored mail times are read.
            If Not m_AllowMailSchedule Then
                If Not ComboCtrl.SelectComboByValue(cboMailMode, Enums.MailModes.Daily) Then Result = False
            Else
                If Not ComboCtrl.SelectComboByValue(cboMailMode, MailValues.MailMode) Then Result = False
                ' One stored time fills the daily panel with that hour. More than one time
                ' switches to hourly and fills the grid from the list. No times leaves both panels
                ' to the defaults below.
                If GetSelectedMailMode() = Enums.MailModes.Schedule Then
                    Dim AllMailTimes As List(Of Integer) = MailValues.GetMailTimes
                    If AllMailTimes.Count = 1 Then
                        CurMailHour = AllMailTimes(0)
                        If SetDailyMailTime(CurMailHour) Then
                            CanSetupDaily = False
                        Else
                            Result = False
                        End If
                    ElseIf AllMailTimes.Count > 1 Then
                        rbMailHourly.IsChecked = True
                        If SetHourlyMailTimes(AllMailTimes) Then
                            CanSetupHourly = False
                        Else
                            Result = False
                        End If
                    End If
                End If
            End If

            ' Whichever panel was not filled from the settings gets defaults: daily hour 0, or
            ' hourly from Nothing. For example, three stored times fill the hourly grid, and the
            ' daily panel gets hour 0.
            If CanSetupDaily Then
                If Not SetDailyMailTime(0) Then Result = False
            End If
            If CanSetupHourly Then
                If Not SetHourlyMailTimes(Nothing) Then Result = False
            End If

        Catch ex As Exception
            Result = False
            Trace.WriteLine(ex.ToString)

        Finally
            ' This runs on every path, including after an exception, so control visibility always
            ' matches the mode selected above.
            If Not SetupForMailMode() Then Result = False

        End Try

        Return Result

    End Function
#Enable Warning IDE0060 ' Remove unused parameter


    ''' <summary>
    ''' Secure MQTT is forced off when Params.MQTT_AllowSecure is False, matching the checkbox that
    ''' SetupControls hid. Credentials follow the same rule as mail: the username and password are
    ''' shown only when authentication is required, and USE_CURRENT_TAG is shown in place of a kept
    ''' password.
    ''' </summary>
    Private Function SetupMQTTControls(obj As Settings.MQTTSettings) As Boolean

        Try
            Dim Result As Boolean = True

            chkMQTTEnabled.IsChecked = obj.Enabled
            chkMQTTInitMsg.IsChecked = obj.InitMsg
            If Params.MQTT_AllowSecure Then
                chkMQTTUseSecure.IsChecked = obj.UseSecure
            Else
                chkMQTTUseSecure.IsChecked = False
            End If
            chkMQTTAuthRequired.IsChecked = obj.AuthRequired

            txtMQTTServerName.Text = obj.ServerName
            txtMQTTServerPort.Text = obj.ServerPort
            txtMQTTTopic.Text = obj.Topic
            txtMQTTAreaID.Text = obj.AreaID

            If obj.AuthRequired Then
                txtMQTTUserName.Text = obj.UserName
                If obj.UseCurrentPasswd Then
                    txtMQTTPasswd.Password = USE_CURRENT_TAG
                Else
                    txtMQTTPasswd.Password = obj.Passwd
                End If
            Else
                txtMQTTUserName.Text = ""
                txtMQTTPasswd.Password = ""
            End If

            'Handle selecting the appropriate message format
            If Not ComboCtrl.SelectComboByValue(cboMQTTMsgFormat, obj.MsgFormat) Then
                Result = False
                SelectDefaultMQTTFormat()
            End If

            Return Result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False

        End Try

    End Function

End Class
