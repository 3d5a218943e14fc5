' Data contracts for replies pairing a success flag and RequestID with an optional ServerState,
' plus subclasses that also carry one TestItem, a list of ResultParams, or a count.
Imports System.Runtime.Serialization

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class StateResult
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property Result As Boolean = False
   <DataMember> Public Property RequestID As String = ""
   <DataMember> Public Property State As ServerState = Nothing

End Class

''' <summary>
''' The subclasses inherit ExtensionData from StateResult, so unknown members of a derived reply are
''' also preserved.
''' </summary>
<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class TestStateResult
   Inherits StateResult

   'Accessors: Get/Set
   <DataMember> Public Property Item As TestItem = Nothing

End Class

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class TestMultiResult
   Inherits StateResult

   'Accessors: Get/Set
   <DataMember> Public Property Items As New List(Of ResultParams)()

End Class

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class CountStateResult
   Inherits StateResult

   'Accessors: Get/Set
   <DataMember> Public Property Count As Integer = 0

End Class
