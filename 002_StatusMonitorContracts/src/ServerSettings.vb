' Data contract gathering the server's settings groups into one serializable object, with unknown
' incoming members kept in ExtensionData so they survive a round trip.
Imports System.Runtime.Serialization

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class ServerSettings
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property Ctrl As ControlSettings = Nothing
   <DataMember> Public Property Heartbeat As HeartbeatSettings = Nothing
   <DataMember> Public Property Mail As MailSettings = Nothing
   <DataMember> Public Property Relay As RelaySettings = Nothing
   <DataMember> Public Property Syslog As SyslogSettings = Nothing
   <DataMember> Public Property Secure As SecureSettings = Nothing
   <DataMember> Public Property Network As NetworkSettings = Nothing
   <DataMember> Public Property VAlert As VAlertSettings = Nothing
   <DataMember> Public Property MQTT As MQTTSettings = Nothing
   <DataMember> Public Property FirePanel As FirePanelSettings = Nothing

   ''' <summary>
   ''' DataContractSerializer runs no constructor or initializer, so this fills VAlert, MQTT and
   ''' FirePanel before members are read; data lacking them still yields non-null groups, whereas
   ''' the other groups remain Nothing.
   ''' </summary>
   <OnDeserializing()>
   Private Sub InitOnDeserializing(context As StreamingContext)
      VAlert = New VAlertSettings()
      MQTT = New MQTTSettings()
      FirePanel = New FirePanelSettings()
   End Sub

End Class
