' Declares the enumerations used by settings, tests, port states, logging, mail security, file
' reading and fire panel status. Most enums list their distinct values first, then aliases that
' reuse those values, so names such as TestStates.Down and TestStates.Failure are the same number
' and compare equal. Because several names share one value, turning a value back into text with
' ToString or Enum.GetName may give any of its names, not the one written in code. Enums without
' explicit values number from 0 upward in declaration order. Under Option Strict On, converting
' between these enums and integers needs an explicit cast.
Option Strict On
Option Explicit On
Option Infer Off

Public Module Enums

    ''' <summary>
    ''' Members run 1 to 9 with no zero member. A FeatureTypes field that is never assigned holds 0,
    ''' which matches no name.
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
        ' The same values under the names other parts use
        DevMethod = SyslogOptions
        TestThresh = VAlertServer
        DefRetryAttempts = MQTT
        DevTypeTests = MQTT_AreaID
        LineMetrics = MailSchedule
        MaintOptions = FirePanel
        FileTimestamps = MailSecure
        RemoveFiles = MailOnNormal
        XFeatureOps = CloseAllRemotes
        SYSLOG_OPTIONS = SyslogOptions
        VALERT_NOTIFICATIONS = VAlertServer
        MQTT_NOTIFICATIONS = MQTT
        MQTT_TOPIC_AREAID = MQTT_AreaID
        MAIL_SCHEDULING = MailSchedule
        FIRE_PANELS = FirePanel
        MAIL_SECURE = MailSecure
        MAIL_NORMAL = MailOnNormal
        RemoteCloseAll = CloseAllRemotes
    End Enum

    ''' <summary>
    ''' Only two values exist. Decimal, Combined and STP act exactly as Basic (0), and Summary,
    ''' Segmented and VAlert act exactly as JSON (1).
    ''' </summary>
    Public Enum MQTTFormats
        Basic = 0
        JSON = 1
        ' The same values under the names other parts use
        [Decimal] = Basic
        Combined = Basic
        STP = Basic
        Summary = JSON
        Segmented = JSON
        VAlert = JSON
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
        ''' <summary>
        ''' The aliases fold into four values. For example, Normal, Open and AllClear all equal
        ''' Active (1), while Standby, Warning and Alarming all equal MustActivate (3), so code
        ''' comparing them sees no difference.
        ''' </summary>
        None = 0
        Active = 1
        Failed = 2
        MustActivate = 3
        ' The same values under the names other parts use
        Closed = None
        Ignore = None
        Open = Active
        Normal = Active
        AllClear = Active
        FailedStart = Failed
        Failure = Failed
        Disconnected = Failed
        Testing = MustActivate
        Suggested = MustActivate
        Standby = MustActivate
        Warning = MustActivate
        Alarming = MustActivate
    End Enum

    ''' <summary>Specifies type of test</summary>
    Public Enum TestTypes
        ''' <summary>
        ''' Warning maps to SingleIP and Critical maps to Failover. Those names are therefore the
        ''' same test type as Single and Redundant.
        ''' </summary>
        None = 0
        SingleIP = 1
        Failover = 2
        ' The same values under the names other parts use
        Info = None
        [Single] = SingleIP
        Standard = SingleIP
        Normal = SingleIP
        Warning = SingleIP
        Redundant = Failover
        Critical = Failover
    End Enum

    ''' <summary>Specifies supported test methods</summary>
    Public Enum TestMethods
        ''' <summary>
        ''' None is 0 and the distinct methods run 1 to 6. Aliases such as TCP, File and FP_Net all
        ''' resolve to StatusMonitor (3), so a Select Case on TestMethods can only branch on those
        ''' seven values.
        ''' </summary>
        None = 0
        Ping = 1
        WebRequest = 2
        StatusMonitor = 3
        ExtSupervision = 4
        Heartbeat = 5
        FirePanel = 6
        ' The same values under the names other parts use
        NotUsed = None
        Disable = None
        BiDirectionalPing = Ping
        PortScan = Ping
        Normal = Ping
        TestLimit1 = Ping
        WebStatus = WebRequest
        SNMP = WebRequest
        TestLimit2 = WebRequest
        MonitorStatus = StatusMonitor
        TCP = StatusMonitor
        FP_Net = StatusMonitor
        File = StatusMonitor
        ExtSuper = ExtSupervision
        ExtendSuper = ExtSupervision
        ExternalSuper = ExtSupervision
        ExternalSupervision = ExtSupervision
        SyslogTrap = ExtSupervision
        PJLinkPower = ExtSupervision
        AssemHeatBt = Heartbeat
        UDPPort = Heartbeat
        PJLinkLamp = Heartbeat
        TestMultiParameter = Heartbeat
        FirePanelSuper = FirePanel
        FilePath = FirePanel
    End Enum

    ''' <summary>Specifies test state</summary>
    Public Enum TestStates
        ''' <summary>
        ''' The distinct states run 0 to 5. None and its aliases below sit at -1, under Unknown.
        ''' </summary>
        Unknown = 0
        Normal = 1
        Warning = 2
        Failure = 3
        Disabled = 4
        Alarm = 5
        ' The same values under the names other parts use
        ''' <summary>
        ''' Not a counted state: ChangeStateCount skips values below zero.
        ''' </summary>
        None = -1
        ''' <summary>
        ''' NotSet and Removed take -1 through None, so they lie below the 0 to 5 states too. NoTest
        ''' and Muted are 0, the same as Unknown.
        ''' </summary>
        NotSet = None
        Removed = None
        NoTest = Unknown
        Muted = Unknown
        Good = Normal
        Okay = Normal
        Result = Normal
        HWUnavail = Warning
        Failover = Warning
        Down = Failure
        Failed = Failure
        MailFail = Failure
        AllTestsFail = Failure
        AccessOff = Disabled
        OutOfService = Disabled
        NotPresent = Disabled
        DisabledAlert = Alarm
        FailoverCritical = Alarm
        AlarmInput = Alarm
        InAlarm = Alarm
        Missing = Alarm
    End Enum

    ''' <summary>Specifies test result</summary>
    Public Enum TestResults
        ''' <summary>
        ''' Values 0 to 18 are distinct. The Report members (7 to 11 and 18) gain Es and Parent
        ''' aliases further down, for example EsFailures and ParentDown both equal ReportFailure
        ''' (10).
        ''' </summary>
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
        ' The same values under the names other parts use
        CantOpenSocket = 19
        StatusUnknown = Unknown
        NoTestsRun = Unknown
        ResultDisabled = Disabled
        CommSuccessful = Success
        Good = Success
        Pass = Success
        Passed = Success
        Down = Failure
        Fail = Failure
        Failed = Failure
        Unilink_Fail = Failure
        CommFailPrimary = PrimaryFail
        FailoverActive = PrimaryFail
        CommFailSecondary = SecondaryFail
        FailoverCritical = SecondaryFail
        CommFailVirtual = VirtualFail
        FailoverDown = VirtualFail
        EsPaused = ReportPaused
        Paused = ReportPaused
        EsHasUnknowns = ReportUnknown
        ParentUnknown = ReportUnknown
        NoParent = ReportUnknown
        EsWarnings = ReportWarning
        ParentFailover = ReportWarning
        EsFailures = ReportFailure
        ParentDown = ReportFailure
        EsHasDisabled = ReportDisabled
        ParentDisabled = ReportDisabled
        Undetermined = NotRecognized
        ''' <summary>
        ''' NotMonitored, NotConnected and HeartbeatFail are all HBDisabled (14), so each compares
        ''' equal to it.
        ''' </summary>
        NotMonitored = HBDisabled
        NotConnected = HBDisabled
        HeartbeatFail = HBDisabled
        FirePanelAlarm = PanelAlarm
        FirePanelFailure = PanelFailure
        FirePanel = PanelFailure
        NoComMonitor = PanelFailure
        FirePanelWarning = PanelWarning
        EsAlarms = ReportAlarm
        ParentCritical = ReportAlarm
    End Enum

    ''' <summary>Specifies email notification method</summary>
    Public Enum MailModes
        ''' <summary>
        ''' There are no explicit values, so Failures is 0 and Schedule is 1. Aliases such as Daily
        ''' and Timeout are 0, and only UseSchedule and TimeOfDay are 1.
        ''' </summary>
        Failures
        Schedule
        ' The same values under the names other parts use
        UseTime = Failures
        Immediate = Failures
        SMTP = Failures
        Alarm = Failures
        Daily = Failures
        Timeout = Failures
        UseSchedule = Schedule
        TimeOfDay = Schedule
    End Enum

    ''' <summary>Specifies the type of secure connection</summary>
    Public Enum SecureMailTypes
        ''' <summary>
        ''' Members are numbered in order: None 0, Auto 1, SslOnConnect 2, StartTls 3,
        ''' StartTlsWhenAvailable 4. The alias SSL_TLS resolves to StartTls (3), while SSLTls
        ''' resolves to SslOnConnect (2).
        ''' </summary>
        None
        Auto
        SslOnConnect
        StartTls
        StartTlsWhenAvailable
        ' The same values under the names other parts use
        Unsecured = None
        SSL = Auto
        TLS = SslOnConnect
        SSLTls = SslOnConnect
        ImplicitOnly = SslOnConnect
        SSL_TLS_Always = SslOnConnect
        SASL = StartTls
        TlsStarttls = StartTls
        STARTTLS_REQUIRED = StartTls
        SSL_TLS = StartTls
        STARTTLS_IF_AVAIL = StartTlsWhenAvailable
        TlsStarttlsWhenAvailable = StartTlsWhenAvailable
        SSL_Auto = StartTlsWhenAvailable
    End Enum

    ''' <summary>Specifies the severity of a log message</summary>
    Public Enum LogLevels
        ''' <summary>
        ''' Members are numbered from Emergency (0) to Debug (7) in declaration order, so a lower
        ''' value is a more severe level, as in syslog severity numbering.
        ''' </summary>
        Emergency
        Alert
        Critical
        [Error]
        Warning
        Notice
        Info
        Debug
        ' The same values under the names other parts use
        Always = Emergency
        Alarm = Alert
        Failure = [Error]
        Problem = Warning
        StatusChange = Notice
        Basic = Notice
        Information = Info
        Success = Info
        Verbose = Debug
        All = Debug
    End Enum

    ''' <summary>Specifies special log styles</summary>
    Public Enum LogStyles
        ''' <summary>
        ''' None is 0 and the eight special styles run 1 to 8. M, LogOnly, Standard and Normal all
        ''' equal None.
        ''' </summary>
        None = 0
        SvcStart = 1
        SvcStop = 2
        SvcError = 3
        SvcCtrl = 4
        InitError = 5
        MailError = 6
        VAlertError = 7
        MQTTError = 8
        ' The same values under the names other parts use
        Normal = None
        Standard = None
        LogOnly = None
        M = None
        Startup = SvcStart
        Shutdown = SvcStop
        [Error] = SvcError
        Errors = SvcError
        FullStack = SvcError
        ServiceControl = SvcCtrl
        Environ = SvcCtrl
        MailSend = MailError
        vAlertSend = VAlertError
        MQTTSend = MQTTError
    End Enum

    ''' <summary>Specifies result of TestfileSet.Read()</summary>
    Public Enum ReadResults
        ''' <summary>
        ''' Unknown is 0, so an unassigned ReadResults reads as Unknown. Success is 1, and the
        ''' failure kinds run 2 to 5.
        ''' </summary>
        Unknown
        Success
        MissingFile
        InvalidFile
        NewerVersion
        ReadError
        ' The same values under the names other parts use
        None = Unknown
        NotSet = Unknown
        OK = Success
        Valid = Success
        Read = Success
        FileNotFound = MissingFile
        ''' <summary>
        ''' SuccessAlt and Clear_Backup equal MissingFile (2), not Success, so a test against
        ''' Success does not match them.
        ''' </summary>
        SuccessAlt = MissingFile
        Clear_Backup = MissingFile
        FileContentError = InvalidFile
        FileVersionError = NewerVersion
        FileVersionNewer = NewerVersion
        VersionError = NewerVersion
        FileIOError = ReadError
        Exception = ReadError
        UnknownError = ReadError
    End Enum

    ''' <summary>Specifies fire panel state</summary>
    Public Enum FirePanelStates
        ''' <summary>
        ''' Members are numbered 0 to 10 in order. Unknown is 0, so an unassigned FirePanelStates
        ''' field reads as Unknown, which NotPolled also names.
        ''' </summary>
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
        ' The same values under the names other parts use
        NotPolled = Unknown
        Pass = Normal
        Communication = CommFailure
        Failure = CommFailure
        Supv = Supervisory
        Supervise = Supervisory
        SilencedTrouble = Alert
        ''' <summary>
        ''' Active equals COAlarm (7) and SilencedTrouble equals Alert (6), so these names share a
        ''' value with those states.
        ''' </summary>
        Active = COAlarm
        UserDisabled = Disabled
        SystemOffline = Missing
        SilencedAlarm = Acknowledged
    End Enum

End Module
