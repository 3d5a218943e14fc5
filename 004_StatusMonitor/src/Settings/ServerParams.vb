Option Strict On
Option Explicit On
Option Infer Off

Imports MonitorContracts.Common.V1

Namespace Settings
    ''' <summary>
    ''' Holds defaults and inclusive min/max limits for the service settings, plus checks against
    ''' those limits. Every value is set twice, once as a property initializer and once in
    ''' InitDefaults. The two sets must be kept equal, or a newly constructed object and a reset
    ''' object will differ.
    ''' </summary>
    Public Class ServerParams
        Implements ICloneable
        '
        Sub New()
        End Sub
        'File Operations
        Public Property File_DataTag As String = "VIPStatusMonitor" 'This value like a "magic number" used to verify that the data file is actually a settings file
        ''' <summary>
        ''' Must match the value assigned in InitDefaults, or a reset object reports a different
        ''' version from a newly constructed one.
        ''' </summary>
        Public Property File_DataVersion As Integer = 5 'This value will be incremented whenever the file structure is changed in a later release so that legacy versions of the application don't destroy data from a newer version.
        'Used to ensure compatibility if data format is changed in future updates
        'Security
        Public Property Secure_MinPasswdLen As Integer = 5  'Value indicating the *default* minimum length for passwords entered via the UI.  Existing stored passwords may be of any length.
        'Controller Operations
        Public Property Ctrl_DefUDPPort As Integer = 4125
        ''' <summary>
        ''' Each Min/Def/Max group must keep Min &lt;= Def &lt;= Max. Otherwise the default would
        ''' fail its own Valid check, and a Min set above its Max makes every value fail.
        ''' </summary>
        Public Property Ctrl_MinTestDelay As Integer = 1   'Value in seconds
        Public Property Ctrl_MaxTestDelay As Integer = 60  'Value in seconds
        Public Property Ctrl_DefTestDelay As Integer = 5    'Value in seconds
        Public Property Ctrl_MinDeviceTimeout As Integer = 1   'Value in seconds
        Public Property Ctrl_MaxDeviceTimeout As Integer = 30    'Value in seconds
        Public Property Ctrl_DefDeviceTimeout As Integer = 5    'Value in seconds
        Public Property Ctrl_MinDelayThreshold As Integer = 15 '15 seconds
        Public Property Ctrl_MaxDelayThreshold As Integer = 300 '5 minutes (defined in seconds)
        ''' <summary>
        ''' 120 lies inside the 15 to 300 range above, so the default passes
        ''' ValidCtrlDelayThreshold.
        ''' </summary>
        Public Property Ctrl_DefDelayThreshold As Integer = 120   '2 minutes (120 seconds)
        Public Property Ctrl_MinFailsBeforeNotify As Integer = 1
        Public Property Ctrl_MaxFailsBeforeNotify As Integer = 10
        ''' <summary>
        ''' 3 lies inside the 1 to 10 range above, so the default passes ValidCtrlFailsBeforeNotify.
        ''' </summary>
        Public Property Ctrl_DefFailsBeforeNotify As Integer = 3
        'HB Devices
        Public Property HB_DefEnabled As Boolean = False   'True if enabled, False if disabled
        Public Property HB_DefPingFallback As Boolean = True   'Whether or not to fall back on ICMP Ping as a response to a missed heartbeat
        Public Property HB_DefCtrlPort As Integer = 4099 'Value indicating the default port for heartbeat responses
        Public Property HB_MinSendInterval As Integer = 5 'The minimum value in seconds for the heartbeat send interval (This device is sending heartbeats to the server)
        Public Property HB_MaxSendInterval As Integer = 30 'The maximum value in seconds for the heartbeat send interval (This device is sending heartbeats to the server)
        Public Property HB_DefSendInterval As Integer = 10 'The default value in seconds for the heartbeat send interval (This device is sending heartbeats to the server)
        Public Property HB_MinFailThreshold As Integer = 2 'Minimum allowed HB fail thresholds
        Public Property HB_MaxFailThreshold As Integer = 10 ' Maximum allowed HB fail thresholds
        ''' <summary>
        ''' The default equals the minimum. ValidHBFailThreshold still accepts 2 because its lower
        ''' bound is inclusive.
        ''' </summary>
        Public Property HB_DefFailThreshold As Integer = 2 'Default value of fail threshold for heartbeat notifications
        'Mail (Server and Client)
        Public Property Mail_DefPort As Integer = 25  'Value indicating the default request port for a cleartext SMTP connection on port 25
        Public Property Mail_DefBufferMultiple As Boolean = True  'Boolean value indicating whether or not to send a server buffer timeout notice with multiple errors reported
        Public Property Mail_MinBufferTimeout As Integer = 30  'Value indicating the minimum time to wait before sending multiple errors in a single reply (in seconds)
        Public Property Mail_MaxBufferTimeout As Integer = 600  'Value indicating the maximum time to wait before sending multiple errors in a single reply (In seconds) 10 minutes.
        Public Property Mail_DefBufferTimeout As Integer = 300 'Value indicating the default time to wait before sending multiple errors in a single reply (in seconds) 5 minutes.
        Public Property Mail_MinServerTimeout As Integer = 10   'Value indicating the minimum time for the mail server socket to time out in seconds
        Public Property Mail_MaxServerTimeout As Integer = 300    'Value indicating the maximum time for the mail server socket to time out in seconds (5 minutes)
        ''' <summary>
        ''' 60 lies inside the 10 to 300 range above, so the default passes ValidMailServerTimeout.
        ''' </summary>
        Public Property Mail_DefServerTimeout As Integer = 60     'Value indicating the default time for the mail server socket to time out in seconds
        ''' <summary>Value indicating the default SMTP mail mode for servers</summary>
        Public Property Mail_DefMode As Enums.MailModes = Enums.MailModes.SMTP
        Public Property Mail_DefSendNormal As Boolean = False    'Whether or not to Send E-mail as a default value for tests on the local network
        Public Property Mail_DefInitMsg As Boolean = False  'Whether or not to send E-mail status messages as a default value for tests on the local network
        Public Property Mail_DefSecureType As Enums.SecureMailTypes = Enums.SecureMailTypes.SSL
        ''' <summary>
        ''' Stays Nothing on a new object. Only InitDefaults creates this list and the MQTT format,
        ''' test method and test type lists, so a freshly constructed instance has none of them
        ''' until InitDefaults has run. Code reading these lists must allow for Nothing.
        ''' </summary>
        Public Property Mail_AllSecureTypes As List(Of Enums.SecureMailTypes) = Nothing
        'Relays
        Public Property Relay_MaxCount As Integer = 8    'Value indicating the *default* maximum number of relay ports for supported devices.
        Public Property Relay_DefPort As Integer = 4099   'Value indicating the default port for a relay on this server
        Public Property Relay_DefManualReset As Boolean = False 'Boolean value indicating whether the relay must be manually "cleared" when triggered
        'SysLogging
        Public Property Syslog_MaxAddresses As Integer = 3   'Value indicating the maximum number of destination servers allowed for syslog messages.
        Public Property Syslog_DefLogLevel As Enums.LogLevels = Enums.LogLevels.Basic
        Public Property Syslog_DefInitMsg As Boolean = True   'Whether or not to send Syslog status messages as a default value for tests on the local network
        ''' <summary>In minutes:  Minimum time to log the status periodic message when in the Diagnostic log level</summary>
        Public Property Syslog_MinStatusTime As Integer = 0
        ''' <summary>In minutes:  Maximum time to log the status periodic message when in the Diagnostic log level</summary>
        Public Property Syslog_MaxStatusTime As Integer = 1440 '(Defined in minutes)
        ''' <summary>In minutes:  Default time to log the status periodic message when in the Diagnostic log level</summary>
        Public Property Syslog_DefStatusTime As Integer = 60 '(Defined in minutes)
        'Vigilant Alerting; Voice/Text Alerting for Fire Alarm System
        Public Property VAlert_DefInitMsg As Boolean = False  ' Whether or not to send Vigilant status messages when the service starts
        Public Property VAlert_MinSendTimeout As Integer = 5
        Public Property VAlert_MaxSendTimeout As Integer = 60
        Public Property VAlert_DefSendTimeout As Integer = 10
        Public Property VAlert_MinBufferTimeout As Integer = 1
        Public Property VAlert_MaxBufferTimeout As Integer = 300
        Public Property VAlert_DefBufferTimeout As Integer = 60
        Public Property VAlert_MinBufferLimit As Integer = 1
        Public Property VAlert_MaxBufferLimit As Integer = 10
        ''' <summary>
        ''' The default equals the maximum. ValidVAlertBufferLimit still accepts 10 because its
        ''' upper bound is inclusive.
        ''' </summary>
        Public Property VAlert_DefBufferLimit As Integer = 10
        'MQTT Client Settings
        Public Property MQTT_AllowSecure As Boolean = False
        Public Property MQTT_DefNormalPort As Integer = 1883 'Default value used for a client without a secure connection
        Public Property MQTT_DefSecurePort As Integer = 8883 'Default value used for a client with a secure connection; also used for the corresponding UI port when secure clients are required
        Public Property MQTT_DefInitMsg As Boolean = False  'Whether or not to send MQTT status publications as a default value for tests on the local network
        Public Property MQTT_DefUseSecure As Boolean = False 'Whether or not to default to a secure MQTT publication for local network tests
        Public Property MQTT_DefFormat As Enums.MQTTFormats = Enums.MQTTFormats.Segmented
        'Holds all MQTT formats that are *active* for this release; not all possible formats are active for all releases, and the valid values are re-created at program start.
        Public Property MQTT_AvailFormats As List(Of Enums.MQTTFormats) = Nothing
        ''' <summary>
        ''' No check in this class compares a value against this limit.
        ''' </summary>
        Public Property MQTT_MaxAreaLength As Integer = 30
        'ONYX - FirePanel
        Public Property FirePanel_DefPort As Integer = 502
        Public Property FirePanel_MinInterval As Integer = 5 'In Seconds
        Public Property FirePanel_MaxInterval As Integer = 20 'In Seconds
        ''' <summary>
        ''' 10 lies inside the 5 to 20 range above, so the default passes ValidFirePanelInterval.
        ''' </summary>
        Public Property FirePanel_DefInterval As Integer = 10 ' In Seconds.  Default interval for firepanel timers
        'Generic Tests
        Public Property Test_MaxTitleLength As Integer = 50  'Max length for test title
        ''' <summary>
        ''' No check in this class compares a value against this limit or the title limit above.
        ''' </summary>
        Public Property Test_MaxDescLength As Integer = 100   'Max length for test description
        Public Property Test_DefMethod As Enums.TestMethods = Enums.TestMethods.Ping
        'List to hold all defined test methods; may differ by product
        Public Property Test_AvailMethods As List(Of Enums.TestMethods) = Nothing
        'List to hold all defined test types
        Public Property Test_AvailTypes As List(Of Enums.TestTypes) = Nothing


