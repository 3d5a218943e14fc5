Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Settings

''' <summary>
''' Interaction logic for SettingsWindow.xaml
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class SettingsWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    Private m_Active As Boolean
    ''' <summary>
    ''' Declared As Object with no initializer, so this is Nothing until assigned. A SyncLock on it
    ''' before then throws ArgumentNullException.
    ''' </summary>
    Private m_TestLock As Object

    ''' <summary>
    ''' A Boolean field starts False, so each of these flags reads as not allowed until something
    ''' sets it.
    ''' </summary>
    Private m_AllowMQTT As Boolean
    Private m_AllowVAlert As Boolean
    Private m_AllowAutoStart As Boolean
    Private m_AllowSyslogOps As Boolean
    Private m_AllowAreaID As Boolean
    Private m_AllowMailSchedule As Boolean
    Private m_AllowMailSecure As Boolean
    Private m_AllowMailOnNormal As Boolean
    Private m_AllowFirePanel As Boolean

    ''' <summary>
    ''' Both flags start False, like every Boolean field here.
    ''' </summary>
    Private m_MailPasswdChanged As Boolean
    Private m_MQTTPasswdChanged As Boolean

    Private m_ShowMQTTFormat As Boolean
    ''' <summary>
    ''' No initializer, so the list is Nothing until assigned and must be created before any item is
    ''' added.
    ''' </summary>
    Private m_LogCtrls As List(Of LogControls)

    ''' <summary>
    ''' WithEvents lets Handles clauses anywhere in this partial class attach to these controls.
    ''' Assigning another control to one of these fields moves its handlers to that control, and
    ''' assigning Nothing detaches them. The fields are filled through IComponentConnector.Connect
    ''' as the XAML content loads, so they are Nothing before that.
    ''' </summary>
    Friend WithEvents MainTabControl As System.Windows.Controls.TabControl
    Friend WithEvents TabGeneral As System.Windows.Controls.TabItem
    Friend WithEvents lblShowWindowFail As System.Windows.Controls.Label
    Friend WithEvents lblAlarmNotify As System.Windows.Controls.Label
    Friend WithEvents lblTrayNotify As System.Windows.Controls.Label
    Friend WithEvents lblAutoStart As System.Windows.Controls.Label
    Friend WithEvents chkShowWindowFail As System.Windows.Controls.CheckBox
    Friend WithEvents chkAlarmNotify As System.Windows.Controls.CheckBox
    Friend WithEvents chkTrayNotify As System.Windows.Controls.CheckBox
    Friend WithEvents chkAutoStart As System.Windows.Controls.CheckBox
    Friend WithEvents cmdDefaultsGeneral As System.Windows.Controls.Button
    Friend WithEvents TabTestControl As System.Windows.Controls.TabItem
    Friend WithEvents lblStandardTests As System.Windows.Controls.Label
    Friend WithEvents lblDeviceTimeout As System.Windows.Controls.Label
    Friend WithEvents lblTestDelay As System.Windows.Controls.Label
    Friend WithEvents lblDelayThreshold As System.Windows.Controls.Label
    Friend WithEvents lblFailsBeforeNotify As System.Windows.Controls.Label
    Friend WithEvents lblUDPPort As System.Windows.Controls.Label
    Friend WithEvents lblFireInterval As System.Windows.Controls.Label
    Friend WithEvents lblHeartbeatTests As System.Windows.Controls.Label
    Friend WithEvents lblEnableHB As System.Windows.Controls.Label
    Friend WithEvents lblPingFallback As System.Windows.Controls.Label
    Friend WithEvents lblSendInterval As System.Windows.Controls.Label
    Friend WithEvents lblFailThreshold As System.Windows.Controls.Label
    Friend WithEvents lblControlPort As System.Windows.Controls.Label
    Friend WithEvents txtDeviceTimeout As System.Windows.Controls.TextBox
    Friend WithEvents txtTestDelay As System.Windows.Controls.TextBox
    Friend WithEvents txtDelayThreshold As System.Windows.Controls.TextBox
    Friend WithEvents cboFailsBeforeNotify As System.Windows.Controls.ComboBox
    Friend WithEvents txtUDPPort As System.Windows.Controls.TextBox
    Friend WithEvents txtFireInterval As System.Windows.Controls.TextBox
    Friend WithEvents chkEnableHB As System.Windows.Controls.CheckBox
    Friend WithEvents chkPingFallback As System.Windows.Controls.CheckBox
    Friend WithEvents txtSendInterval As System.Windows.Controls.TextBox
    Friend WithEvents cboFailThreshold As System.Windows.Controls.ComboBox
    Friend WithEvents txtControlPort As System.Windows.Controls.TextBox
    Friend WithEvents cmdDefaultsControl As System.Windows.Controls.Button
    Friend WithEvents TabMail As System.Windows.Controls.TabItem
    Friend WithEvents lblMailEnabled As System.Windows.Controls.Label
    Friend WithEvents lblMailDomain As System.Windows.Controls.Label
    Friend WithEvents lblMailFrom As System.Windows.Controls.Label
    Friend WithEvents lblMailTo As System.Windows.Controls.Label
    Friend WithEvents lblMailHost As System.Windows.Controls.Label
    Friend WithEvents lblMailPort As System.Windows.Controls.Label
    Friend WithEvents lblMailServerTimeout As System.Windows.Controls.Label
    Friend WithEvents lblMailUseSSL As System.Windows.Controls.Label
    Friend WithEvents lblMailSecureType As System.Windows.Controls.Label
    Friend WithEvents lblMailIgnoreCerts As System.Windows.Controls.Label
    Friend WithEvents lblMailAuthRequired As System.Windows.Controls.Label
    Friend WithEvents lblMailUserName As System.Windows.Controls.Label
    Friend WithEvents lblMailPasswd As System.Windows.Controls.Label
    Friend WithEvents lblMailMode As System.Windows.Controls.Label
    Friend WithEvents lblMailBufferMultiple As System.Windows.Controls.Label
    Friend WithEvents lblMailBufferTimeout As System.Windows.Controls.Label
    Friend WithEvents MailSchedulePanel As System.Windows.Controls.StackPanel
    Friend WithEvents rbMailDaily As System.Windows.Controls.RadioButton
    Friend WithEvents rbMailHourly As System.Windows.Controls.RadioButton
    Friend WithEvents lblMailSendNormal As System.Windows.Controls.Label
    Friend WithEvents lblMailInitMsg As System.Windows.Controls.Label
    Friend WithEvents chkMailEnabled As System.Windows.Controls.CheckBox
    Friend WithEvents cmdTestMailSend As System.Windows.Controls.Button
    Friend WithEvents cmdTestMailCancel As System.Windows.Controls.Button
    Friend WithEvents txtMailDomain As System.Windows.Controls.TextBox
    Friend WithEvents txtMailFrom As System.Windows.Controls.TextBox
    Friend WithEvents txtMailTo As System.Windows.Controls.TextBox
    Friend WithEvents txtMailHost As System.Windows.Controls.TextBox
    Friend WithEvents txtMailPort As System.Windows.Controls.TextBox
    Friend WithEvents txtMailServerTimeout As System.Windows.Controls.TextBox
    Friend WithEvents chkMailUseSSL As System.Windows.Controls.CheckBox
    Friend WithEvents cboMailSecureType As System.Windows.Controls.ComboBox
    Friend WithEvents chkMailIgnoreCerts As System.Windows.Controls.CheckBox
    Friend WithEvents chkMailAuthRequired As System.Windows.Controls.CheckBox
    Friend WithEvents txtMailUserName As System.Windows.Controls.TextBox
    ''' <summary>
    ''' PasswordBox.Password is a plain CLR property, not a dependency property, so this text cannot
    ''' be data-bound and must be read and written in code.
    ''' </summary>
    Friend WithEvents txtMailPasswd As System.Windows.Controls.PasswordBox
    Friend WithEvents cboMailMode As System.Windows.Controls.ComboBox
    Friend WithEvents chkMailBufferMultiple As System.Windows.Controls.CheckBox
    Friend WithEvents txtMailBufferTimeout As System.Windows.Controls.TextBox
    Friend WithEvents MailDailyPanel As System.Windows.Controls.StackPanel
    Friend WithEvents cboMailHours As System.Windows.Controls.ComboBox
    Friend WithEvents lblMailColon As System.Windows.Controls.Label
    Friend WithEvents cboMailMinutes As System.Windows.Controls.ComboBox
    Friend WithEvents cboMailPeriod As System.Windows.Controls.ComboBox
    Friend WithEvents MailHourlyGrid As System.Windows.Controls.Grid
    Friend WithEvents txtMultiMailTimes As System.Windows.Controls.TextBox
    Friend WithEvents cmdMultiMailTimes As System.Windows.Controls.Button
    Friend WithEvents imgMultiMailTimes As System.Windows.Controls.Image
    Friend WithEvents chkMailSendNormal As System.Windows.Controls.CheckBox
    Friend WithEvents chkMailInitMsg As System.Windows.Controls.CheckBox
    Friend WithEvents cmdDefaultsMail As System.Windows.Controls.Button
    Friend WithEvents TabSyslog As System.Windows.Controls.TabItem
    Friend WithEvents GridSyslog As System.Windows.Controls.Grid
    Friend WithEvents cmdTestSyslogSend As System.Windows.Controls.Button
    Friend WithEvents lblSyslogLevel As System.Windows.Controls.Label
    Friend WithEvents cboSyslogLevel As System.Windows.Controls.ComboBox
    Friend WithEvents lblSyslogInitMsg As System.Windows.Controls.Label
    Friend WithEvents chkSyslogInitMsg As System.Windows.Controls.CheckBox
    Friend WithEvents lblSyslogStatus As System.Windows.Controls.Label
    Friend WithEvents chkSyslogStatus As System.Windows.Controls.CheckBox
    Friend WithEvents lblSyslogTime As System.Windows.Controls.Label
    Friend WithEvents txtSyslogTime As System.Windows.Controls.TextBox
    Friend WithEvents cmdDefaultsSyslog As System.Windows.Controls.Button
    Friend WithEvents TabRelays As System.Windows.Controls.TabItem
    Friend WithEvents lblRelayIP As System.Windows.Controls.Label
    Friend WithEvents lblRelayPort As System.Windows.Controls.Label
    Friend WithEvents lblRelayNum As System.Windows.Controls.Label
    Friend WithEvents lblRelayManual As System.Windows.Controls.Label
    Friend WithEvents txtRelayIP As System.Windows.Controls.TextBox
    Friend WithEvents txtRelayPort As System.Windows.Controls.TextBox
    Friend WithEvents txtRelayNum As System.Windows.Controls.TextBox
    Friend WithEvents chkRelayManual As System.Windows.Controls.CheckBox
    Friend WithEvents cmdDefaultsRelay As System.Windows.Controls.Button
    Friend WithEvents TabVAlert As System.Windows.Controls.TabItem
    Friend WithEvents lblVAlertEnabled As System.Windows.Controls.Label
    Friend WithEvents lblVAlertInitMsg As System.Windows.Controls.Label
    Friend WithEvents lblVAlertServerName As System.Windows.Controls.Label
    Friend WithEvents lblVAlertToken As System.Windows.Controls.Label
    Friend WithEvents lblVAlertSendTimeout As System.Windows.Controls.Label
    Friend WithEvents lblVAlertBufferTimeout As System.Windows.Controls.Label
    Friend WithEvents lblVAlertBufferLimit As System.Windows.Controls.Label
    Friend WithEvents lblVAlertChannels As System.Windows.Controls.Label
    Friend WithEvents chkVAlertEnabled As System.Windows.Controls.CheckBox
    Friend WithEvents cmdTestVAlertSend As System.Windows.Controls.Button
    Friend WithEvents cmdTestVAlertCancel As System.Windows.Controls.Button
    Friend WithEvents chkVAlertInitMsg As System.Windows.Controls.CheckBox
    Friend WithEvents txtVAlertServerName As System.Windows.Controls.TextBox
    Friend WithEvents txtVAlertToken As System.Windows.Controls.TextBox
    Friend WithEvents txtVAlertSendTimeout As System.Windows.Controls.TextBox
    Friend WithEvents lblVAlertSendTimeoutRange As System.Windows.Controls.Label
    Friend WithEvents txtVAlertBufferTimeout As System.Windows.Controls.TextBox
    Friend WithEvents lblVAlertBufferTimeoutRange As System.Windows.Controls.Label
    Friend WithEvents txtVAlertBufferLimit As System.Windows.Controls.TextBox
    Friend WithEvents lblVAlertBufferLimitRange As System.Windows.Controls.Label
    Friend WithEvents txtVAlertChannels As System.Windows.Controls.TextBox
    Friend WithEvents cmdVAlertAdd As System.Windows.Controls.Button
    Friend WithEvents cmdVAlertDelete As System.Windows.Controls.Button
    Friend WithEvents lstVAlertChannels As System.Windows.Controls.ListBox
    Friend WithEvents cmdDefaultsVAlert As System.Windows.Controls.Button
    Friend WithEvents TabMQTT As System.Windows.Controls.TabItem
    Friend WithEvents lblMQTTEnabled As System.Windows.Controls.Label
    Friend WithEvents lblMQTTInitMsg As System.Windows.Controls.Label
    Friend WithEvents lblMQTTUseSecure As System.Windows.Controls.Label
    Friend WithEvents lblMQTTServerName As System.Windows.Controls.Label
    Friend WithEvents lblMQTTServerPort As System.Windows.Controls.Label
    Friend WithEvents lblMQTTTopic As System.Windows.Controls.Label
    Friend WithEvents lblMQTTAuthRequired As System.Windows.Controls.Label
    Friend WithEvents lblMQTTUserName As System.Windows.Controls.Label
    Friend WithEvents lblMQTTPasswd As System.Windows.Controls.Label
    Friend WithEvents lblMQTTMsgFormat As System.Windows.Controls.Label
    Friend WithEvents lblMQTTAreaID As System.Windows.Controls.Label
    Friend WithEvents chkMQTTEnabled As System.Windows.Controls.CheckBox
    Friend WithEvents cmdTestMQTTSend As System.Windows.Controls.Button
    Friend WithEvents cmdTestMQTTCancel As System.Windows.Controls.Button
    Friend WithEvents chkMQTTInitMsg As System.Windows.Controls.CheckBox
    Friend WithEvents chkMQTTUseSecure As System.Windows.Controls.CheckBox
    Friend WithEvents txtMQTTServerName As System.Windows.Controls.TextBox
    Friend WithEvents txtMQTTServerPort As System.Windows.Controls.TextBox
    Friend WithEvents txtMQTTTopic As System.Windows.Controls.TextBox
    Friend WithEvents chkMQTTAuthRequired As System.Windows.Controls.CheckBox
    Friend WithEvents txtMQTTUserName As System.Windows.Controls.TextBox
    ''' <summary>
    ''' Same as the mail PasswordBox: Password cannot be bound, so it is moved to and from settings
    ''' in code.
    ''' </summary>
    Friend WithEvents txtMQTTPasswd As System.Windows.Controls.PasswordBox
    Friend WithEvents cboMQTTMsgFormat As System.Windows.Controls.ComboBox
    Friend WithEvents txtMQTTAreaID As System.Windows.Controls.TextBox
    Friend WithEvents cmdDefaultsMQTT As System.Windows.Controls.Button
    Friend WithEvents cmdOK As System.Windows.Controls.Button
    Friend WithEvents cmdCancel As System.Windows.Controls.Button

    Private _contentLoaded As Boolean

End Class
