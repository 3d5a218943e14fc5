' Wraps remote service calls for server settings, test items, reserved-file checks and super-clear
' requests so that callers get a ProxyResult instead of an exception. Each method first awaits
' CheckContinueAsync, and if that reports not ready it passes that state on and stops before
' calling the service. Otherwise it calls m_Client, turns contract objects into client types
' through converters, and sets Success only on a usable reply. Service-denied faults become
' ServiceDenied, while other exceptions are traced and leave the code as it was. Removing a test
' item also updates m_State, and a system-match fault starts SynchNow.
Imports System.ServiceModel
Imports StatusMonitor.Contracts
Imports StatusMonitor.Converters


Namespace Proxy
Partial Friend Class ClientProxy
    Implements IDisposable, StatusMonitor.Contracts.IMonitorEvents


#Region " Server Settings Methods "

    Public Async Function GetServerSettingsAsync() As Task(Of ProxyResult(Of Settings.ServerSettings))
        Dim e_Result As New ProxyResult(Of Settings.ServerSettings)

        Try
            Dim retVal As ProxyResult
            retVal = Await CheckContinueAsync()
            ' When the check is not ready, Merge copies its state into the typed result and Exit
            ' Try jumps to the return, so no service call is made.
            If Not retVal.Ready Then
                e_Result.Merge(retVal)
                Exit Try
            End If

            Dim tmpSettings As Contracts.ServerSettings
            tmpSettings = Await m_Client.GetServerSettingsAsync
            ' A Nothing reply leaves Item unset and Code unchanged, which the caller sees as a
            ' non-success result.
            If tmpSettings IsNot Nothing Then
                e_Result.Item = ServerSettingsConverter.Convert(tmpSettings)
                e_Result.Code = ProxySupport.ProxyCodes.Success
            End If
        Catch ex As FaultException(Of ServiceDeniedException)
            e_Result.Code = ProxySupport.ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return e_Result
    End Function
#End Region

#Region " Test Data Methods "

    Public Async Function GetTestItemAsync(ByVal ItemID As String) As Task(Of ProxyResult(Of DataItems.TestClient))
        Dim e_Result As New ProxyResult(Of DataItems.TestClient)

        Try
            ' A null, empty or whitespace ID skips all work and returns the newly constructed
            ' result untouched.
            If Not String.IsNullOrWhiteSpace(ItemID) Then

                Dim retVal As ProxyResult
                retVal = Await CheckContinueAsync()
                If Not retVal.Ready Then
                    e_Result.Merge(retVal)
                    Exit Try
                End If

                Dim tmpItem As Contracts.TestItem
                tmpItem = Await m_Client.GetTestItemAsync(ItemID)
                If tmpItem IsNot Nothing Then
                    e_Result.Item = TestConverter.ToClient(tmpItem)
                    e_Result.Code = ProxySupport.ProxyCodes.Success
                End If
            End If
        Catch ex As FaultException(Of ServiceDeniedException)
            e_Result.Code = ProxySupport.ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return e_Result
    End Function

    Public Async Function CheckReservedFileAsync(ByVal FileName As String) As Task(Of ProxyResult(Of Boolean))
        Dim e_Result As New ProxyResult(Of Boolean)

        Try
            Dim retVal As ProxyResult
            retVal = Await CheckContinueAsync()
            If Not retVal.Ready Then
                e_Result.Merge(retVal)
                Exit Try
            End If

            ' FileName is not checked here. The boolean reply is stored as it is, and Success is
            ' set for both True and False, because Success only means the call completed.
            e_Result.Item = Await m_Client.IsReservedFileAsync(FileName)

            e_Result.Code = ProxySupport.ProxyCodes.Success
        Catch ex As FaultException(Of ServiceDeniedException)
            e_Result.Code = ProxySupport.ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return e_Result
    End Function

    Public Async Function RemoveTestItemAsync(ByVal ItemID As String) As Task(Of ProxyResult)
        Dim e_Result As New ProxyResult

        Try
            If Not String.IsNullOrWhiteSpace(ItemID) Then
                ' When not ready, the check's own result is returned. Once it is ready, it is
                ' replaced by a fresh result so that its readiness state does not carry into the
                ' outcome.
                e_Result = Await CheckContinueAsync()
                If Not e_Result.Ready Then
                    Exit Try
                End If
                e_Result = New ProxyResult

                Dim tmpResult As Contracts.TestStateResult
                tmpResult = Await m_Client.RemoveTestItemAsync(ItemID)
                ' The reply is cast to its StateResult base to read Result. Success also needs
                ' m_State.RemoveTestItemResult to accept the converted result, so a removal the
                ' server confirms but local state rejects still reports non-success.
                If tmpResult IsNot Nothing AndAlso CType(tmpResult, Contracts.StateResult).Result Then
                    Dim tmpStateResult = TestStateResultConverter.ToClient(tmpResult)
                    If m_State.RemoveTestItemResult(tmpStateResult) Then
                        e_Result.Code = ProxySupport.ProxyCodes.Success
                    End If
                End If
            End If
        Catch ex As FaultException(Of SystemMatchException)
            ' A system-match fault marks the result SynchRequired and calls SynchNow(False) before
            ' it is returned.
            e_Result.Code = ProxySupport.ProxyCodes.SynchRequired
            SynchNow(False)
        Catch ex As FaultException(Of ServiceDeniedException)
            e_Result.Code = ProxySupport.ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return e_Result
    End Function

#End Region

#Region " Task Methods "

    Public Async Function RequestExtSuperClearAsync(ByVal RequestID As String, ByVal ItemID As String, ByVal ClearFlags As List(Of Boolean)) As Task(Of ProxyResult)
        Dim e_Result As New ProxyResult

        Try
            e_Result = Await CheckContinueAsync()
            If Not e_Result.Ready Then
                Exit Try
            End If
            e_Result = New ProxyResult

            ' Success depends only on the boolean the service returns. RequestID, ItemID and
            ' ClearFlags are passed through unchecked.
            If Await m_Client.RequestExtSuperClearAsync(RequestID, ItemID, ClearFlags) Then
                e_Result.Code = ProxySupport.ProxyCodes.Success
            End If
        Catch ex As FaultException(Of ServiceDeniedException)
            e_Result.Code = ProxySupport.ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return e_Result
    End Function

#End Region

End Class

End Namespace
