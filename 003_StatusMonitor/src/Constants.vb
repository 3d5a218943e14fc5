' Holds the compile-time defaults and limits the monitor uses for saved file data, network ports,
' test timing, heartbeat, fire panels, mail, relays, syslog, test items, V-Alert and MQTT. Most
' tunable settings come as a MIN, MAX and DEF triple, and each default shown lies inside its own
' inclusive range. Because the members are Const, their values are copied into calling code when
' it is compiled, so other assemblies that use them need a rebuild after a value changes. Several
' defaults are typed by enums from Enums, so their numeric value follows the order of those enum
' members.
Option Strict On
Option Explicit On
Option Infer Off

Public Module Constants

    Public Const ALERT_NAME As String = "V-Alert"

    'File version constants
    Public Const FILE_DATA_TAG As String = "VIPStatusMonitor"
    Public Const FILE_DATA_VERSION As Integer = 5

    'Application constants
    Public Const ALL_FIRE_PANELS_ID As Byte = 254
    Public Const SECURE_MIN_PASSWD_LEN As Integer = 5

    'General Control defaults
    Public Const CTRL_DEF_UDP_PORT As Integer = 4125
    ''' <summary>
    ''' Each setting below is a triple. For example, the test delay allows 1 to 60 and starts at 5.
    ''' </summary>
    Public Const CTRL_MIN_TEST_DELAY As Integer = 1
    Public Const CTRL_MAX_TEST_DELAY As Integer = 60
    Public Const CTRL_DEF_TEST_DELAY As Integer = 5
    Public Const CTRL_MIN_DEVICE_TIMEOUT As Integer = 1
    Public Const CTRL_MAX_DEVICE_TIMEOUT As Integer = 30
    Public Const CTRL_DEF_DEVICE_TIMEOUT As Integer = 5
    ''' <summary>
    ''' This range starts at 15, far above the other control minimums. Its default of 120 lies
    ''' between 15 and 300.
    ''' </summary>
    Public Const CTRL_MIN_DELAY_THRESHOLD As Integer = 15
    Public Const CTRL_MAX_DELAY_THRESHOLD As Integer = 300
    Public Const CTRL_DEF_DELAY_THRESHOLD As Integer = 120
    Public Const CTRL_MIN_FAILS_BEFORE_NOTIFY As Integer = 1
    Public Const CTRL_MAX_FAILS_BEFORE_NOTIFY As Integer = 10
    Public Const CTRL_DEF_FAILS_BEFORE_NOTIFY As Integer = 3

    'Heartbeat defaults
    Public Const HB_DEF_ENABLED As Boolean = False
    Public Const HB_DEF_PING_FALLBACK As Boolean = True
    ''' <summary>
    ''' This is the same number, 4099, as RELAY_DEF_PORT. With both defaults left in place, the
    ''' heartbeat control port and the relay port coincide.
    ''' </summary>
    Public Const HB_DEF_CTRL_PORT As Integer = 4099
    Public Const HB_MIN_SEND_INTERVAL As Integer = 5
    Public Const HB_MAX_SEND_INTERVAL As Integer = 30
    Public Const HB_DEF_SEND_INTERVAL As Integer = 10
    Public Const HB_MIN_FAIL_THRESHOLD As Integer = 2
    Public Const HB_MAX_FAIL_THRESHOLD As Integer = 10
    ''' <summary>
    ''' The default equals HB_MIN_FAIL_THRESHOLD, so a fresh setup uses the lowest threshold the
    ''' range allows.
    ''' </summary>
    Public Const HB_DEF_FAIL_THRESHOLD As Integer = 2

    'Fire Panel defaults
    Public Const FIRE_PANEL_DEF_PORT As Integer = 502
    Public Const FIRE_PANEL_MIN_INTERVAL As Integer = 5
    Public Const FIRE_PANEL_MAX_INTERVAL As Integer = 20
    Public Const FIRE_PANEL_DEF_INTERVAL As Integer = 10

    'Mail defaults and limits
    Public Const MAIL_DEF_PORT As Integer = 25
    Public Const MAIL_DEF_SEND_NORMAL As Boolean = False
    Public Const MAIL_DEF_INIT_MSG As Boolean = False
    ''' <summary>
    ''' MailModes.Failures is 0, the first member. This default is therefore also what an unassigned
    ''' MailModes field holds.
    ''' </summary>
    Public Const MAIL_DEF_MODE As MailModes = MailModes.Failures
    ''' <summary>
    ''' SecureMailTypes.Auto is 1, not the zero value. An unassigned SecureMailTypes field reads as
    ''' None, not as this default.
    ''' </summary>
    Public Const MAIL_DEF_SECURE_TYPE As SecureMailTypes = SecureMailTypes.Auto
    Public Const MAIL_DEF_IGNORE_CERTS As Boolean = False
    Public Const MAIL_DEF_BUFFER_MULTIPLE As Boolean = True
    Public Const MAIL_MIN_BUFFER_TIMEOUT As Integer = 30
    Public Const MAIL_MAX_BUFFER_TIMEOUT As Integer = 600
    Public Const MAIL_DEF_BUFFER_TIMEOUT As Integer = 300
    Public Const MAIL_MIN_SERVER_TIMEOUT As Integer = 10
    Public Const MAIL_MAX_SERVER_TIMEOUT As Integer = 300
    Public Const MAIL_DEF_SERVER_TIMEOUT As Integer = 60

    'Port Monitor defaults and limits
    Public Const RELAY_MAX_COUNT As Integer = 8
    Public Const RELAY_DEF_PORT As Integer = 4099
    Public Const RELAY_DEF_MANUAL_RESET As Boolean = False

    'Syslog defaults and limits
    Public Const SYSLOG_MAX_ADDRESSES As Integer = 3
    ''' <summary>
    ''' LogLevels.Notice is 5 on the 0 to 7 scale, where Emergency is 0.
    ''' </summary>
    Public Const SYSLOG_DEF_LEVEL As LogLevels = LogLevels.Notice
    Public Const SYSLOG_DEF_INIT_MSG As Boolean = True
    ''' <summary>
    ''' This is the only minimum in the module that admits zero.
    ''' </summary>
    Public Const SYSLOG_MIN_STATUS_TIME As Integer = 0
    Public Const SYSLOG_MAX_STATUS_TIME As Integer = 1440
    Public Const SYSLOG_DEF_STATUS_TIME As Integer = 60

    'Test Iten defaults and limits
    Public Const TEST_MAX_TITLE_LENGTH As Integer = 50
    Public Const TEST_MAX_DESC_LENGTH As Integer = 100
    ''' <summary>
    ''' TestMethods.Ping has value 1, the first non-None method.
    ''' </summary>
    Public Const TEST_DEF_METHOD As TestMethods = TestMethods.Ping

    'VAlert defaults and limits
    Public Const VALERT_DEF_INIT_MSG As Boolean = False
    Public Const VALERT_MIN_SEND_TIMEOUT As Integer = 5
    Public Const VALERT_MAX_SEND_TIMEOUT As Integer = 60
    Public Const VALERT_DEF_SEND_TIMEOUT As Integer = 10
    Public Const VALERT_MIN_BUFFER_TIMEOUT As Integer = 1
    Public Const VALERT_MAX_BUFFER_TIMEOUT As Integer = 300
    Public Const VALERT_DEF_BUFFER_TIMEOUT As Integer = 60
    Public Const VALERT_MIN_BUFFER_LIMIT As Integer = 1
    Public Const VALERT_MAX_BUFFER_LIMIT As Integer = 10
    ''' <summary>
    ''' The default equals VALERT_MAX_BUFFER_LIMIT, the top of its range.
    ''' </summary>
    Public Const VALERT_DEF_BUFFER_LIMIT As Integer = 10

    'MQTT defaults
    Public Const MQTT_NORMAL_PORT As Integer = 1883
    Public Const MQTT_SECURE_PORT As Integer = 8883
    Public Const MQTT_ALLOW_SECURE As Boolean = False 'must be False for release version
    Public Const MQTT_DEF_INIT_MSG As Boolean = False
    Public Const MQTT_DEF_USE_SECURE As Boolean = False
    ''' <summary>
    ''' MQTTFormats.JSON is 1. Basic, the zero value, is what an unassigned field would hold.
    ''' </summary>
    Public Const MQTT_DEF_FORMAT As MQTTFormats = MQTTFormats.JSON
    Public Const MQTT_MAX_AREA_LENGTH As Integer = 30

End Module
