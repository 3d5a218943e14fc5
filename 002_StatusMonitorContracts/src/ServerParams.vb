' Carries the server's configuration limits to a client as a data contract: for each area it holds
' minimum, maximum and default values, plus lists of allowed codes. The serializer fills the
' properties from the incoming message. Before that happens, the OnDeserializing hook loads
' fallback values for the Mail, Syslog, VAlert, MQTT and FirePanel groups, so a message that omits
' those members still leaves them set. Members this class does not define are kept in
' ExtensionData and written back out on reserialization, so senders and receivers built against
' different sets of members can still exchange the object.
Imports System.Runtime.Serialization
''' <summary>
''' The contract namespace is part of each member's identity on the wire, so both ends must use the
''' same string or no members will match.
''' </summary>
<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class ServerParams
    Implements IExtensibleDataObject

    ''' <summary>
    ''' The serializer fills this with any incoming members that have no matching property here; it
    ''' must stay on the object for those members to be written back out unchanged.
    ''' </summary>
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData

    ''' <summary>
    ''' Initializers run only when the object is built with New. DataContractSerializer creates
    ''' instances without running them, so after deserializing a message that lacks this member the
    ''' tag is Nothing rather than an empty string.
    ''' </summary>
    <DataMember()>
    Public Property File_DataTag As String = ""
    <DataMember()>
    Public Property File_DataVersion As Integer = 0
    <DataMember()>
    Public Property Secure_MinPasswdLen As Integer

    ' SMControllerManager
    <DataMember()>
    Public Property Ctrl_DefUDPPort As Integer = 0
    ''' <summary>
    ''' Each Min/Max/Def triple is passed through exactly as sent; nothing in this class checks that
    ''' a default lies between its bounds.
    ''' </summary>
    <DataMember()>
    Public Property Ctrl_MinTestDelay As Integer = 0
    <DataMember()>
    Public Property Ctrl_MaxTestDelay As Integer = 0
    <DataMember()>
    Public Property Ctrl_DefTestDelay As Integer = 0
    <DataMember()>
    Public Property Ctrl_MinDeviceTimeout As Integer = 0
    <DataMember()>
    Public Property Ctrl_MaxDeviceTimeout As Integer = 0
    <DataMember()>
    Public Property Ctrl_DefDeviceTimeout As Integer = 0
    <DataMember()>
    Public Property Ctrl_MinDelayThreshold As Integer = 0
    <DataMember()>
    Public Property Ctrl_MaxDelayThreshold As Integer = 0
    <DataMember()>
    Public Property Ctrl_DefDelayThreshold As Integer = 0
    <DataMember()>
    Public Property Ctrl_MinFailsBeforeNotify As Integer = 0
    <DataMember()>
    Public Property Ctrl_MaxFailsBeforeNotify As Integer = 0
    <DataMember()>
    Public Property Ctrl_DefFailsBeforeNotify As Integer = 0

    ' Heartbeat
    <DataMember()>
    Public Property HB_DefEnabled As Boolean = False
    <DataMember()>
    Public Property HB_DefPingFallback As Boolean = False
    <DataMember()>
    Public Property HB_DefCtrlPort As Integer = 0
    <DataMember()>
    Public Property HB_MinSendInterval As Integer = 0
    <DataMember()>
    Public Property HB_MaxSendInterval As Integer = 0
    <DataMember()>
    Public Property HB_DefSendInterval As Integer = 0
    <DataMember()>
    Public Property HB_MinFailThreshold As Integer = 0
    <DataMember()>
    Public Property HB_MaxFailThreshold As Integer = 0
    <DataMember()>
    Public Property HB_DefFailThreshold As Integer = 0

    ' Email
    <DataMember()>
    Public Property Mail_DefPort As Integer = 0
    <DataMember()>
    Public Property Mail_DefBufferMultiple As Boolean = False
    <DataMember()>
    Public Property Mail_MinBufferTimeout As Integer = 0
    <DataMember()>
    Public Property Mail_MaxBufferTimeout As Integer = 0
    <DataMember()>
    Public Property Mail_DefBufferTimeout As Integer = 0
    <DataMember()>
    Public Property Mail_MinServerTimeout As Integer = 0
    <DataMember()>
    Public Property Mail_MaxServerTimeout As Integer = 0
    <DataMember()>
    Public Property Mail_DefServerTimeout As Integer = 0
    <DataMember()>
    Public Property Mail_DefMode As Integer = 0
    <DataMember()>
    Public Property Mail_DefSendNormal As Boolean = False
    <DataMember()>
    Public Property Mail_DefInitMsg As Boolean = False
    <DataMember()>
    Public Property Mail_DefSecureType As Integer = 0
    ''' <summary>
    ''' This list stays Nothing when the sender omits it, since neither the initializer nor
    ''' OnDeserializing supplies one, so readers must check for Nothing before iterating.
    ''' </summary>
    <DataMember()>
    Public Property Mail_AllSecureTypes As List(Of Integer) = Nothing

    ' Relay
    <DataMember()>
    Public Property Relay_MaxCount As Integer = 0
    <DataMember()>
    Public Property Relay_DefPort As Integer = 0
    ''' <summary>
    ''' The 0 initializer becomes False through VB's implicit Integer-to-Boolean conversion,
    ''' matching the other Boolean defaults.
    ''' </summary>
    <DataMember()>
    Public Property Relay_DefManualReset As Boolean = 0

    ' Syslog
    <DataMember()>
    Public Property Syslog_MaxAddresses As Integer = 0
    <DataMember()>
    Public Property Syslog_DefLogLevel As Integer = 0
    <DataMember()>
    Public Property Syslog_DefInitMsg As Boolean = 0
    <DataMember()>
    Public Property Syslog_MinStatusTime As Integer = 0
    <DataMember()>
    Public Property Syslog_MaxStatusTime As Integer = 0
    <DataMember()>
    Public Property Syslog_DefStatusTime As Integer = 0

    ' VAlert
    <DataMember()>
    Public Property VAlert_DefInitMsg As Boolean = False
    <DataMember()>
    Public Property VAlert_MinSendTimeout As Integer = 0
    <DataMember()>
    Public Property VAlert_MaxSendTimeout As Integer = 0
    <DataMember()>
    Public Property VAlert_DefSendTimeout As Integer = 0
    <DataMember()>
    Public Property VAlert_MinBufferTimeout As Integer = 0
    <DataMember()>
    Public Property VAlert_MaxBufferTimeout As Integer = 0
    <DataMember()>
    Public Property VAlert_DefBufferTimeout As Integer = 0
    <DataMember()>
    Public Property VAlert_MinBufferLimit As Integer = 0
    <DataMember()>
    Public Property VAlert_MaxBufferLimit As Integer = 0
    <DataMember()>
    Public Property VAlert_DefBufferLimit As Integer = 0

    ' MQTT
    <DataMember()>
    Public Property MQTT_AllowSecure As Boolean = 0
    <DataMember()>
    Public Property MQTT_DefNormalPort As Integer = 0
    <DataMember()>
    Public Property MQTT_DefSecurePort As Integer = 0
    <DataMember()>
    Public Property MQTT_DefInitMsg As Boolean = 0
    <DataMember()>
    Public Property MQTT_DefUseSecure As Boolean = 0
    <DataMember()>
    Public Property MQTT_DefFormat As Integer = 0
    ''' <summary>
    ''' Like Mail_AllSecureTypes, this list is Nothing unless the message carries it.
    ''' </summary>
    <DataMember()>
    Public Property MQTT_AvailFormats As List(Of Integer) = Nothing
    <DataMember()>
    Public Property MQTT_MaxAreaLength As Integer = 0

    ' FirePanel
    <DataMember()>
    Public Property FirePanel_DefPort As Integer = 0
    <DataMember()>
    Public Property FirePanel_MinInterval As Integer = 0
    <DataMember()>
    Public Property FirePanel_MaxInterval As Integer = 0
    <DataMember()>
    Public Property FirePanel_DefInterval As Integer = 0

    ' Test
    <DataMember()>
    Public Property Test_MaxTitleLength As Integer = 0
    <DataMember()>
    Public Property Test_MaxDescLength As Integer = 0
    <DataMember()>
    Public Property Test_DefMethod As Integer = 0
    ''' <summary>
    ''' Both test lists are Nothing when absent from the message.
    ''' </summary>
    <DataMember()>
    Public Property Test_AvailMethods As List(Of Integer) = Nothing
    <DataMember()>
    Public Property Test_AvailTypes As List(Of Integer) = Nothing

    ' When the Client is updated, our outgoing object will contain
    ' Versioning Data. Although our old version of the Client won't
    ' care about this extra data, the new version will use it.
    <System.Runtime.Serialization.OnDeserializing()>
    Private Sub InitOnDeserializing(ByVal context As StreamingContext)
        ' Mail Parameters
        Mail_DefMode = 0
        ' OnDeserializing runs before any member is read from the message, so these values survive
        ' only for members the sender left out. For example, a message carrying FirePanel_DefPort
        ' = 600 ends with 600, while one without it ends with 502.
        Mail_DefSendNormal = False
        Mail_DefInitMsg = False
        Mail_DefSecureType = 1

        ' The fallback default of 60 sits inside the 0 to 1440 range set with it.
        Syslog_DefInitMsg = True
        Syslog_MinStatusTime = 0
        Syslog_MaxStatusTime = 1440
        Syslog_DefStatusTime = 60

        VAlert_DefInitMsg = False
        ' The send timeout default of 10 lies within 5 to 60, and the buffer default of 60 within
        ' 1 to 300.
        VAlert_MinSendTimeout = 5
        VAlert_MaxSendTimeout = 60
        VAlert_DefSendTimeout = 10
        VAlert_MinBufferTimeout = 1
        VAlert_MaxBufferTimeout = 300
        VAlert_DefBufferTimeout = 60
        VAlert_MinBufferLimit = 1
        VAlert_MaxBufferLimit = 10
        VAlert_DefBufferLimit = 10

        ' A missing MQTT_AllowSecure falls back to False even though the secure port still
        ' receives a default; the two are independent members.
        MQTT_AllowSecure = False
        MQTT_DefNormalPort = 1883
        MQTT_DefSecurePort = 8883
        MQTT_DefInitMsg = False
        MQTT_DefUseSecure = False
        MQTT_DefFormat = 1
        MQTT_MaxAreaLength = 30

        ' The interval default of 10 sits inside the 5 to 20 range set with it.
        FirePanel_DefPort = 502
        FirePanel_MinInterval = 5
        FirePanel_MaxInterval = 20
        FirePanel_DefInterval = 10
    End Sub

End Class
