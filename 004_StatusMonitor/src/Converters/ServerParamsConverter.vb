Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts
Imports Enums = StatusMonitor.Enums

Namespace Converters
    ''' <summary>
    ''' Carries the server's fixed limits and defaults to the service interface. Single values are
    ''' copied directly. The four enum lists become lists of Integer on the contract side, because
    ''' enumerated values travel as numbers.
    ''' </summary>
    Public Class ServerParamsConverter
        ''' <summary>
        ''' The compiler picks this overload from the declared type of the argument, so a value
        ''' typed as the settings class comes here and yields a new contract object. The method
        ''' itself only reads from the source.
        ''' </summary>
        Public Shared Function Convert(Item As Settings.ServerParams) As Contracts.ServerParams
            ' A missing source gives Nothing back rather than an empty contract, so callers must
            ' test the result before using it. No exception is raised for Nothing input.
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' Any property not assigned below keeps the value the contract's constructor gives
                ' it. This matters for the four lists when their source is Nothing.
                Dim Result As New Contracts.ServerParams

                ' Inside this block a leading dot means Result, so each line reads from Item and
                ' writes to the new object.
                With Result
                    ' Min, Max and Def values are copied as they are. Nothing here checks that Min
                    ' <= Def <= Max, so that rule must already hold in the source.
                    .File_DataTag = Item.File_DataTag
                    ' The assignments do not depend on one another, so their order has no effect.
                    ' Adding a new setting needs one line here and one matching line in the
                    ' reverse method.
                    .File_DataVersion = Item.File_DataVersion
                    .Secure_MinPasswdLen = Item.Secure_MinPasswdLen
                    ' Ports and range values pass through unchanged. If the two classes ever
                    ' declare a property with different numeric types, the implicit conversion
                    ' happens at run time. A value too large for the target type then raises an
                    ' overflow error instead of a compile error.
                    .Ctrl_DefUDPPort = Item.Ctrl_DefUDPPort
                    .Ctrl_MinTestDelay = Item.Ctrl_MinTestDelay
                    .Ctrl_MaxTestDelay = Item.Ctrl_MaxTestDelay
                    .Ctrl_DefTestDelay = Item.Ctrl_DefTestDelay
                    .Ctrl_MinDeviceTimeout = Item.Ctrl_MinDeviceTimeout
                    .Ctrl_MaxDeviceTimeout = Item.Ctrl_MaxDeviceTimeout
                    .Ctrl_DefDeviceTimeout = Item.Ctrl_DefDeviceTimeout
                    .Ctrl_MinDelayThreshold = Item.Ctrl_MinDelayThreshold
                    .Ctrl_MaxDelayThreshold = Item.Ctrl_MaxDelayThreshold
                    .Ctrl_DefDelayThreshold = Item.Ctrl_DefDelayThreshold
                    .Ctrl_MinFailsBeforeNotify = Item.Ctrl_MinFailsBeforeNotify
                    .Ctrl_MaxFailsBeforeNotify = Item.Ctrl_MaxFailsBeforeNotify
                    .Ctrl_DefFailsBeforeNotify = Item.Ctrl_DefFailsBeforeNotify
                    .HB_DefEnabled = Item.HB_DefEnabled
                    .HB_DefPingFallback = Item.HB_DefPingFallback
                    .HB_DefCtrlPort = Item.HB_DefCtrlPort
                    .HB_MinSendInterval = Item.HB_MinSendInterval
                    .HB_MaxSendInterval = Item.HB_MaxSendInterval
                    .HB_DefSendInterval = Item.HB_DefSendInterval
                    .HB_MinFailThreshold = Item.HB_MinFailThreshold
                    .HB_MaxFailThreshold = Item.HB_MaxFailThreshold
                    .HB_DefFailThreshold = Item.HB_DefFailThreshold
                    .Mail_DefPort = Item.Mail_DefPort
                    .Mail_DefBufferMultiple = Item.Mail_DefBufferMultiple
                    .Mail_MinBufferTimeout = Item.Mail_MinBufferTimeout
                    .Mail_MaxBufferTimeout = Item.Mail_MaxBufferTimeout
                    .Mail_DefBufferTimeout = Item.Mail_DefBufferTimeout
                    .Mail_MinServerTimeout = Item.Mail_MinServerTimeout
                    .Mail_MaxServerTimeout = Item.Mail_MaxServerTimeout
                    .Mail_DefServerTimeout = Item.Mail_DefServerTimeout
                    .Mail_DefMode = Item.Mail_DefMode
                    .Mail_DefSendNormal = Item.Mail_DefSendNormal
                    .Mail_DefInitMsg = Item.Mail_DefInitMsg
                    .Mail_DefSecureType = Item.Mail_DefSecureType
                    ' Relay_MaxCount and Syslog_MaxAddresses are upper bounds only, with no
                    ' matching Min or Def lines for them to stay in line with.
                    .Relay_MaxCount = Item.Relay_MaxCount
                    .Relay_DefPort = Item.Relay_DefPort
                    .Relay_DefManualReset = Item.Relay_DefManualReset
                    .Syslog_MaxAddresses = Item.Syslog_MaxAddresses
                    .Syslog_DefLogLevel = Item.Syslog_DefLogLevel
                    .Syslog_DefInitMsg = Item.Syslog_DefInitMsg
                    .Syslog_MinStatusTime = Item.Syslog_MinStatusTime
                    .Syslog_MaxStatusTime = Item.Syslog_MaxStatusTime
                    .Syslog_DefStatusTime = Item.Syslog_DefStatusTime
                    .VAlert_DefInitMsg = Item.VAlert_DefInitMsg
                    .VAlert_MinSendTimeout = Item.VAlert_MinSendTimeout
                    .VAlert_MaxSendTimeout = Item.VAlert_MaxSendTimeout
                    .VAlert_DefSendTimeout = Item.VAlert_DefSendTimeout
                    .VAlert_MinBufferTimeout = Item.VAlert_MinBufferTimeout
                    .VAlert_MaxBufferTimeout = Item.VAlert_MaxBufferTimeout
                    .VAlert_DefBufferTimeout = Item.VAlert_DefBufferTimeout
                    .VAlert_MinBufferLimit = Item.VAlert_MinBufferLimit
                    .VAlert_MaxBufferLimit = Item.VAlert_MaxBufferLimit
                    .VAlert_DefBufferLimit = Item.VAlert_DefBufferLimit
                    .MQTT_AllowSecure = Item.MQTT_AllowSecure
                    .MQTT_DefNormalPort = Item.MQTT_DefNormalPort
                    .MQTT_DefSecurePort = Item.MQTT_DefSecurePort
                    .MQTT_DefInitMsg = Item.MQTT_DefInitMsg
                    .MQTT_DefUseSecure = Item.MQTT_DefUseSecure
                    .MQTT_DefFormat = Item.MQTT_DefFormat
                    .MQTT_MaxAreaLength = Item.MQTT_MaxAreaLength
                    .FirePanel_DefPort = Item.FirePanel_DefPort
                    .FirePanel_MinInterval = Item.FirePanel_MinInterval
                    .FirePanel_MaxInterval = Item.FirePanel_MaxInterval
                    .FirePanel_DefInterval = Item.FirePanel_DefInterval
                    ' Length limits are copied as given, and this converter does not trim or check
                    ' any text against them.
                    .Test_MaxTitleLength = Item.Test_MaxTitleLength
                    .Test_MaxDescLength = Item.Test_MaxDescLength
                    ' Single default values such as this one are assigned directly. Only the four
                    ' lists below are rebuilt element by element.
                    .Test_DefMethod = Item.Test_DefMethod

                    ' When the source list is Nothing, the target property keeps whatever the new
                    ' object holds. Otherwise a new list is built, so source and result never
                    ' share a list and changing one leaves the other alone.
                    If (Item.Test_AvailMethods IsNot Nothing) Then
                        ' A new list is made even when the source list is empty. An empty source
                        ' therefore gives an empty list, and only a Nothing source leaves the
                        ' constructor's value in place.
                        .Test_AvailMethods = New List(Of Integer)
                        ' Each enum member widens to its underlying number; for example, a member
                        ' with value 2 is sent as 2. Order and duplicates are kept.
                        For Each C1 As Enums.TestMethods In Item.Test_AvailMethods
                            .Test_AvailMethods.Add(C1)
                        Next
                    End If

                    ' Same numeric mapping as the method list above.
                    If (Item.Test_AvailTypes IsNot Nothing) Then
                        ' Example: a source holding two members with values 1 and 3 gives the
                        ' Integer list [1, 3] on the contract side.
                        .Test_AvailTypes = New List(Of Integer)
                        For Each C1 As Enums.TestTypes In Item.Test_AvailTypes
                            .Test_AvailTypes.Add(C1)
                        Next
                    End If

                    ' Same numeric mapping as the method list above.
                    If (Item.MQTT_AvailFormats IsNot Nothing) Then
                        ' Add is called through the property right after it is set, so this relies
                        ' on the getter returning the list just assigned.
                        .MQTT_AvailFormats = New List(Of Integer)
                        For Each C1 As Enums.MQTTFormats In Item.MQTT_AvailFormats
                            .MQTT_AvailFormats.Add(C1)
                        Next
                    End If

                    ' Same numeric mapping as the method list above.
                    If (Item.Mail_AllSecureTypes IsNot Nothing) Then
                        ' This is the last list. Once it is filled the object is complete, and
                        ' nothing else touches it before it is returned.
                        .Mail_AllSecureTypes = New List(Of Integer)
                        For Each C1 As Enums.SecureMailTypes In Item.Mail_AllSecureTypes
                            .Mail_AllSecureTypes.Add(C1)
                        Next
                    End If

                End With

                ' An exception thrown while reading or adding elements leaves this line unreached,
                ' so callers never receive a half-built object from this method.
                Return Result
            End If
        End Function
        ''' <summary>
        ''' Reverse direction: numbers from the contract become enum members again. Keep the
        ''' single-value assignments in step with the method above, or a setting is lost on a round
        ''' trip.
        ''' </summary>
        Public Shared Function Convert(Item As Contracts.ServerParams) As Settings.ServerParams
            ' Nothing in gives Nothing out here as well, so a Nothing value survives a round trip
            ' through both methods.
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' The settings constructor supplies the value of any list that arrives as Nothing
                ' from the contract.
                Dim Result As New Settings.ServerParams

                ' The scalar lines follow the same order as the forward method, which lets the two
                ' be compared line by line when a setting is added.
                With Result
                    .File_DataTag = Item.File_DataTag
                    .File_DataVersion = Item.File_DataVersion
                    .Secure_MinPasswdLen = Item.Secure_MinPasswdLen
                    .Ctrl_DefUDPPort = Item.Ctrl_DefUDPPort
                    .Ctrl_MinTestDelay = Item.Ctrl_MinTestDelay
                    .Ctrl_MaxTestDelay = Item.Ctrl_MaxTestDelay
                    .Ctrl_DefTestDelay = Item.Ctrl_DefTestDelay
                    .Ctrl_MinDeviceTimeout = Item.Ctrl_MinDeviceTimeout
                    .Ctrl_MaxDeviceTimeout = Item.Ctrl_MaxDeviceTimeout
                    .Ctrl_DefDeviceTimeout = Item.Ctrl_DefDeviceTimeout
                    .Ctrl_MinDelayThreshold = Item.Ctrl_MinDelayThreshold
                    .Ctrl_MaxDelayThreshold = Item.Ctrl_MaxDelayThreshold
                    .Ctrl_DefDelayThreshold = Item.Ctrl_DefDelayThreshold
                    .Ctrl_MinFailsBeforeNotify = Item.Ctrl_MinFailsBeforeNotify
                    .Ctrl_MaxFailsBeforeNotify = Item.Ctrl_MaxFailsBeforeNotify
                    .Ctrl_DefFailsBeforeNotify = Item.Ctrl_DefFailsBeforeNotify
                    .HB_DefEnabled = Item.HB_DefEnabled
                    .HB_DefPingFallback = Item.HB_DefPingFallback
                    .HB_DefCtrlPort = Item.HB_DefCtrlPort
                    .HB_MinSendInterval = Item.HB_MinSendInterval
                    .HB_MaxSendInterval = Item.HB_MaxSendInterval
                    .HB_DefSendInterval = Item.HB_DefSendInterval
                    .HB_MinFailThreshold = Item.HB_MinFailThreshold
                    .HB_MaxFailThreshold = Item.HB_MaxFailThreshold
                    .HB_DefFailThreshold = Item.HB_DefFailThreshold
                    ' Values that come from the contract are not checked against their own Min and
                    ' Max here either, so a contract Def outside its range is stored as sent.
                    .Mail_DefPort = Item.Mail_DefPort
                    .Mail_DefBufferMultiple = Item.Mail_DefBufferMultiple
                    .Mail_MinBufferTimeout = Item.Mail_MinBufferTimeout
                    .Mail_MaxBufferTimeout = Item.Mail_MaxBufferTimeout
                    .Mail_DefBufferTimeout = Item.Mail_DefBufferTimeout
                    .Mail_MinServerTimeout = Item.Mail_MinServerTimeout
                    .Mail_MaxServerTimeout = Item.Mail_MaxServerTimeout
                    .Mail_DefServerTimeout = Item.Mail_DefServerTimeout
                    .Mail_DefMode = Item.Mail_DefMode
                    .Mail_DefSendNormal = Item.Mail_DefSendNormal
                    .Mail_DefInitMsg = Item.Mail_DefInitMsg
                    .Mail_DefSecureType = Item.Mail_DefSecureType
                    .Relay_MaxCount = Item.Relay_MaxCount
                    .Relay_DefPort = Item.Relay_DefPort
                    .Relay_DefManualReset = Item.Relay_DefManualReset
                    .Syslog_MaxAddresses = Item.Syslog_MaxAddresses
                    .Syslog_DefLogLevel = Item.Syslog_DefLogLevel
                    .Syslog_DefInitMsg = Item.Syslog_DefInitMsg
                    .Syslog_MinStatusTime = Item.Syslog_MinStatusTime
                    .Syslog_MaxStatusTime = Item.Syslog_MaxStatusTime
                    .Syslog_DefStatusTime = Item.Syslog_DefStatusTime
                    .VAlert_DefInitMsg = Item.VAlert_DefInitMsg
                    .VAlert_MinSendTimeout = Item.VAlert_MinSendTimeout
                    .VAlert_MaxSendTimeout = Item.VAlert_MaxSendTimeout
                    .VAlert_DefSendTimeout = Item.VAlert_DefSendTimeout
                    .VAlert_MinBufferTimeout = Item.VAlert_MinBufferTimeout
                    .VAlert_MaxBufferTimeout = Item.VAlert_MaxBufferTimeout
                    .VAlert_DefBufferTimeout = Item.VAlert_DefBufferTimeout
                    .VAlert_MinBufferLimit = Item.VAlert_MinBufferLimit
                    .VAlert_MaxBufferLimit = Item.VAlert_MaxBufferLimit
                    .VAlert_DefBufferLimit = Item.VAlert_DefBufferLimit
                    .MQTT_AllowSecure = Item.MQTT_AllowSecure
                    .MQTT_DefNormalPort = Item.MQTT_DefNormalPort
                    .MQTT_DefSecurePort = Item.MQTT_DefSecurePort
                    .MQTT_DefInitMsg = Item.MQTT_DefInitMsg
                    .MQTT_DefUseSecure = Item.MQTT_DefUseSecure
                    .MQTT_DefFormat = Item.MQTT_DefFormat
                    .MQTT_MaxAreaLength = Item.MQTT_MaxAreaLength
                    .FirePanel_DefPort = Item.FirePanel_DefPort
                    .FirePanel_MinInterval = Item.FirePanel_MinInterval
                    .FirePanel_MaxInterval = Item.FirePanel_MaxInterval
                    .FirePanel_DefInterval = Item.FirePanel_DefInterval
                    .Test_MaxTitleLength = Item.Test_MaxTitleLength
                    .Test_MaxDescLength = Item.Test_MaxDescLength
                    .Test_DefMethod = Item.Test_DefMethod

                    ' Adding an Integer to an enum list relies on implicit narrowing, which
                    ' compiles only with Option Strict Off. There is no range check: a number that
                    ' matches no member is stored as is, so 99 stays 99.
                    If (Item.Test_AvailMethods IsNot Nothing) Then
                        ' An empty contract list gives an empty enum list. Only a Nothing list
                        ' keeps the settings constructor's value.
                        .Test_AvailMethods = New List(Of Enums.TestMethods)
                        For Each C1 As Integer In Item.Test_AvailMethods
                            ' Example: the numbers [0, 3, 3] become three enum entries with values
                            ' 0, 3 and 3, in that order.
                            .Test_AvailMethods.Add(C1)
                        Next
                    End If

                    ' Same Integer-to-enum mapping as above, with no range check.
                    If (Item.Test_AvailTypes IsNot Nothing) Then
                        ' Round trip example: a settings list with values 1 and 2 goes out as [1,
                        ' 2] and comes back as members with values 1 and 2. Forward then reverse
                        ' therefore yields equal lists, unknown numbers included.
                        .Test_AvailTypes = New List(Of Enums.TestTypes)
                        For Each C1 As Integer In Item.Test_AvailTypes
                            .Test_AvailTypes.Add(C1)
                        Next
                    End If

                    ' Same Integer-to-enum mapping as above, with no range check.
                    If (Item.MQTT_AvailFormats IsNot Nothing) Then
                        ' Each list gets its own new instance, so the result shares no list with
                        ' the contract object it was built from.
                        .MQTT_AvailFormats = New List(Of Enums.MQTTFormats)
                        For Each C1 As Integer In Item.MQTT_AvailFormats
                            .MQTT_AvailFormats.Add(C1)
                        Next
                    End If

                    ' Same Integer-to-enum mapping as above, with no range check.
                    If (Item.Mail_AllSecureTypes IsNot Nothing) Then
                        ' The lists are built after all scalar values, as in the forward method.
                        ' The order has no effect, because no list step reads a scalar.
                        .Mail_AllSecureTypes = New List(Of Enums.SecureMailTypes)
                        For Each C1 As Integer In Item.Mail_AllSecureTypes
                            .Mail_AllSecureTypes.Add(C1)
                        Next
                    End If

                End With

                ' A new object is returned on every call, so two calls with the same contract give
                ' two separate settings objects.
                Return Result
            End If
        End Function
    End Class
End Namespace
