Option Strict On
Option Explicit On
Option Infer Off

Public Module Enums

    ''' <summary>
    ''' Numbering starts at 1, so 0 is not a named member.
    ''' </summary>
    Public Enum FeatureTypes
        SyslogOptions = 1
        VAlertServer = 2
        MQTT = 3
        MQTT_AreaID = 4
        MailSchedule = 5
        FirePanel = 6
        MailSecure = 7
        MailOnNormal = 8
        CloseAllRemotes = 9
    End Enum

    Public Enum MQTTFormats
        Basic = 0
        JSON = 1
    End Enum

    ''' <summary>Configurable code values for V-Connect</summary>
    Public Enum ConnectCodes
        None = 0
        Connected = 1
        AccessDenied = 2
        RemoteDenied = 3
        BadContractVers = 4
        BadTrackVers = 5
    End Enum

    ''' <summary>Specifies node/failover action</summary>
    Public Enum PortStates
        None = 0
        Active = 1
        Failed = 2
        MustActivate = 3
    End Enum

    ''' <summary>Specifies type of test</summary>
    Public Enum TestTypes
        None = 0
        SingleIP = 1
        Failover = 2
    End Enum

    ''' <summary>Specifies supported test methods</summary>
    Public Enum TestMethods
        None = 0
        Ping = 1
        WebRequest = 2
        StatusMonitor = 3
        ExtSupervision = 4
        Heartbeat = 5
        FirePanel = 6
    End Enum

    ''' <summary>Specifies test state</summary>
    Public Enum TestStates
        Unknown = 0
        Normal = 1
        Warning = 2
        Failure = 3
        ''' <summary>
        ''' Disabled is 4 here but 1 in TestResults, so these two enums cannot be converted into
        ''' each other by number.
        ''' </summary>
        Disabled = 4
        Alarm = 5
    End Enum

    ''' <summary>Specifies test result</summary>
    Public Enum TestResults
        Unknown = 0
        Disabled = 1
        Success = 2
        Failure = 3
        PrimaryFail = 4
        SecondaryFail = 5
        VirtualFail = 6
        ReportPaused = 7
        ReportUnknown = 8
        ReportWarning = 9
        ReportFailure = 10
        ReportDisabled = 11
        NotSupported = 12
        NotRecognized = 13
        HBDisabled = 14
        PanelAlarm = 15
        PanelFailure = 16
        PanelWarning = 17
        ReportAlarm = 18
    End Enum

    ''' <summary>Specifies email notification method</summary>
    Public Enum MailModes
        ''' <summary>
        ''' Implicit values are Failures = 0 and Schedule = 1, so an unassigned MailModes value
        ''' reads as Failures.
        ''' </summary>
        Failures
        Schedule
    End Enum

    ''' <summary>Specifies the type of secure connection</summary>
    Public Enum SecureMailTypes
        None
        Auto
        SslOnConnect
        StartTls
        StartTlsWhenAvailable
    End Enum

    ''' <summary>Specifies the severity of a log message</summary>
    Public Enum LogLevels
        ''' <summary>
        ''' Implicit values run from Emergency = 0 to Debug = 7, the syslog severity order, so a
        ''' lower number is more severe; inserting a member shifts every later value.
        ''' </summary>
        Emergency
        Alert
        Critical
        ''' <summary>
        ''' Bracketed because Error is a Visual Basic keyword; the member is still named Error.
        ''' </summary>
        [Error]
        Warning
        Notice
        Info
        Debug
    End Enum

    ''' <summary>Specifies special log styles</summary>
    Public Enum LogStyles
        None = 0
        SvcStart = 1
        SvcStop = 2
        SvcError = 3
        SvcCtrl = 4
        InitError = 5
        MailError = 6
        VAlertError = 7
        MQTTError = 8
    End Enum

    ''' <summary>Specifies result of TestfileSet.Read()</summary>
    Public Enum ReadResults
        ''' <summary>
        ''' Unknown is 0, the value any unassigned ReadResults variable holds.
        ''' </summary>
        Unknown
        Success
        MissingFile
        InvalidFile
        NewerVersion
        ReadError
    End Enum

    ''' <summary>Specifies fire panel state</summary>
    Public Enum FirePanelStates
        Unknown
        Normal
        CommFailure
        Trouble
        Alarm
        Supervisory
        Alert
        COAlarm
        Disabled
        Missing
        Acknowledged
    End Enum

End Module
