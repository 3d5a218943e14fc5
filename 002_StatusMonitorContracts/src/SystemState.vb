' Defines two data contracts for file operations: FileTransferInfo pairs a success flag with a
' file name, and FileStateResult extends StateResult with an added-item count and an integer file
' result code.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Runtime.CompilerServices

<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class FileTransferInfo
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Public Property ExtensionData() As ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

    <DataMember()> _
    Public Property Result() As Boolean

    <DataMember()> _
    Public Property FileName() As String

    ''' <summary>
    ''' Sets explicit defaults; a deserialized instance skips this, so a missing FileName stays
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        Result = False
        FileName = ""
    End Sub
End Class

<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class FileStateResult
    Inherits StateResult

    <DataMember()> _
    Public Property ItemsAdded() As Integer = 0

    <DataMember()> _
    Public Property FileResult() As Integer = 0

    Public Sub New()
    End Sub

End Class
