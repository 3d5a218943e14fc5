Imports System.ServiceModel

#Region "Service Contracts"

''' <summary>
''' Separate from IMonitorService: no SessionMode and no callback contract, so streamed transfers
''' need no duplex session.
''' </summary>
<ServiceContract([Namespace]:=Constants.ContractNS)>
Public Interface IFileTransferService

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Functions narrowly limited to file transfer at the odd request of WCF designers
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function DownloadFile(ByVal Request As DownloadRequest) As DownloadResponse

    ''' <summary>
    ''' The stream is the body of the request. The file name and checksum arrive as headers.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function UploadFile(ByVal Request As UploadRequest) As UploadResponse

End Interface

#End Region
