Imports System.Runtime.Serialization

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class ConnectParams
   Implements IExtensibleDataObject

   ''' <summary>
   ''' The service and the client name some codes differently: BadVersion, BadState and
   ''' ServiceDenied are the client's names of the service's codes.
   ''' </summary>
   Public Enum ResultCodes As Integer
      None = 0
      Success = 1
      InvalidContractVersion = 2
      BadVersion = InvalidContractVersion
      IncorrectTrackVersion = 3
      BadState = IncorrectTrackVersion
      RemoteDenied = 4
      InvalidPassword = 5
      ServiceDenied = InvalidPassword
   End Enum

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property ResultCode As ResultCodes = ResultCodes.None
   <DataMember> Public Property ServiceVersion As String = ""
   <DataMember> Public Property ContractVersion As Integer = 0
   <DataMember> Public Property AccessToken As String = ""
   <DataMember> Public Property ServiceState As TrackParams = Nothing

   Public Sub New(ByVal code As ResultCodes)
      ResultCode = code
   End Sub

End Class
