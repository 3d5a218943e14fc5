' Three async operations move files between the client and the monitoring service and return a
' ProxyResult whose Code is set to Success only when the last step is reached, or to a fault code
' when a known fault is caught. Each follows one sequence: readiness check with
' CheckContinueAsync, transfer info from m_Client, file streaming through a FileTransferProxy from
' GetTransferProxy, and, for the two uploads, a second readiness check before asking the service
' to open the stored file. A SystemMatchException fault sets SynchRequired and calls
' SynchNow(False); a ServiceDeniedException fault sets ServiceDenied; any other exception is only
' traced.
#Region "Imports statements"

Imports System.ServiceModel
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports StatusMonitor.Contracts
Imports StatusMonitor.Converters
Imports StatusMonitor.DataItems
Imports StatusMonitor.Client.Proxy.ProxySupport
Imports System.ServiceModel.Description
Imports System.Windows.Threading

#End Region

Namespace Proxy

    Partial Friend Class ClientProxy
        Implements IMonitorEvents
        Implements IDisposable

#Region "Task based operations"

        ''' <summary>
        ''' LocalFile is the download destination and info.FileName the server-side name; Token is
        ''' passed only to the transfer itself, not to the service calls.
        ''' </summary>
        Public Async Function RequestConfigDownloadAsync(LocalFile As String, Token As CancellationToken) As Task(Of ProxyResult)

            Dim Result As New ProxyResult

            Try

                ' Unlike the open methods, a failed readiness check here returns without merging
                ' the check's errors or warnings into Result.
                If Not (Await CheckContinueAsync()).Ready Then
                    Return Result
                End If

                Dim info As FileTransferInfo =
                    Await m_Client.RequestConfigDownloadAsync(
                        )

                ' Returning here leaves Code unset, so the caller sees a non-success result
                ' without any exception.
                If Not info.Result Then
                    Return Result
                End If

                ' success stays False when GetTransferProxy returns Nothing, so no Success code is
                ' set in that case.
                Dim success As Boolean

                ' Using disposes the transfer proxy even when the download throws; the exception
                ' then reaches the Catch blocks below.
                Using transfer As FileTransferProxy = GetTransferProxy()

                    If transfer IsNot Nothing Then
                        success = Await transfer.DownloadFileAsync(LocalFile, info.FileName, Token)
                    End If

                End Using

                If success Then
                    Result.Code = ProxyCodes.Success
                End If

            Catch ex As FaultException(Of SystemMatchException)

                Result.Code = ProxyCodes.SynchRequired
                ' Passing False to SynchNow here, and in the other two handlers, differs from the
                ' True used after a successful config open.
                Me.SynchNow(False)

            Catch ex As FaultException(Of ServiceDeniedException)

                Result.Code = ProxyCodes.ServiceDenied

            Catch ex As Exception

                ' Any other exception is swallowed after tracing, and Result is returned with
                ' whatever Code it had.
                Trace.WriteLine(ex.ToString)

            End Try

            Return Result

        End Function

        Public Async Function RequestOpenConfigFileAsync(
            LocalFile As String,
            DelayedSynch As Boolean,
            Token As CancellationToken
            ) As Task(Of ProxyResult(Of DataItems.FileStateResult))

            Dim Result As New ProxyResult(Of DataItems.FileStateResult)

            Try

                ' Item is assigned before any await so every return path, including the fault
                ' handlers, hands back an Item object.
                Result.Item = New DataItems.FileStateResult

                ' Only the file name part of LocalFile is kept, e.g. "C:\cfg\site.xml" gives
                ' "site.xml"; it is sent to OpenConfigFileAsync alongside the transfer name the
                ' server chose.
                Dim RemoteFile As String = System.IO.Path.GetFileName(LocalFile)

                Dim check As ProxyResult = Await CheckContinueAsync()
                If Not check.Ready Then

                    ' Make sure errors/warnings get transfered
                    Result.Merge(check)
                    Return Result
                End If

                'Request file upload
                Dim info As FileTransferInfo =
                    Await m_Client.RequestFileUploadAsync(
                        )

                If Not info.Result Then
                    Return Result
                End If

                Dim Success As Boolean

                Using transfer As FileTransferProxy = GetTransferProxy()

                    If transfer IsNot Nothing Then
                        Dim Response As UploadResponse =
                            Await transfer.UploadFileAsync(LocalFile, info.FileName, Token)

                        Success = Response.UploadSucceeded
                    End If
                End Using

                'Open the previously uploaded file
                If Success Then

                    ' Readiness is rechecked between the upload and the open call; on failure the
                    ' check's messages are merged and Code stays unset.
                    check = Await CheckContinueAsync()
                    If Not check.Ready Then

                        ' Make sure errors/warnings get transfered
                        Result.Merge(check)
                        Return Result
                    End If

                    Dim state As Contracts.FileStateResult =
                        Await m_Client.OpenConfigFileAsync(
                            info.FileName,
                            RemoteFile
                            )

                    Result.Item = FileStateResultConverter.Convert(state)

                    ' Server state is applied only when the converted result reports success;
                    ' SynchNow(True) runs at once unless the caller deferred it with DelayedSynch.
                    If Result.Item.Result Then

                        m_State.SetServerState(
                            Result.Item.State
                            )

                        If Not DelayedSynch Then
                            SynchNow(True)
                        End If

                    End If

                    ' Success is set whenever the open call returned, even if Item.Result is
                    ' False, so callers must inspect Item for the outcome.
                    Result.Code = ProxyCodes.Success

                End If

            Catch ex As FaultException(Of SystemMatchException)

                Result.Code = ProxyCodes.SynchRequired
                Me.SynchNow(False)

            Catch ex As FaultException(Of ServiceDeniedException)

                Result.Code = ProxyCodes.ServiceDenied

            Catch ex As Exception

                Trace.WriteLine(ex.ToString)

            End Try

            Return Result

        End Function

        Public Async Function RequestOpenImportFileAsync(
            LocalFile As String,
            DelayedSynch As Boolean,
            Token As CancellationToken
            ) As Task(Of ProxyResult(Of DataItems.FileStateResult))

            ' Unlike the config open, no remote file name is derived; OpenImportFileAsync gets
            ' only the transfer name.
            Dim Result As New ProxyResult(Of DataItems.FileStateResult)

            Try

                Result.Item = New DataItems.FileStateResult

                Dim check As ProxyResult = Await CheckContinueAsync()
                If Not check.Ready Then

                    ' Make sure errors/warnings get transfered
                    Result.Merge(check)
                    Return Result
                End If

                'Request file upload
                Dim info As FileTransferInfo =
                    Await m_Client.RequestFileUploadAsync(
                        )

                If Not info.Result Then
                    Return Result
                End If

                Dim Success As Boolean

                Using transfer As FileTransferProxy = GetTransferProxy()

                    If transfer IsNot Nothing Then
                        Dim Response As UploadResponse =
                            Await transfer.UploadFileAsync(LocalFile, info.FileName, Token)

                        Success = Response.UploadSucceeded
                    End If
                End Using

                If Success Then

                    check = Await CheckContinueAsync()
                    If Not check.Ready Then

                        ' Make sure errors/warnings get transfered
                        Result.Merge(check)
                        Return Result
                    End If

                    Dim state As Contracts.FileStateResult =
                        Await m_Client.OpenImportFileAsync(
                            info.FileName
                            )

                    Result.Item = FileStateResultConverter.Convert(state)

                    ' The import decides by ItemsAdded rather than Item.Result: an import that
                    ' added nothing leaves m_State untouched and triggers no sync.
                    If Result.Item.ItemsAdded > 0 Then

                        m_State.SetServerState(
                            Result.Item.State
                            )

                        If Not DelayedSynch Then
                            ' This sync passes False, whereas a successful config open passes
                            ' True.
                            SynchNow(False)
                        End If

                    End If

                    ' As with the config open, Success means the open call returned, not that any
                    ' items were imported.
                    Result.Code = ProxyCodes.Success

                End If

            Catch ex As FaultException(Of SystemMatchException)

                Result.Code = ProxyCodes.SynchRequired
                Me.SynchNow(False)

            Catch ex As FaultException(Of ServiceDeniedException)

                Result.Code = ProxyCodes.ServiceDenied

            Catch ex As Exception

                Trace.WriteLine(ex.ToString)

            End Try

            Return Result

        End Function

#End Region

    End Class

End Namespace