#Region "Cloning"
        'Service Settings Implement the iCloneable interface
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            ' The interface member is private and forwards to the typed Clone, so both routes
            ' return the same copy. Callers holding a ServerParams get a ServerParams back without
            ' a cast.
            Return Clone()
        End Function

        ''' <summary>Creates a copy of a ServerParams object with a new reference</summary>
        ''' <returns>A copy of this ServerParamsObject</returns>
        Public Function Clone() As ServerParams
            'Clone simple values and settings first
            Dim ret As ServerParams = DirectCast(Me.MemberwiseClone, ServerParams)
            'Handle any complex objects, clone any shared references
            If Mail_AllSecureTypes IsNot Nothing Then ret.Mail_AllSecureTypes = Mail_AllSecureTypes.ToList
            ' MemberwiseClone copies only the list reference. Without these ToList calls the copy
            ' and the original would add to and remove from the same list. Each list gets the same
            ' treatment as the secure types list above, and a list property added later needs its
            ' own line here.
            If MQTT_AvailFormats IsNot Nothing Then ret.MQTT_AvailFormats = MQTT_AvailFormats.ToList
            If Test_AvailMethods IsNot Nothing Then ret.Test_AvailMethods = Test_AvailMethods.ToList
            If Test_AvailTypes IsNot Nothing Then ret.Test_AvailTypes = Test_AvailTypes.ToList
            ' At this point the copy shares no list with the original. A list that was Nothing
            ' stays Nothing in the copy, and every other list is a new List holding the same enum
            ' values. Enum items are values, so this one-level copy is enough, and changing either
            ' object's lists leaves the other untouched.
            Return ret
        End Function
