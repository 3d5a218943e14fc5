Imports System.Runtime.Serialization

''' <summary>
''' ControlSettingsConverter copies all five members one to one, so a member added here must also be
''' added to both of its With blocks, or it arrives at its default 0.
''' </summary>
<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class ControlSettings
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property UDPPort As Integer = 0
   <DataMember> Public Property TestDelay As Integer = 0
   <DataMember> Public Property DeviceTimeout As Integer = 0
   <DataMember> Public Property DelayThreshold As Integer = 0
   <DataMember> Public Property FailsBeforeNotify As Integer = 0

End Class

''' <summary>
''' Mirrors the settings-side HeartbeatSettings member for member through
''' HeartbeatSettingsConverter; a member missing from a received message reads as False or 0.
''' </summary>
<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class HeartbeatSettings
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property EnableHB As Boolean = False
   <DataMember> Public Property PingFallback As Boolean = False
   <DataMember> Public Property ControlPort As Integer = 0
   <DataMember> Public Property SendInterval As Integer = 0
   <DataMember> Public Property FailThreshold As Integer = 0

End Class

''' <summary>
''' Only the two timing values travel, and FirePanelSettingsConverter copies them unchanged both
''' ways.
''' </summary>
<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class FirePanelSettings
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property SendInterval As Integer = 0
   <DataMember> Public Property DeviceTimeout As Integer = 0

   ''' <summary>
   ''' FirePanelSettingsConverter's object initializer calls this constructor; reading the class
   ''' from a message does not.
   ''' </summary>
   Public Sub New()
   End Sub

End Class
