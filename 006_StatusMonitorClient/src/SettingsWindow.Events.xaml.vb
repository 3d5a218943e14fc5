' Handles the events of a WPF settings dialog: it reads the service feature flags and fills the
' controls when the window opens, restores per-tab defaults from Params, filters keystrokes in
' text fields, and hands mail, MQTT and VAlert test results back to the UI thread. Setup code and
' the defaults code raise m_IgnoreClicks while filling controls, so change events fired by those
' writes don't rebuild the mail layout, re-check syslog testing or clear passwords. While m_Active
' is set, closing the window, Cancel and every defaults and VAlert action are refused. The proxy
' subscriptions made in Loaded are undone in Closing.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.Support

Partial Friend Class SettingsWindow
    Inherits Window

    Private USE_CURRENT_TAG As String = "[UseCurrent]"
    Private m_TestID As String = ""
    ''' <summary>
    ''' Set True while code, not the user, is filling controls; the change handlers check it and do
    ''' nothing while it is set, so these writes don't count as user edits.
    ''' </summary>
    Private m_IgnoreClicks As Boolean = False

    ''' <summary>
    ''' Must be assigned before the window loads: Loaded subscribes to its three test-complete
    ''' events and Closing unsubscribes them.
    ''' </summary>
    Public Property Proxy As ClientProxy
    ''' <summary>
    ''' Source of the service feature flags read in Loaded; when left Nothing, every optional
    ''' feature is treated as unavailable.
    ''' </summary>
    Public Property StateManager As ClientStateManager
    ''' <summary>
    ''' Supplies the default values used by every defaults button and by the MQTT port switching;
    ''' Loaded creates one with InitDefaults when none was given.
    ''' </summary>
    Public Property Params As StatusMonitor.Settings.ServerParams

    Public Property AllowGlobal As Boolean = False
    Public Property AllSettings As StatusMonitor.Settings.ServerSettings = Nothing
    Public Property HasSyslogOps As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub SettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            ' Change handlers are suppressed while the initial values are pushed into the
            ' controls; the Finally block clears the flag even if setup throws.
            m_IgnoreClicks = True
            m_TestLock = New Object()
            'make sure we always have our parameters
            If (Me.Params Is Nothing) Then
                Me.Params = New StatusMonitor.Settings.ServerParams()
                With Me.Params
                    .InitDefaults()
                End With
            End If

            If (Me.AllSettings Is Nothing) Then
                Me.AllSettings = New StatusMonitor.Settings.ServerSettings()
            End If
            If (Me.StateManager Is Nothing) Then
                'fail safe version
                Me.m_AllowMQTT = False
                Me.m_AllowVAlert = False
                Me.m_AllowSyslogOps = False
                Me.m_AllowAreaID = False
                Me.m_AllowMailSchedule = False
                Me.m_AllowMailSecure = False
                Me.m_AllowMailOnNormal = False
                Me.m_AllowFirePanel = False
            Else
                ' Each flag comes from the service's own feature list, so the dialog offers only
                ' what the service reports.
                Me.m_AllowMQTT = Me.StateManager.ServiceHasFeature(Enums.FeatureTypes.MQTT_NOTIFICATIONS)
                Me.m_AllowVAlert = Me.StateManager.ServiceHasFeature(Enums.FeatureTypes.VALERT_NOTIFICATIONS)
                Me.m_AllowSyslogOps = Me.StateManager.ServiceHasFeature(Enums.FeatureTypes.SYSLOG_OPTIONS)
                Me.m_AllowAreaID = Me.StateManager.ServiceHasFeature(Enums.FeatureTypes.MQTT_TOPIC_AREAID)
                Me.m_AllowMailSchedule = Me.StateManager.ServiceHasFeature(Enums.FeatureTypes.MAIL_SCHEDULING)
                Me.m_AllowMailSecure = Me.StateManager.ServiceHasFeature(Enums.FeatureTypes.MAIL_SECURE)
                Me.m_AllowMailOnNormal = Me.StateManager.ServiceHasFeature(Enums.FeatureTypes.MAIL_NORMAL)
                Me.m_AllowFirePanel = Me.StateManager.ServiceHasFeature(Enums.FeatureTypes.FIRE_PANELS)
            End If

            ' Runs while m_IgnoreClicks is still True, so selection, check and text events raised
            ' by filling the controls are ignored.
            Me.CreateLogControls()
            Me.SetupTabs()
            Me.SetupControls()
            Me.SetTestNotActive(True)

            ' Subscribed after setup; each handler is removed again in SettingsWindow_Closing.
            AddHandler Me.Proxy.TestMailComplete, AddressOf HandleSendMailComplete
            AddHandler Me.Proxy.TestMQTTComplete, AddressOf HandleSendMQTTComplete
            AddHandler Me.Proxy.TestVAlertComplete, AddressOf HandleSendVAlertComplete

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        Finally
            ' Clearing these after setup means the values loaded into the credential fields are
            ' not counted as edits, so the first real edit of a user name still clears its
            ' password.
            m_MailPasswdChanged = False
            m_MQTTPasswdChanged = False
            m_IgnoreClicks = False
        End Try

    End Sub

    Private Sub SettingsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        'don't let window be closed if we are testing something
        Try
            ' Cancelling keeps the window and all its subscriptions alive; nothing below is
            ' released until a close is attempted with m_Active False.
            If (Me.m_Active = True) Then
                e.Cancel = True
            Else
                Me.RemoveSyslogHandlers()
                'make sure we are cleaned up
                If (Me.m_LogCtrls IsNot Nothing) Then
                    Me.m_LogCtrls.Clear()
                    Me.m_LogCtrls = Nothing
                End If
                ' An event subscription holds a reference to this window, so removing these lets
                ' the closed window stop receiving test results and be collected.
                RemoveHandler Me.Proxy.TestMailComplete, AddressOf HandleSendMailComplete
                RemoveHandler Me.Proxy.TestMQTTComplete, AddressOf HandleSendMQTTComplete
                RemoveHandler Me.Proxy.TestVAlertComplete, AddressOf HandleSendVAlertComplete
                ' IPAddress_PreviewKeyDown and IPAddress_PreviewTextInput have no Handles clause,
                ' so they are detached from txtRelayIP explicitly.
                RemoveHandler Me.txtRelayIP.PreviewKeyDown, AddressOf IPAddress_PreviewKeyDown
                RemoveHandler Me.txtRelayIP.PreviewTextInput, AddressOf IPAddress_PreviewTextInput
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cboMailMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboMailMode.SelectionChanged

        Try
            ' Only user changes rebuild the mail layout; when code sets the combo during load or a
            ' mail reset, SetupForMailMode is skipped.
            If (Me.m_IgnoreClicks = False) Then
                Me.SetupForMailMode()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub rbMailDaily_Checked(sender As Object, e As RoutedEventArgs) Handles rbMailDaily.Checked
        Try
            If (Me.m_IgnoreClicks = False) Then
                Me.SetupForMailMode()
                Dim nTime As Integer
                Dim lstTimes As List(Of Integer)
                If (Me.rbMailDaily.IsChecked.GetValueOrDefault()) Then
                    'daily mail is being selected
                    lstTimes = Me.GetHourlyMailTimes()
                    ' A single hourly time carries over as the daily time, e.g. hourly list {480}
                    ' makes 480 the daily time; an empty list or one with two or more entries
                    ' leaves the daily time unchanged.
                    If (lstTimes.Count = 1) Then
                        'just make this the daily time 
                        nTime = lstTimes(0)
                        Me.SetDailyMailTime(nTime)
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub
    Private Sub rbMailHourly_Checked(sender As Object, e As RoutedEventArgs) Handles rbMailHourly.Checked
        Try
            If (Me.m_IgnoreClicks = False) Then
                Me.SetupForMailMode()
                Dim nTime As Integer
                Dim lstTimes As List(Of Integer)
                If (Me.rbMailHourly.IsChecked.GetValueOrDefault()) Then
                    'hourly mail is being selected
                    lstTimes = Me.GetHourlyMailTimes()
                    ' With zero or one hourly time the list is rebuilt from the daily time alone,
                    ' e.g. daily 540 gives {540} and daily 0 gives an empty list; an existing
                    ' single hourly time is replaced, while lists of two or more are kept.
                    If (lstTimes.Count <= 1) Then
                        'and less than two, so appoint a list
                        lstTimes = New List(Of Integer)()
                        nTime = Me.GetDailyMailTime()
                        If (nTime > 0) Then lstTimes.Add(nTime)
                        Me.SetHourlyMailTimes(lstTimes)
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click

        Try
            ' Setting DialogResult closes a window shown with ShowDialog and reports False to the
            ' caller; while a test is running, Cancel does nothing.
            If (Me.m_Active = False) Then
                Me.DialogResult = False
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdDefaultsControl_Click(sender As Object, e As RoutedEventArgs) Handles cmdDefaultsControl.Click

        Try
            If (Me.m_Active = False) Then
                ' Each settings object is built from Params defaults and pushed through the same
                ' setup methods used on load, so only the form fields change here.
                Dim ctrl As ControlSettings = New ControlSettings()
                With ctrl
                    .UDPPort = Me.Params.Ctrl_DefUDPPort
                    .TestDelay = Me.Params.Ctrl_DefTestDelay
                    .DeviceTimeout = Me.Params.Ctrl_DefDeviceTimeout
                    .DelayThreshold = Me.Params.Ctrl_DefDelayThreshold
                    .FailsBeforeNotify = Me.Params.Ctrl_DefFailsBeforeNotify
                End With
                Me.SetupTestControls(ctrl)

                Dim fire As FirePanelSettings = New FirePanelSettings()
                fire.SendInterval = Me.Params.FirePanel_DefInterval
                ' The fire panel takes its device timeout from the control default,
                ' Ctrl_DefDeviceTimeout.
                fire.DeviceTimeout = Me.Params.Ctrl_DefDeviceTimeout
                Me.SetupFirePanelControls(fire)

                Dim hb As HeartbeatSettings = New HeartbeatSettings()
                hb.EnableHB = Me.Params.HB_DefEnabled
                hb.PingFallback = Me.Params.HB_DefPingFallback
                hb.ControlPort = Me.Params.HB_DefCtrlPort
                hb.SendInterval = Me.Params.HB_DefSendInterval
                hb.FailThreshold = Me.Params.HB_DefFailThreshold
                Me.SetupHeartbeatControls(hb, True)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    Private Sub cmdDefaultsGeneral_Click(sender As Object, e As RoutedEventArgs) Handles cmdDefaultsGeneral.Click
        Try
            If (Me.m_Active = False) Then
                Me.chkAlarmNotify.IsChecked = True
                Me.chkTrayNotify.IsChecked = True
                Me.chkShowWindowFail.IsChecked = True
                ' Auto start is turned on only when that option is permitted; otherwise its box
                ' keeps its current state.
                If (m_AllowAutoStart = True) Then Me.chkAutoStart.IsChecked = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdDefaultsMail_Click(sender As Object, e As RoutedEventArgs) Handles cmdDefaultsMail.Click

        Try
            If (Me.m_Active = False) Then
                Try
                    ' Filling the mail controls can raise the mail mode and user name change
                    ' events; with the flag set, those handlers skip SetupForMailMode and password
                    ' clearing, and the inner Finally restores the flag even if setup throws.
                    Me.m_IgnoreClicks = True
                    With Me.Params
                        Dim mail As MailSettings = New MailSettings()
                        mail.Port = .Mail_DefPort
                        mail.BufferMultiple = .Mail_DefBufferMultiple
                        mail.BufferTimeout = .Mail_DefBufferTimeout
                        mail.ServerTimeout = .Mail_DefServerTimeout
                        mail.MailMode = .Mail_DefMode
                        mail.SendNormal = .Mail_DefSendNormal
                        mail.InitMsg = .Mail_DefInitMsg
                        mail.SecureType = .Mail_DefSecureType
                        Me.SetupMailControls(mail)
                    End With
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString())
                Finally
                    Me.m_IgnoreClicks = False
                End Try
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdDefaultsMQTT_Click(sender As Object, e As RoutedEventArgs) Handles cmdDefaultsMQTT.Click

        Try
            If (Me.m_Active = False) Then
                Dim MQTT As MQTTSettings = New MQTTSettings()
                MQTT.InitMsg = Me.Params.MQTT_DefInitMsg
                MQTT.MsgFormat = Me.Params.MQTT_DefFormat
                ' The secure default applies only when secure MQTT is allowed at all, and the port
                ' follows it: UseSecure True picks MQTT_DefSecurePort, otherwise
                ' MQTT_DefNormalPort.
                If (Me.Params.MQTT_AllowSecure = True) Then
                    MQTT.UseSecure = Me.Params.MQTT_DefUseSecure
                Else
                    MQTT.UseSecure = False
                End If
                MQTT.ServerPort = If(MQTT.UseSecure = True, Me.Params.MQTT_DefSecurePort, Me.Params.MQTT_DefNormalPort)
                Me.SetupMQTTControls(MQTT)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdDefaultsRelay_Click(sender As Object, e As RoutedEventArgs) Handles cmdDefaultsRelay.Click

        Try
            If (Me.m_Active = False) Then
                Dim Relay As RelaySettings = New RelaySettings()
                ' Only the manual reset flag has a default here; every other relay field keeps the
                ' initial value of a new RelaySettings.
                Relay.ManualReset = Me.Params.Relay_DefManualReset
                Me.SetupRelayControls(Relay)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdDefaultsSyslog_Click(sender As Object, e As RoutedEventArgs) Handles cmdDefaultsSyslog.Click

        Try
            If (Me.m_Active = False) Then
                Try
                    ' Suppresses SyslogCheckChanged and SyslogTextChanged while the log controls
                    ' are refilled, so SetSyslogTestAllowed isn't run once per field; the Finally
                    ' always clears the flag.
                    Me.m_IgnoreClicks = True
                    With Me.Params
                        Dim syslog As SyslogSettings = New SyslogSettings()
                        syslog.LogLevel = .Syslog_DefLogLevel
                        syslog.InitMsg = .Syslog_DefInitMsg
                        syslog.StatusTime = .Syslog_DefStatusTime
                        Me.SetupLogControls(syslog)
                    End With
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString())
                Finally
                    Me.m_IgnoreClicks = False
                End Try
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdDefaultsVAlert_Click(sender As Object, e As RoutedEventArgs) Handles cmdDefaultsVAlert.Click

        Try
            If (Me.m_Active = False) Then
                Dim VAlert As VAlertSettings = New VAlertSettings()
                VAlert.InitMsg = Me.Params.VAlert_DefInitMsg
                VAlert.SendTimeout = Me.Params.VAlert_DefSendTimeout
                VAlert.BufferTimeout = Me.Params.VAlert_DefBufferTimeout
                VAlert.BufferLimit = Me.Params.VAlert_DefBufferLimit
                Me.SetupVAlertControls(VAlert)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdMultiMailTimes_Click(sender As Object, e As RoutedEventArgs) Handles cmdMultiMailTimes.Click

        Try
            If (Me.m_Active = False) Then
                Dim mailWin As MailTimesWindow
                Dim lstTimes As List(Of Integer) = Me.GetHourlyMailTimes()
                ' A single time that isn't a multiple of 60 is dropped before the editor opens,
                ' e.g. {90} opens empty while {120} is shown; lists of any other length pass
                ' through unchanged.
                If ((lstTimes.Count = 1) AndAlso ((lstTimes(0) Mod 60) <> 0)) Then
                    lstTimes = New List(Of Integer)()
                End If
                mailWin = New MailTimesWindow()
                mailWin.Owner = Me
                mailWin.SetMailTimes(lstTimes)
                mailWin.ShowDialog()
                ' DialogResult is nullable; only an explicit True replaces the hourly times, and
                ' closing or cancelling the editor keeps the current list.
                If (mailWin.DialogResult.HasValue) Then
                    If (mailWin.DialogResult = True) Then
                        lstTimes = mailWin.GetMailTimes()
                        Me.SetHourlyMailTimes(lstTimes)
                    End If
                End If
                mailWin = Nothing
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdVAlertAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmdVAlertAdd.Click

        Try
            If (Me.m_Active = False) Then
                ' Runs only while no test is active, the same rule as pressing Enter in
                ' txtVAlertChannels.
                Me.AddVAlertChannel()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdVAlertDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmdVAlertDelete.Click
        Try
            If (Me.m_Active = False) Then
                Me.DeleteVAlertChannels()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub chkMQTTUseSecure_CheckChanged(sender As Object, e As RoutedEventArgs) Handles chkMQTTUseSecure.Checked, chkMQTTUseSecure.Unchecked

        Dim strPort As String
        Dim nPort As Integer
        Try
            If (Me.m_IgnoreClicks = False) Then
                ' A blank or non-numeric port leaves nPort at 0, which counts as no port; a digit
                ' string too large for Integer throws in CType, the exception is traced, and the
                ' field is left unchanged.
                strPort = Trim(Me.txtMQTTServerPort.Text)
                If (StatusMonitor.Support.Validation.IsDigitString(strPort) = True) Then nPort = CType(strPort, Integer)
                ' When secure MQTT isn't allowed, the box is read as unchecked whatever its state;
                ' GetValueOrDefault turns an unset check state into False.
                If (If(Params.MQTT_AllowSecure, Me.chkMQTTUseSecure.IsChecked, False).GetValueOrDefault()) Then
                    'use true secure port if no port provided or if its the regular port
                    If ((nPort = 0) Or (nPort = Me.Params.MQTT_DefNormalPort)) Then
                        ' Only a blank port or the normal default is swapped, e.g. with defaults
                        ' 1883 and 8883, checking the box turns 1883 into 8883 but leaves a custom
                        ' 2000; a default of 0 or less is never written.
                        If (Me.Params.MQTT_DefSecurePort > 0) Then Me.txtMQTTServerPort.Text = CStr(Me.Params.MQTT_DefSecurePort)
                    End If
                Else
                    'use true normal port if no port provided or if it is the secure port
                    If ((nPort = 0) Or (nPort = Me.Params.MQTT_DefSecurePort)) Then
                        ' Unchecking mirrors this: a blank port or the secure default becomes the
                        ' normal default, and anything else stays.
                        If (Me.Params.MQTT_DefNormalPort > 0) Then Me.txtMQTTServerPort.Text = CStr(Me.Params.MQTT_DefNormalPort)
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub HandleSendMailComplete(sender As Object, e As SendMailResult)
        Try
            ' BeginInvoke queues ProcessSendMailComplete on the application's dispatcher with the
            ' result as its argument, so the result is handled on the UI thread whatever thread
            ' raised the event, and this handler returns without waiting.
            Application.Current.Dispatcher.BeginInvoke(New SendMailCompleteDelegate(AddressOf Me.ProcessSendMailComplete), System.Windows.Threading.DispatcherPriority.Normal, e)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub HandleSendMQTTComplete(sender As Object, e As SendMQTTResult)
        Try
            ' The same asynchronous hand-off to the UI thread, for MQTT test results.
            Application.Current.Dispatcher.BeginInvoke(New SendMQTTCompleteDelegate(AddressOf Me.ProcessSendMQTTComplete), System.Windows.Threading.DispatcherPriority.Normal, e)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub
    Private Sub HandleSendVAlertComplete(sender As Object, e As SendVAlertResult)
        Try
            ' The same asynchronous hand-off to the UI thread, for VAlert test results.
            Application.Current.Dispatcher.BeginInvoke(New SendVAlertCompleteDelegate(AddressOf Me.ProcessSendVAlertComplete), System.Windows.Threading.DispatcherPriority.Normal, e)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Marking the input handled discards the whole typed composition if any character isn't hex,
    ''' so it never reaches the token box.
    ''' </summary>
    Private Sub HexField_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtVAlertToken.PreviewTextInput
        Try
            If (StatusMonitor.Support.Validation.HasHexCharsOnly(e.Text) = False) Then
                e.Handled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Space is blocked at the key level because a TextBox does not report it through
    ''' PreviewTextInput, where the character filter below runs.
    ''' </summary>
    Private Sub IPAddress_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        Try
            If (e.Key = Key.Space) Then
                e.Handled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub IPAddress_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)

        Try
            ' Keeps only input that HasIPCharsOnly accepts; a composition with any other character
            ' is dropped entirely.
            If (StatusMonitor.Support.Validation.HasIPCharsOnly(e.Text) = False) Then
                e.Handled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtMQTTAreaID_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtMQTTAreaID.PreviewTextInput
        Try
            ' Area IDs accept only the characters HasToolCharsOnly allows.
            If (StatusMonitor.Support.Validation.HasToolCharsOnly(e.Text) = False) Then
                e.Handled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtMQTTTopic_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtMQTTTopic.PreviewTextInput
        Try
            ' Topic input is limited to what HasMQTTTopicCharsOnly allows, and space is blocked
            ' separately in NoSpaceText_PreviewKeyDown.
            If (StatusMonitor.Support.Validation.HasMQTTTopicCharsOnly(e.Text) = False) Then
                e.Handled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtVAlertChannels_KeyDown(sender As Object, e As KeyEventArgs) Handles txtVAlertChannels.KeyDown
        Try
            ' Enter in the channel box adds the typed channel; the key is ignored while a test
            ' runs.
            If ((Me.m_Active = False) AndAlso (e.Key = Key.Enter)) Then
                Me.AddVAlertChannel()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub lstVAlertChannels_KeyDown(sender As Object, e As KeyEventArgs) Handles lstVAlertChannels.KeyDown
        Try
            ' Delete removes the chosen channels, again only while no test is active.
            If ((Me.m_Active = False) AndAlso (e.Key = Key.Delete)) Then
                Me.DeleteVAlertChannels()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub lstVAlertChannels_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lstVAlertChannels.MouseDown

        Try
            'don't let them select anything to keep item formatting unhighlighted
            Me.lstVAlertChannels.SelectedItems.Clear()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Shared space blocker for every numeric field plus the VAlert token and MQTT topic boxes,
    ''' since their PreviewTextInput filters never see a space.
    ''' </summary>
    Private Sub NoSpaceText_PreviewKeyDown(sender As Object, e As KeyEventArgs) _
             Handles txtDeviceTimeout.PreviewKeyDown, txtDelayThreshold.PreviewKeyDown,
                     txtTestDelay.PreviewKeyDown, txtUDPPort.PreviewKeyDown,
                     txtSendInterval.PreviewKeyDown, txtFireInterval.PreviewKeyDown,
                     txtControlPort.PreviewKeyDown, txtMailPort.PreviewKeyDown,
                     txtMailServerTimeout.PreviewKeyDown, txtMailBufferTimeout.PreviewKeyDown,
                     txtRelayPort.PreviewKeyDown, txtRelayNum.PreviewKeyDown, txtVAlertToken.PreviewKeyDown,
                     txtVAlertSendTimeout.PreviewKeyDown,
                     txtVAlertBufferTimeout.PreviewKeyDown, txtVAlertBufferLimit.PreviewKeyDown,
                     txtMQTTServerPort.PreviewKeyDown, txtMQTTTopic.PreviewKeyDown, txtSyslogTime.PreviewKeyDown
        Try
            If (e.Key = Key.Space) Then
                e.Handled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Digit filter for the numeric fields: each typed composition must be all digits or it is
    ''' discarded. The token and topic boxes are left to their own filters.
    ''' </summary>
    Private Sub NumericText_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) _
            Handles txtDeviceTimeout.PreviewTextInput, txtDelayThreshold.PreviewTextInput,
                    txtTestDelay.PreviewTextInput, txtUDPPort.PreviewTextInput,
                    txtSendInterval.PreviewTextInput, txtFireInterval.PreviewTextInput,
                    txtControlPort.PreviewTextInput, txtMailPort.PreviewTextInput,
                    txtMailServerTimeout.PreviewTextInput, txtMailBufferTimeout.PreviewTextInput,
                    txtRelayPort.PreviewTextInput, txtRelayNum.PreviewTextInput,
                    txtVAlertSendTimeout.PreviewTextInput,
                    txtVAlertBufferTimeout.PreviewTextInput, txtVAlertBufferLimit.PreviewTextInput,
                    txtMQTTServerPort.PreviewTextInput, txtSyslogTime.PreviewTextInput

        Try
            If (StatusMonitor.Support.Validation.IsDigitString(e.Text) = False) Then
                e.Handled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only once attached with AddHandler; it re-checks whether a
    ''' syslog test may start after each user change.
    ''' </summary>
    Private Sub SyslogCheckChanged(sender As Object, e As RoutedEventArgs)
        Try
            If (Me.m_IgnoreClicks = False) Then Me.SetSyslogTestAllowed()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' The text-field counterpart of SyslogCheckChanged, with the same suppression while
    ''' m_IgnoreClicks is set.
    ''' </summary>
    Private Sub SyslogTextChanged(sender As Object, e As TextChangedEventArgs)
        Try
            If (Me.m_IgnoreClicks = False) Then Me.SetSyslogTestAllowed()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' The first user edit of the mail user name clears the stored password, so the old password
    ''' isn't kept for a different account; the flag then stops later keystrokes from clearing it
    ''' again. If the password was typed first, the flag is already set and the new password
    ''' survives.
    ''' </summary>
    Private Sub txtMailUserName_TextChanged(sender As Object, e As RoutedEventArgs) Handles txtMailUserName.TextChanged
        Try
            If ((Me.m_IgnoreClicks = False) AndAlso (Me.m_MailPasswdChanged = False)) Then
                Me.m_MailPasswdChanged = True
                Me.txtMailPasswd.Password = ""
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Any user edit of the password marks it changed, which also stops a later user name edit from
    ''' clearing it.
    ''' </summary>
    Private Sub txtMailPasswd_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles txtMailPasswd.PasswordChanged
        Try
            If ((Me.m_IgnoreClicks = False) AndAlso (Me.m_MailPasswdChanged = False)) Then Me.m_MailPasswdChanged = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Same rule as for the mail credentials, tracked by its own flag so the two accounts don't
    ''' affect each other.
    ''' </summary>
    Private Sub txtMQTTUserName_TextChanged(sender As Object, e As RoutedEventArgs) Handles txtMQTTUserName.TextChanged
        Try
            If ((Me.m_IgnoreClicks = False) AndAlso (Me.m_MQTTPasswdChanged = False)) Then
                Me.m_MQTTPasswdChanged = True
                Me.txtMQTTPasswd.Password = ""
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Marks the MQTT password as user-changed, which protects it from the user name handler above.
    ''' </summary>
    Private Sub txtMQTTPasswd_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles txtMQTTPasswd.PasswordChanged
        Try
            If ((Me.m_IgnoreClicks = False) AndAlso (Me.m_MQTTPasswdChanged = False)) Then Me.m_MQTTPasswdChanged = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

End Class
