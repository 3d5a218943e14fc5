Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports System.IO
Imports StatusMonitor.Contracts
Imports StatusMonitor.Client.Proxy.ProxySupport
Imports StatusMonitor.Support.FileValidation
Imports StatusMonitor.Support.FileControl
Imports StatusMonitor.Support.ThreadSupport

Namespace Proxy

    ''' <summary>Client and methods for accessing the file transfer service.</summary>
    ''' <remarks></remarks>
    Friend Class FileTransferProxy
        Implements IDisposable

#Region "Constants"

        ''' <summary>
        ''' Bytes read per pass of the download loop. A larger value only changes how many reads a
        ''' file takes.
        ''' </summary>
        Private Const BUFFER_SIZE As Integer = 2048
        ''' <summary>
        ''' Milliseconds (10 seconds) to wait for the channel to open before reporting Timeout.
        ''' </summary>
        Private Const CONNECT_TIMEOUT As Integer = 10000

#End Region

#Region "Private Declarations"

        ''' <summary>
        ''' Guards m_Client and m_Factory so CancelCommand can abort from another thread while a
        ''' transfer runs.
        ''' </summary>
        Private m_ClientLock As New Object
        Private m_Disposed As Boolean = False
        Private m_SessionInfo As SessionInfo = Nothing
        Private m_Client As IFileTransferService = Nothing
        Private m_Factory As ChannelFactory(Of IFileTransferService) = Nothing
        Private m_InUse As Boolean = False

#End Region

#Region "Delegates"

        ''' <summary>
        ''' These match DownloadFile and UploadFile so the Async methods can run them on a pool
        ''' thread through BeginInvoke.
        ''' </summary>
        Private Delegate Function DownloadFileDelegate(ByVal LocalFile As String,
                                                       ByVal RemoteFile As String,
                                                       ByVal Token As CancellationToken) As Boolean
        Private Delegate Function UploadFileDelegate(ByVal LocalFile As String,
                                                     ByVal RemoteFile As String,
                                                     ByVal Token As CancellationToken) As UploadResponse

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Default constructor
        ''' </summary>
        ''' <param name="si">description the connection parameters</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal si As SessionInfo)
            MyBase.New
            m_SessionInfo = si   'Save connection parameters
        End Sub

#End Region

#Region "IDisposable"

        ''' <summary>Dispose of the current object instance</summary>
        ''' <remarks></remarks>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            Try
                ' m_Disposed is set first so that a repeated or failing Dispose does not try to
                ' close the connection again.
                If Not m_Disposed Then
                    m_Disposed = True
                    ' Only the public Dispose passes True. With False nothing is released.
                    If disposing Then
                        CloseConnection()
                    End If
                End If
            Catch ex As Exception
                'Ignore
            End Try
        End Sub

        ''' <summary>Dispose of the current object instance</summary>
        ''' <remarks></remarks>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                Dispose(True)
                GC.SuppressFinalize(Me)
            Catch ex As Exception
                'Ignore
            End Try
        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>Cancel any active command and close the session</summary>
        ''' <remarks></remarks>
        Private Sub CancelCommand()

            Const FUNCTION_NAME As String = "CancelCommand"

            Try

                ' Abort returns at once and makes any call blocked on the channel fail, which is
                ' what lets a waiting transfer end.
                SyncLock m_ClientLock
                    If m_Client IsNot Nothing Then
                        DirectCast(m_Client, IClientChannel).Abort()  'Cancel any pending command
                    End If  'Make sure client was actually created
                End SyncLock

            Catch ex As Exception
                'Ignore any errors
            End Try

        End Sub

        ''' <summary>Check to see if the client is currently open</summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ClientIsOpen() As Boolean

            Const FUNCTION_NAME As String = "ClientIsOpen"

            Try

                ClientIsOpen = False

                SyncLock m_ClientLock
                    ' Only the Opened state counts. Created, Opening, Faulted and Closed all
                    ' report False.
                    If m_Client IsNot Nothing AndAlso DirectCast(m_Client, ICommunicationObject).State = CommunicationState.Opened Then
                        ClientIsOpen = True
                    End If  'Make sure client is already created
                End SyncLock

            Catch ex As Exception
                Return ClientIsOpen
            End Try

        End Function

        ''' <summary>Claim the proxy for one transfer if no other transfer holds it</summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function TryBeginTransfer() As Boolean
            SyncLock m_ClientLock
                If m_InUse OrElse ClientIsOpen() Then Return False
                m_InUse = True
                Return True
            End SyncLock
        End Function

        ''' <summary>Close down any active connection</summary>
        ''' <remarks></remarks>
        Private Sub CloseConnection()

            Const FUNCTION_NAME As String = "CloseConnection"

            Try

                ' DestroyClient and DestroyFactory take no lock of their own, so they are called
                ' only while m_ClientLock is held. The client goes before its factory.
                SyncLock m_ClientLock
                    DestroyClient()    'Get rid of the current client instance
                    DestroyFactory()   'Destroy active factory instance
                End SyncLock

            Catch ex As Exception
                'Ignore any errors
            End Try

        End Sub

        ''' <summary>Connect to the target WCF service and return an error code, if any</summary>
        ''' <param name="Token">indicates if the operation should be aborted</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ConnectToService(ByVal Token As CancellationToken) As ProxyResult

            Const FUNCTION_NAME As String = "ConnectToService"

            Dim blnOpen As Boolean
            Dim blnValid As Boolean
            Dim iarResult As IAsyncResult
            Dim iIndex As Integer
            Dim wh(1) As WaitHandle
            Dim Result As New ProxyResult

            Try

                ' The lock covers only building the factory and channel. It is released before
                ' BeginOpen so CancelCommand can take it and abort during the wait.
                SyncLock (m_ClientLock)

                    'Create a new channel factory
                    If m_SessionInfo.IsRemote Then
                        'Create client channel for remote service
                        m_Factory = New ChannelFactory(Of IFileTransferService)(m_SessionInfo.EndpointName,
                                                                                m_SessionInfo.RemoteAddress)
                        ' The binding comes from the endpoint configuration named by EndpointName.
                        ' A binding the session rejects ends with BadConfig before any channel
                        ' exists.
                        blnValid = SessionInfo.IsValidRemoteBinding(m_Factory.Endpoint.Binding)
                    Else
                        'Create client channel for local service
                        m_Factory = New ChannelFactory(Of IFileTransferService)(m_SessionInfo.EndpointName)
                        blnValid = SessionInfo.IsValidLocalBinding(m_Factory.Endpoint.Binding)
                    End If  'Remote connection

                    'Abort if service is not properly configured
                    If Not blnValid Then
                        Result.Code = ProxyCodes.BadConfig
                        ' Exit Try still runs the Finally block, which closes the factory because
                        ' Code is not Success.
                        Exit Try
                    End If  'Bad configuration

                    'Add client behavior to enable callbacks
                    m_Factory.Endpoint.Behaviors.Add(New ClientMsgBehavior())

                    'If we have Windows account settings, apply them to the client credential object
                    If m_SessionInfo.WinAccount IsNot Nothing Then
                        'Add credentials to the channel
                        m_Factory.Credentials.Windows.ClientCredential.Domain = m_SessionInfo.WinAccount.Domain
                        m_Factory.Credentials.Windows.ClientCredential.UserName = m_SessionInfo.WinAccount.UserName
                        m_Factory.Credentials.Windows.ClientCredential.Password = m_SessionInfo.WinAccount.Password
                    End If  'Check for windows credentials

                    'Create the new channel instance
                    If Not Token.IsCancellationRequested Then
                        ' CreateChannel opens the factory, so the behavior and credentials above
                        ' must already be set at this point.
                        m_Client = m_Factory.CreateChannel()
                        ' blnOpen is True only when a channel was created. A cancelled token
                        ' leaves Code at None, and Finally tears down the factory.
                        blnOpen = True
                    End If  'Make sure we haven't timed-out

                End SyncLock  'm_ClientLock

                'Make sure we were able to create a new client instance
                If blnOpen And Not Token.IsCancellationRequested Then
                    'Try to open the new channel and wait for an answer
                    iarResult = DirectCast(m_Client, IClientChannel).BeginOpen(Nothing, Nothing)
                    'Wait for the asynchronous call to complete
                    wh(0) = Token.WaitHandle
                    wh(1) = iarResult.AsyncWaitHandle
                    'Wait for a response
                    iIndex = WaitHandle.WaitAny(wh,
                                                CONNECT_TIMEOUT)
                    ' WaitAny returns 1 when the open finished, 0 when the token fired, and
                    ' WaitHandle.WaitTimeout (258) after 10 seconds. Any other value above 0 is
                    ' therefore a timeout. If both handles are signalled, the lower index 0 wins
                    ' and the result is Cancelled.
                    If iIndex = 1 Then  'Call completed
                        'Complete the call
                        DirectCast(m_Client, IClientChannel).EndOpen(iarResult)
                        ' If EndOpen returns without the channel reaching Opened, Code stays None
                        ' and Finally closes the connection.
                        If ClientIsOpen() Then
                            Result.Code = ProxyCodes.Success
                        End If
                    Else
                        If iIndex > 0 Then
                            Result.Code = ProxyCodes.Timeout
                        Else
                            Result.Code = ProxyCodes.Cancelled
                        End If  'timeout/cancel
                        ' Aborts the half-open channel so the pending BeginOpen cannot complete
                        ' later on its own.
                        CancelCommand()
                    End If  'cancel vs. connect
                End If  'Open if we could create a new channel

            Catch ex As EndpointNotFoundException
                ' These WCF exceptions derive from CommunicationException, so they must stay above
                ' its handler. Errors reaching the last two handlers leave Code at None.
                Result.Code = ProxyCodes.NotFound
            Catch ex As System.ServiceModel.Security.SecurityNegotiationException
                Result.Code = ProxyCodes.WindowsDenied
            Catch ex As System.ServiceModel.Security.SecurityAccessDeniedException
                Result.Code = ProxyCodes.WindowsDenied
            Catch ex As FaultException(Of ServiceDeniedException)
                Result.Code = ProxyCodes.ServiceDenied
            Catch ex As CommunicationException
                Trace.WriteLine(ex.ToString)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' Every result other than Success, including None, Timeout and Cancelled, leaves
                ' no client or factory behind.
                If Result.Code <> ProxyCodes.Success Then
                    CloseConnection()
                End If
            End Try

            Return Result

        End Function

        ''' <summary>Destroy the current client instance</summary>
        ''' <remarks></remarks>
        Private Sub DestroyClient()

            Const FUNCTION_NAME As String = "DestroyClient"

            Try

                If m_Client IsNot Nothing Then
                    Try
                        DirectCast(m_Client, IDisposable).Dispose()
                    Catch ex As Exception
                        DirectCast(m_Client, IClientChannel).Abort()
                        DirectCast(m_Client, IDisposable).Dispose()
                    End Try
                End If

            Catch ex As Exception
                'Ignore any errors
            Finally
                m_Client = Nothing
            End Try

        End Sub

        ''' <summary>Destroy the current client channel factory</summary>
        ''' <remarks></remarks>
        Private Sub DestroyFactory()

            Const FUNCTION_NAME As String = "DestroyFactory"

            Try

                If m_Factory IsNot Nothing Then
                    Try
                        DirectCast(m_Factory, IDisposable).Dispose()
                    Catch ex As Exception
                        m_Factory.Abort()
                        DirectCast(m_Factory, IDisposable).Dispose()
                    End Try
                End If

            Catch ex As Exception
                'Ignore any errors
            Finally
                m_Factory = Nothing
            End Try

        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>Download the specified file from the remote server</summary>
        ''' <param name="LocalFile">path to the anticipated local disk file</param>
        ''' <param name="RemoteFile">relative path of the requested file from the server</param>
        ''' <param name="Token">used to abort a pending call</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DownloadFile(ByVal LocalFile As String,
                                     ByVal RemoteFile As String,
                                     ByVal Token As CancellationToken) As Boolean

            Const FUNCTION_NAME As String = "DownloadFile"

            Dim blnSuccess As Boolean
            Dim strCheckSum As String
            Dim iBytes As Integer
            Dim strTemp As String = ""
            Dim oRequest As DownloadRequest
            Dim oResponse As DownloadResponse
            Dim bytBuffer(BUFFER_SIZE - 1) As Byte

            ' A call made while a channel is already open does nothing and returns False, so only
            ' one transfer runs per instance.
            If TryBeginTransfer() Then

                Try

                    ' GetTempFileName creates an empty file, which is why the stream below opens
                    ' it with FileMode.Open rather than creating it.
                    strTemp = IO.Path.GetTempFileName

                    'Make sure we have a connection to the service
                    If ConnectToService(Token).Success Then

                        'Create new download request object
                        oRequest = New DownloadRequest
                        oRequest.FileName = RemoteFile

                        'Call the interface method on the service to initiate the download
                        Using ioDownload As New FileStream(strTemp,
                                                           IO.FileMode.Open,
                                                           IO.FileAccess.Write,
                                                           IO.FileShare.None)
                            'Download the requested file
                            oResponse = m_Client.DownloadFile(oRequest)
                            ' Read returns 0 at the end of the stream. A cancelled token also
                            ' stops the loop, leaving a partial temp file.
                            iBytes = oResponse.DataStream.Read(bytBuffer, 0, BUFFER_SIZE)
                            While (iBytes > 0) And Not Token.IsCancellationRequested
                                ioDownload.Write(bytBuffer, 0, iBytes)
                                iBytes = oResponse.DataStream.Read(bytBuffer, 0, BUFFER_SIZE)
                            End While
                            ' The file must be complete on disk before GetMD5HashFromFile reads
                            ' it.
                            ioDownload.Flush()
                            ioDownload.Close()
                        End Using

                        'Confirm valid file checksum
                        strCheckSum = GetMD5HashFromFile(strTemp)
                        ' After a cancel the file is never copied, whatever its checksum. StrComp
                        ' with CompareMethod.Binary is case-sensitive, so both hashes must use the
                        ' same letter case.
                        If (Not Token.IsCancellationRequested) AndAlso
                           StrComp(strCheckSum, oResponse.CheckSum, CompareMethod.Binary) = 0 Then
                            'Save the downloaded file to the target location
                            blnSuccess = CopyFile(strTemp, LocalFile)
                        End If  'Download request succeeded

                    End If  'ConnectToService

                Catch ex As FaultException(Of ServiceDeniedException)
                    'Ignore
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    ' The connection is closed and the temp file handed to RemoveFile on every
                    ' path, success or failure.
                    CloseConnection()
                    RemoveFile(strTemp)
                    SyncLock m_ClientLock
                        m_InUse = False
                    End SyncLock
                End Try

            End If  'Client needs to be closed

            ' False unless the checksum matched and CopyFile returned True. A
            ' ServiceDeniedException fault gives False without a trace line.
            Return blnSuccess

        End Function

        ''' <summary>Upload the client log file to the monitor host</summary>
        ''' <returns></returns>
        ''' <param name="LocalFile">path to the file to be uploaded</param>
        ''' <param name="RemoteFile">path to appropriate destination folder on the monitor host</param>
        ''' <param name="Token"> used to abort the current command</param>
        ''' <remarks>This is a generic upload method</remarks>
        Public Function UploadFile(ByVal LocalFile As String,
                                   ByVal RemoteFile As String,
                                   ByVal Token As CancellationToken) As UploadResponse

            Const FUNCTION_NAME As String = "UploadFile"

            Dim strCheckSum As String
            Dim oRequest As UploadRequest
            Dim oResponse As New UploadResponse

            ' As in DownloadFile, nothing is sent while a channel is open, and the caller gets an
            ' empty UploadResponse.
            If TryBeginTransfer() Then

                ' The checksum is taken before connecting. A blank hash means no connection is
                ' made, and an exception ends in the catch below with the default response.
                Try

                    'Get the CheckSum for the current file
                    strCheckSum = GetMD5HashFromFile(LocalFile)

                    'Make sure we have a connection to the service
                    If Not String.IsNullOrWhiteSpace(strCheckSum) AndAlso
                       ConnectToService(Token).Success Then

                        'Create new upload request object
                        oRequest = New UploadRequest
                        ' The request reads from ioUpload, so the file stays open until the
                        ' service call returns and only then is disposed.
                        oRequest.FileName = RemoteFile
                        oRequest.CheckSum = strCheckSum

                        'Get the data from the sender and write to the local disk
                        Using ioUpload As New FileStream(LocalFile,
                                                         IO.FileMode.Open,
                                                         IO.FileAccess.Read,
                                                         IO.FileShare.Read)
                            'Assign file stream to request object
                            oRequest.DataStream = ioUpload
                            'Call the interface method on the service
                            oResponse = m_Client.UploadFile(oRequest)
                        End Using

                    End If  'ConnectToService

                Catch ex As FaultException(Of ServiceDeniedException)
                    'Ignore
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    CloseConnection()
                    SyncLock m_ClientLock
                        m_InUse = False
                    End SyncLock
                End Try

            End If  'Client needs to be closed

            ' On any failure, including a ServiceDeniedException fault, this is the UploadResponse
            ' created at the start.
            Return oResponse

        End Function

#End Region

#Region "Async Methods"

        ''' <summary>Download the specified file from the remote server</summary>
        ''' <param name="LocalFile">path to the anticipated local disk file</param>
        ''' <param name="RemoteFile">relative path of the requested file from the server</param>
        ''' <param name="Token">used to abort a pending call</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Async Function DownloadFileAsync(ByVal LocalFile As String,
                                                ByVal RemoteFile As String,
                                                ByVal Token As CancellationToken) As Task(Of Boolean)

            Dim iarResult As IAsyncResult
            Dim dDownload As DownloadFileDelegate
            Dim iIndex As Integer
            Dim wh(1) As WaitHandle
            Dim blnResult As Boolean

            ' This is the same guard as DownloadFile: it returns False without starting when a
            ' channel is already open.
            If Not ClientIsOpen() Then
                Try
                    dDownload = AddressOf DownloadFile
                    ' BeginInvoke on a delegate runs DownloadFile on a thread-pool thread. This
                    ' form of invocation exists only on .NET Framework.
                    iarResult = dDownload.BeginInvoke(LocalFile,
                                                      RemoteFile,
                                                      Token,
                                                      Nothing,
                                                      Nothing)
                    'Wait for the command to timeout or abort
                    wh(0) = Token.WaitHandle
                    ' Index 0 is the token and index 1 the worker call, so the wait ends on
                    ' whichever of cancellation or completion comes first.
                    wh(1) = iarResult.AsyncWaitHandle
                    'Wait for a response
                    iIndex = Await WaitAnyAsync(wh, -1)
                    'If cancelled, abort the current command
                    If iIndex = 0 Then
                        ' Aborting the channel makes the blocked service call inside DownloadFile
                        ' fail so the worker thread can finish.
                        CancelCommand()
                    End If  'Abort
                    'Wait for the call to complete
                    Await WaitOneAsync(iarResult.AsyncWaitHandle, -1)
                    'End the send operation
                    blnResult = dDownload.EndInvoke(iarResult)
                    ' EndInvoke runs only after completion has been awaited. The wait handle is
                    ' disposed once the call has ended.
                    iarResult.AsyncWaitHandle.Dispose()
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                End Try
            End If

            ' False after cancellation, failure inside DownloadFile, or any exception here.
            Return blnResult

        End Function

        ''' <summary>Upload the client log file to the monitor host</summary>
        ''' <returns></returns>
        ''' <param name="LocalFile">path to the file to be uploaded</param>
        ''' <param name="RemoteFile">path to appropriate destination folder on the monitor host</param>
        ''' <param name="Token"> used to abort the current command</param>
        ''' <remarks>This is a generic upload method</remarks>
        Public Async Function UploadFileAsync(ByVal LocalFile As String,
                                              ByVal RemoteFile As String,
                                              ByVal Token As CancellationToken) As Task(Of UploadResponse)

            Dim iarResult As IAsyncResult
            Dim dUpload As UploadFileDelegate
            Dim oResult As New UploadResponse   'Set default result
            Dim iIndex As Integer
            Dim wh(1) As WaitHandle

            ' This mirrors DownloadFileAsync and returns the default UploadResponse when skipped,
            ' cancelled or failed.
            If Not ClientIsOpen() Then

                Try

                    dUpload = AddressOf UploadFile
                    iarResult = dUpload.BeginInvoke(LocalFile,
                                                    RemoteFile,
                                                    Token,
                                                    Nothing,
                                                    Nothing)
                    'Wait for the command to timeout or abort
                    wh(0) = Token.WaitHandle
                    wh(1) = iarResult.AsyncWaitHandle
                    'Wait for a response
                    iIndex = Await WaitAnyAsync(wh, -1)
                    'If cancelled, abort the current command
                    If iIndex = 0 Then
                        ' As in DownloadFileAsync, the abort lets the blocked UploadFile call
                        ' return.
                        CancelCommand()
                    End If  'Abort
                    'Wait for the call to complete
                    Await WaitOneAsync(iarResult.AsyncWaitHandle, -1)
                    'End the send operation
                    oResult = dUpload.EndInvoke(iarResult)
                    iarResult.AsyncWaitHandle.Dispose()

                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                End Try

            End If  'Client needs to be closed

            Return oResult

        End Function

#End Region

    End Class 'FileTransferProxy

End Namespace
