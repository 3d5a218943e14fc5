Imports System.IO
Imports System.ServiceModel
Imports MonitorContracts = StatusMonitor.Contracts
Imports MonitorSupport = StatusMonitor.Support

''' <summary>
''' Serves and receives the files that MonitorServer reserves in its TempFilesPath
''' (RequestConfigDownload, RequestFileUpload). A request must carry the access token that the
''' last validated MonitorServer request handed on, and may only name a reserved file.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FileTransferServer
    Implements MonitorContracts.IFileTransferService

    Public Shared Property AccessToken As String = ""

    Private ReadOnly m_Server As MonitorServer

    Public Sub New(ByVal Server As MonitorServer)
        m_Server = Server
    End Sub

    Public Function DownloadFile(ByVal Request As MonitorContracts.DownloadRequest) As MonitorContracts.DownloadResponse Implements MonitorContracts.IFileTransferService.DownloadFile
        Dim FullPath As String = ReservedFile(Request.FileName)
        Dim RetVal As New MonitorContracts.DownloadResponse
        RetVal.CheckSum = MonitorSupport.FileValidation.GetMD5HashFromFile(FullPath)
        RetVal.DataStream = File.OpenRead(FullPath)
        Return RetVal
    End Function

    ''' <summary>
    ''' A file whose checksum does not match what the client sent is removed again, so it can
    ''' not be opened as a configuration or import file.
    ''' </summary>
    Public Function UploadFile(ByVal Request As MonitorContracts.UploadRequest) As MonitorContracts.UploadResponse Implements MonitorContracts.IFileTransferService.UploadFile
        Dim FullPath As String = ReservedFile(Request.FileName)
        Dim RetVal As New MonitorContracts.UploadResponse
        Using Target As New FileStream(FullPath, FileMode.Truncate, FileAccess.Write)
            Request.DataStream.CopyTo(Target)
        End Using
        RetVal.FileName = Request.FileName
        RetVal.UploadSucceeded = StrComp(MonitorSupport.FileValidation.GetMD5HashFromFile(FullPath), Request.CheckSum, CompareMethod.Binary) = 0
        If Not RetVal.UploadSucceeded Then MonitorSupport.FileControl.RemoveFile(FullPath)
        Return RetVal
    End Function

    Private Function ReservedFile(ByVal FileName As String) As String
        Dim Token As String = Common.GetClientHeader(MonitorSupport.CustomHeaders.ACCESS_TOKEN)
        Dim FullPath As String = Path.Combine(m_Server.TempFilesPath, Path.GetFileName(FileName))
        If String.IsNullOrEmpty(Token) OrElse StrComp(Token, AccessToken, CompareMethod.Binary) <> 0 OrElse Not File.Exists(FullPath) Then
            Dim AccessException As New MonitorContracts.ServiceDeniedException("Access Denied.  Invalid file transfer request.")
            Throw New FaultException(Of MonitorContracts.ServiceDeniedException)(AccessException, AccessException.Message)
        End If
        Return FullPath
    End Function

End Class