#End Region

#Region "Defaults"

        'Default Values
        Public Function InitDefaults() As Boolean
            '
            Try
                'File Operations
                File_DataTag = "VIPStatusMonitor" 'This value like a "magic number" used to verify that the data file is actually a settings file
                ' Kept equal to the initializer of File_DataVersion on the property.
                File_DataVersion = 5 'This value will be incremented whenever the file structure is changed in a later release so that legacy versions of the application don't destroy data from a newer version.
                'Used to ensure compatibility if data format is changed in future updates
                'Security
                Secure_MinPasswdLen = 5  'Value indicating the *default* minimum length for passwords entered via the UI.  Existing stored passwords may be of any length.
                'Controller Operations
                Ctrl_DefUDPPort = 4125
                ' The same Min <= Def <= Max rule applies to every group assigned below.
                Ctrl_MinTestDelay = 1  'Value in seconds
                Ctrl_MaxTestDelay = 60  'Value in seconds
                Ctrl_DefTestDelay = 5  'Value in seconds
                Ctrl_MinDeviceTimeout = 1  'Value in seconds
                Ctrl_MaxDeviceTimeout = 30   'Value in seconds
                Ctrl_DefDeviceTimeout = 5 'Value in seconds
                Ctrl_MinDelayThreshold = 15 '15 seconds
                Ctrl_MaxDelayThreshold = 300 '5 minutes (defined in seconds)
                Ctrl_DefDelayThreshold = 120  '2 minutes (120 seconds)
                Ctrl_MinFailsBeforeNotify = 1
                Ctrl_MaxFailsBeforeNotify = 10
                Ctrl_DefFailsBeforeNotify = 3
                'HB Devices
                HB_DefEnabled = False   'True if enabled, False if disabled
                HB_DefPingFallback = True
                HB_DefCtrlPort = 4099 'Value indicating the default port for heartbeat responses
                HB_MinSendInterval = 5 'The minimum value in seconds for the heartbeat send interval (This device is sending heartbeats to the server)
                HB_MaxSendInterval = 30 'The maximum value in seconds for the heartbeat send interval (This device is sending heartbeats to the server)
                HB_DefSendInterval = 10 'The default value in seconds for the heartbeat send interval (This device is sending heartbeats to the server)
                HB_MinFailThreshold = 2 'Minimum allowed HB fail thresholds
                HB_MaxFailThreshold = 10 ' Maximum allowed HB fail thresholds
                HB_DefFailThreshold = 2 'Default value of fail threshold for heartbeat notifications
                'Mail (Server and Client)
                Mail_DefPort = 25  'Value indicating the default request port for a cleartext SMTP connection on port 25
                Mail_DefBufferMultiple = True  'Boolean value indicating whether or not to send a server buffer timeout notice with multiple errors reported
                Mail_MinBufferTimeout = 30  'Value indicating the minimum time to wait before sending multiple errors in a single reply (in seconds)
                Mail_MaxBufferTimeout = 600  'Value indicating the maximum time to wait before sending multiple errors in a single reply (In seconds) 10 minutes.
                Mail_DefBufferTimeout = 300 'Value indicating the default time to wait before sending multiple errors in a single reply (in seconds) 5 minutes.
                Mail_MinServerTimeout = 10   'Value indicating the minimum time for the mail server socket to time out in seconds
                Mail_MaxServerTimeout = 300    'Value indicating the maximum time for the mail server socket to time out in seconds (5 minutes)
                Mail_DefServerTimeout = 60     'Value indicating the default time for the mail server socket to time out in seconds
                Mail_DefMode = Enums.MailModes.SMTP 'Value indicating the default SMTP mail mode for servers
                Mail_DefSendNormal = False    'Whether or not to Send E-mail as a default value for tests on the local network
                Mail_DefInitMsg = False  'Whether or not to send E-mail status messages as a default value for tests on the local network
                Mail_DefSecureType = Enums.SecureMailTypes.SSL
                'Create list and load secure types
                Mail_AllSecureTypes = New List(Of Enums.SecureMailTypes)
                ' The list is rebuilt from scratch on every call, so calling InitDefaults twice
                ' does not duplicate entries. SSL, the default set above, is one of these four, so
                ' the default is always a member of the list.
                Mail_AllSecureTypes.Add(Enums.SecureMailTypes.None)
                Mail_AllSecureTypes.Add(Enums.SecureMailTypes.SSL)
                Mail_AllSecureTypes.Add(Enums.SecureMailTypes.TLS)
                Mail_AllSecureTypes.Add(Enums.SecureMailTypes.SASL)
                'Relays
                Relay_MaxCount = 8    'Value indicating the *default* maximum number of relay ports for supported devices.
                Relay_DefPort = 4099   'Value indicating the default port for a relay on this server
                Relay_DefManualReset = False 'Boolean value indicating whether the relay must be manually "cleared" when triggered
                'SysLogging
                Syslog_MaxAddresses = 3   'Value indicating the maximum number of destination servers allowed for syslog messages.
                Syslog_DefLogLevel = Enums.LogLevels.Basic
                Syslog_DefInitMsg = True   'Whether or not to send Syslog status messages as a default value for tests on the local network
                Syslog_MinStatusTime = 0
                Syslog_MaxStatusTime = 1440 '(Defined in minutes)
                Syslog_DefStatusTime = 60 '(Defined in minutes)
                'Vigilant Alerts
                VAlert_DefInitMsg = False ' Whether or not to send Vigilant status messages when the service starts
                VAlert_MinSendTimeout = 5
                VAlert_MaxSendTimeout = 60
                VAlert_DefSendTimeout = 10
                VAlert_MinBufferTimeout = 1
                VAlert_MaxBufferTimeout = 300
                VAlert_DefBufferTimeout = 60
                VAlert_MinBufferLimit = 1
                VAlert_MaxBufferLimit = 10
                VAlert_DefBufferLimit = 10
                'MQTT
                MQTT_AllowSecure = False
                MQTT_DefNormalPort = 1883 'Default value used for a client without a secure connection
                MQTT_DefSecurePort = 8883 'Default value used for a client with a secure connection; also used for the corresponding UI port when secure clients are required
                MQTT_DefInitMsg = False  'Whether or not to send MQTT status publications as a default value for tests on the local network
                MQTT_DefUseSecure = False 'Whether or not to default to a secure MQTT publication for local network tests
                MQTT_DefFormat = Enums.MQTTFormats.Segmented
                MQTT_MaxAreaLength = 30
                'Add the **available** MQTTFormats
                'Holds all MQTT formats that are *active* for this release; not all possible formats are active for all releases, and the valid values are re-created at program start.
                MQTT_AvailFormats = New List(Of Enums.MQTTFormats)
                ' Segmented, the default format set above, is in this list. Removing it here would
                ' leave the default outside the available formats.
                MQTT_AvailFormats.Add(Enums.MQTTFormats.Combined)
                MQTT_AvailFormats.Add(Enums.MQTTFormats.Segmented)
                'FirePanel
                FirePanel_DefPort = 502
                FirePanel_MinInterval = 5 'In Seconds
                FirePanel_MaxInterval = 20 'In Seconds
                FirePanel_DefInterval = 10 'In seconds, default interval for firepanel timers
                'Generic Tests
                Test_MaxTitleLength = 50  'Max length for test title
                Test_MaxDescLength = 100   'Max length for test description
                Test_DefMethod = Enums.TestMethods.Ping
                'List to hold all defined test methods; may differ by product
                Test_AvailMethods = New List(Of Enums.TestMethods)
                ' Ping, the default method set above, is in this list. Removing it here would
                ' leave the default outside the available methods.
                Test_AvailMethods.Add(Enums.TestMethods.None)
                Test_AvailMethods.Add(Enums.TestMethods.Ping)
                Test_AvailMethods.Add(Enums.TestMethods.SNMP)
                Test_AvailMethods.Add(Enums.TestMethods.TCP)
                Test_AvailMethods.Add(Enums.TestMethods.SyslogTrap)
                Test_AvailMethods.Add(Enums.TestMethods.UDPPort)
                Test_AvailMethods.Add(Enums.TestMethods.FilePath)
                'List to hold all defined test types
                Test_AvailTypes = New List(Of Enums.TestTypes)
                Test_AvailTypes.Add(Enums.TestTypes.Info)
                Test_AvailTypes.Add(Enums.TestTypes.Warning)
                Test_AvailTypes.Add(Enums.TestTypes.Critical)
                ' True is returned only after every list has been built. If anything above throws,
                ' the assignments made so far are kept and the rest keep their previous values. A
                ' False result can therefore leave a mix of old and default values.
                Return True
            Catch ex As Exception
                ' The failure goes to the trace output and the caller gets False. The exception is
                ' not rethrown.
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function
#End Region
#Region "Validation"
        'This is not serialized; it is a routine used to check the validity of the Control Test delay interval
        Public Function ValidCtrlTestDelay(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                ' Valid starts False, so if the catch path runs, the value is reported as invalid.
                ' The other checks below follow the same pattern.
                Valid = False
                ' Both bounds are inclusive. With the defaults, 1 and 60 pass, while 0 and 61
                ' fail. The limits are read from this instance at call time, so changing
                ' Ctrl_MinTestDelay or Ctrl_MaxTestDelay changes what is accepted. All range
                ' checks below except ValidRelayNum work the same way.
                If value >= Ctrl_MinTestDelay And value <= Ctrl_MaxTestDelay Then
                    Valid = True
                End If
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized; it is a routine used to check the validity of the Control device timeout
        Public Function ValidCtrlDeviceTimeout(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= Ctrl_MinDeviceTimeout And value <= Ctrl_MaxDeviceTimeout Then
                    Valid = True
                End If
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized; it is a routine used to check the validity of the Control Test Delay Threshold
        Public Function ValidCtrlDelayThreshold(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= Ctrl_MinDelayThreshold And value <= Ctrl_MaxDelayThreshold Then
                    Valid = True
                End If
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is a numeric, non serialized routine to determine if the value entered for Fails Before Notify is valid
        Public Function ValidCtrlFailsBeforeNotify(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= Ctrl_MinFailsBeforeNotify And value <= Ctrl_MaxFailsBeforeNotify Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized; it is a routine used to check the validity of the firepanel interval.
        Public Function ValidFirePanelInterval(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= FirePanel_MinInterval And value <= FirePanel_MaxInterval Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized; it is a routine used to check the validity of the Heartbeat Send Interval for Heartbeat Devices defined in the client.
        'Not used by the Server, but here for consistency
        Public Function ValidHBSendInterval(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= HB_MinSendInterval And value <= HB_MaxSendInterval Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized; Routine used to check the validity of the heartbeat failure threshold 
        Public Function ValidHBFailThreshold(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= HB_MinFailThreshold And value <= HB_MaxFailThreshold Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized and is used to check the validity of the Mail Buffer Timeout value for the given server
        Public Function ValidMailBufferTimeout(Timeout As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                ' With the defaults, 30 to 600 seconds pass, so the 300-second default passes as
                ' well.
                If Timeout >= Mail_MinBufferTimeout And Timeout <= Mail_MaxBufferTimeout Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized and is used to check the validity of the Mail Server Timeout value for the given server
        Public Function ValidMailServerTimeout(Timeout As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If Timeout >= Mail_MinServerTimeout And Timeout <= Mail_MaxServerTimeout Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized and is used to validate entered relay numbers against the maximum allowed by the user or license for the current configuration.
        Public Function ValidRelayNum(RelayVal As Integer) As Boolean
            Dim Valid As Boolean
            Try
                ' Unlike the other checks, relay numbers start at zero and the upper bound is
                ' exclusive. With Relay_MaxCount at 8, numbers 0 to 7 pass and 8 fails. A
                ' Relay_MaxCount of 0 or less rejects every number.
                Valid = False
                'If relayVal is >= 0 and less than the max relay count
                'then it is valid.
                If RelayVal >= 0 And RelayVal < Relay_MaxCount Then
                    Valid = True
                End If
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized and is used to validate the syslog status time (time to log status when in diagnostic mode) 
        Public Function ValidSyslogStatusTime(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                ' Zero passes, since Syslog_MinStatusTime is 0. The top of the range, 1440
                ' minutes, is 24 hours.
                If value >= Syslog_MinStatusTime And value <= Syslog_MaxStatusTime Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function


        'This is not serialized; it is a routine used to check the validity of the Send Timeout interval for Vigilant Alerting
        Public Function ValidVAlertSendTimeout(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= VAlert_MinSendTimeout And value <= VAlert_MaxSendTimeout Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function
        'This is not serialized. it is a routine used to check the validity of the Buffer Timeout interval for Vigilant Alerting
        Public Function ValidVAlertBufferTimeout(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= VAlert_MinBufferTimeout And value <= VAlert_MaxBufferTimeout Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

        'This is not serialized; it is a routine used to check the validity of the buffer limit (number of alerts before triggering) for Vigilant Alerting
        Public Function ValidVAlertBufferLimit(value As Integer) As Boolean
            Dim Valid As Boolean
            Try
                Valid = False
                If value >= VAlert_MinBufferLimit And value <= VAlert_MaxBufferLimit Then Valid = True
                Return Valid
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Valid
            End Try
        End Function

#End Region

    End Class

End Namespace
