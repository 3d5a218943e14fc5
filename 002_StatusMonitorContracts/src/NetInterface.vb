' Describes one network interface as a data contract: ID, description, IP address, type and status
' codes, and an active flag. The initializers give a new instance empty strings and zeros; a
' deserialized one skips them, so absent strings stay Nothing.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Runtime.CompilerServices

<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class NetInterface
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Public Property ExtensionData() As ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

    <DataMember()> _
    Public Property ID() As String = ""

    <DataMember()> _
    Public Property Description() As String = ""

    <DataMember()> _
    Public Property IPAddr() As String = ""

    <DataMember()> _
    Public Property NetType() As Integer = 0

    <DataMember()> _
    Public Property Status() As Integer = 0

    <DataMember()> _
    Public Property IsActive() As Boolean = False

End Class
