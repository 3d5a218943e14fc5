' Data contract carrying a version number, system ID, item total and four hash strings named for
' devices, parameters, state and tests, with unknown members kept in ExtensionData.
Imports System.Runtime.Serialization

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class TrackParams
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property Version As Integer = 0
   <DataMember> Public Property SystemID As String = ""
   <DataMember> Public Property TotalItems As Integer = 0
   <DataMember> Public Property DeviceHash As String = ""
   <DataMember> Public Property ParamsHash As String = ""
   <DataMember> Public Property StateHash As String = ""
   <DataMember> Public Property TestHash As String = ""

End Class
