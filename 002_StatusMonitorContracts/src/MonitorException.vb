' Carries an error message as a data contract, with ExtensionData keeping unknown members.
Imports System
Imports System.ServiceModel
Imports System.Runtime.Serialization

<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class MonitorException
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Public Property ExtensionData() As ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

    <DataMember()> _
    Public Property Message() As String = ""

    ''' <summary>
    ''' This is the only constructor and it requires the message; deserialization fills Message from
    ''' the data instead.
    ''' </summary>
    Public Sub New(ByVal msgStr As String)
        Me.Message = msgStr
    End Sub

End Class
