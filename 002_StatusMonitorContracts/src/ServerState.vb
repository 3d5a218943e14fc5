' Data contract for a snapshot of the server's run state: a pause flag, item counts by status,
' port and state pairs, relay flags, remote connection figures and network info. ExtensionData
' keeps any members this contract does not define.
Imports System.Runtime.Serialization

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class ServerState
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property MainState As Integer = 0
   <DataMember> Public Property Paused As Boolean = False
   <DataMember> Public Property TotalItems As Integer = 0
   <DataMember> Public Property UnknownCount As Integer = 0
   <DataMember> Public Property NormalCount As Integer = 0
   <DataMember> Public Property WarningCount As Integer = 0
   <DataMember> Public Property FailureCount As Integer = 0
   <DataMember> Public Property DisabledCount As Integer = 0
   <DataMember> Public Property AlarmCount As Integer = 0
   <DataMember> Public Property NumFireTests As Integer = 0
   <DataMember> Public Property FileResult As Integer = 0
   <DataMember> Public Property UDPPort As Integer = 0
   <DataMember> Public Property UDPState As Integer = 0
   <DataMember> Public Property HBPort As Integer = 0
   <DataMember> Public Property HBState As Integer = 0
   <DataMember> Public Property RelayState As Boolean = False
   <DataMember> Public Property RelayManual As Boolean = False
   <DataMember> Public Property RelayMustReset As Boolean = False
   <DataMember> Public Property RemoteState As Integer = 0
   <DataMember> Public Property RemotePort As Integer = 0
   <DataMember> Public Property RemoteConnects As Integer = 0
   ''' <summary>
   ''' This initializer runs only on construction; a deserialized ServerState has NetInfo set only
   ''' when the incoming data carries it.
   ''' </summary>
   <DataMember> Public Property NetInfo As New NetInterface()

   ''' <summary>
   ''' Runs before members are read, so incoming data that omits AlarmCount or NumFireTests leaves
   ''' both at 0 rather than any earlier value.
   ''' </summary>
   <OnDeserializing()>
   Private Sub InitOnDeserializing(context As StreamingContext)
      ' All of this logic exists to overcome the shortcoming in the UI for version 4.0.1.1 or earlier.
      AlarmCount = 0
      NumFireTests = 0
   End Sub

End Class
