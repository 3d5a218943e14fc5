' Wraps the service's test calls (adding a test item range, cancelling email, MQTT and VAlert
' tests, and changing a test method) so each one returns a ProxyResult instead of throwing. Each
' method first awaits CheckContinueAsync and calls m_Client only when that check is Ready. A
' ServiceDeniedException fault becomes ServiceDenied, and any other exception is traced and the
' result returned as it stands. AddTestItemRangeAsync and ChangeTestMethodAsync also handle
' SystemMatchException faults by reporting SynchRequired and starting a synch.
Imports System.ServiceModel

Imports StatusMonitor.Client.Proxy.ProxySupport
Imports StatusMonitor.Client.ClientSupport
Imports StatusMonitor.Converters
Imports StatusMonitor.Client.Proxy.MonitorClient
Imports StatusMonitor.Contracts
Imports StatusMonitor.DataItems
Imports StatusMonitor.Diagnostics


Namespace Proxy
Partial Friend Class ClientProxy : Implements IDisposable, Contracts.IMonitorEvents

#Region "Test Functions"
    Public Async Function AddTestItemRangeAsync(Item As TestClient, UpperIP As String, DelayedSynch As Boolean) As Task(Of ProxyResult)
        Dim res As New ProxyResult
        Try
            ' If either argument is Nothing, no call is made and the default result is returned.
            If Item IsNot Nothing And UpperIP IsNot Nothing Then
                res = Await CheckContinueAsync()
                If res.Ready Then
                    ' Replaces the check's result so that only the outcome of the service call is
                    ' reported.
                    res = New ProxyResult
                    Dim item1 As TestItem = Converters.TestConverter.ToContract(Item)
                    Dim res1 = Await m_Client.AddTestItemRangeAsync(item1, UpperIP)
                    ' A Nothing response counts as failure, because a Nothing Boolean? is false in
                    ' an If test.
                    If res1?.Result Then
                        res.Code = ProxyCodes.Success
                        ' With DelayedSynch set, the caller is expected to synch later, for
                        ' example after several adds.
                        If Not DelayedSynch Then SynchNow(False)
                    End If
                End If
            End If
        Catch ex As FaultException(Of SystemMatchException)
            ' The synch runs even when DelayedSynch was requested, because the fault means the
            ' client's state no longer matches the server's.
            res.Code = ProxyCodes.SynchRequired
            SynchNow(False)
        Catch ex As FaultException(Of ServiceDeniedException)
            res.Code = ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Follows the same check-then-call pattern as the other calls, but never triggers a synch.
    ''' </summary>
    Public Async Function CancelTestEMailAsync() As Task(Of ProxyResult)
        Dim res As New ProxyResult
        Try
            res = Await CheckContinueAsync()
            If res.Ready Then
                res = New ProxyResult
                Dim res1 = Await m_Client.CancelTestEmailAsync
                If res1 Then
                    res.Code = ProxyCodes.Success
                End If
            End If
        Catch ex As FaultException(Of ServiceDeniedException)
            res.Code = ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return res
    End Function

    Public Async Function CancelTestMQTTAsync(MessageID As String) As Task(Of ProxyResult)
        Dim res As New ProxyResult
        Try
            res = Await CheckContinueAsync()
            If res.Ready Then
                res = New ProxyResult
                ' MessageID is passed to the service as given, without a local check for Nothing.
                Dim res1 = Await m_Client.CancelTestMQTTAsync(MessageID)
                If res1 Then
                    res.Code = ProxyCodes.Success
                End If
            End If
        Catch ex As FaultException(Of ServiceDeniedException)
            res.Code = ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return res
    End Function

    Public Async Function CancelTestVAlertAsync() As Task(Of ProxyResult)
        Dim res As New ProxyResult
        Try
            res = Await CheckContinueAsync()
            If res.Ready Then
                res = New ProxyResult
                Dim res1 = Await m_Client.CancelTestVAlertAsync
                If res1 Then
                    res.Code = ProxyCodes.Success
                End If
            End If
        Catch ex As FaultException(Of ServiceDeniedException)
            res.Code = ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return res
    End Function

    Public Async Function ChangeTestMethodAsync(params As DataItems.ChangeTestParams, DelayedSynch As Boolean) As Task(Of ProxyResult(Of DataItems.CountStateResult))
        Dim res As New ProxyResult(Of DataItems.CountStateResult)
        Try
            ' Item is set first, so callers get a non-Nothing Item even when the check fails or an
            ' exception is thrown.
            res.Item = New DataItems.CountStateResult
            Dim pres = Await CheckContinueAsync()
            If pres.Ready Then
                Dim param = Converters.ChangeTestParamsConverter.Convert(params)
                Dim res1 As Contracts.CountStateResult = Await m_Client.ChangeTestMethodAsync(param)
                res.Item = CountStateResultConverter.Convert(res1)
                ' A count of zero still reports Success at the line below, but the server state is
                ' left alone and no synch runs.
                If res.Item.Count > 0 Then
                    m_State.SetServerState(res.Item.State)
                    If Not DelayedSynch Then
                        SynchNow(False)
                    End If
                End If
                res.Code = ProxyCodes.Success
            Else
                ' When the check is not Ready, its outcome is passed on through Merge instead of a
                ' blank result.
                res.Merge(pres)
            End If
        Catch ex As FaultException(Of SystemMatchException)
            res.Code = ProxyCodes.SynchRequired
            ' The synch is forced regardless of DelayedSynch, as in AddTestItemRangeAsync.
            SynchNow(False)
        Catch ex As FaultException(Of ServiceDeniedException)
            res.Code = ProxyCodes.ServiceDenied
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return res
    End Function
#End Region

End Class
End Namespace
