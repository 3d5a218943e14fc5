Imports System.Runtime.Serialization

''' <summary>
''' Carried unchanged over the service; DeviceTypeConverter maps it to and from the data-side
''' DeviceType and turns TestMethod between an integer and Enums.TestMethods.
''' </summary>
<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class DeviceType
   Implements IExtensibleDataObject

   ''' <summary>
   ''' Holds members sent by a peer that this class does not declare, so they survive a read and a
   ''' re-send unchanged.
   ''' </summary>
   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property TypeID As Integer = -1
   <DataMember> Public Property Description As String = ""
   ''' <summary>
   ''' Kept as a plain integer on the wire, so the peer's enum numbering must match this side's.
   ''' </summary>
   <DataMember> Public Property TestMethod As Integer = 0

End Class

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class ChangeTestParams
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property TestMethod As Integer = 0
   <DataMember> Public Property Port As Integer = 0
   ''' <summary>
   ''' The serializer does not run this initializer when it reads a message, so a received object
   ''' that lacks Items has Nothing here; the converters check for that before AddRange.
   ''' </summary>
   <DataMember> Public Property Items As New List(Of String)()

End Class

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class FirePanelData
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property Units As New List(Of FirePanelUnit)()

End Class

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class FirePanelUnit
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property UnitID As Integer = 0
   ''' <summary>
   ''' FirePanelDataConverter casts each integer to Enums.FirePanelStates; as with Items above, a
   ''' received unit may carry Nothing.
   ''' </summary>
   <DataMember> Public Property StateFlags As New List(Of Integer)()

End Class
