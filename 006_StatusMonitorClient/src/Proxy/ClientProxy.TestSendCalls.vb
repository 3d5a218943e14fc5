' Wraps the server's relay-reset and test operations in async calls that report outcomes through a
' ProxyResult instead of throwing. Each call first awaits CheckContinueAsync and returns that
' result unchanged when it isn't Ready. It then sends the request through m_Client and builds a
' fresh ProxyResult whose Code becomes Success only on a confirmed reply. Relay-reset and run-test
' replies are converted to client data items and written into the shared m_State; the mail, MQTT
' and syslog tests only check the boolean reply.
Imports System.ServiceModel
Imports StatusMonitor.DataItems

Namespace Proxy
    Partial Friend Class ClientProxy
        Implements IDisposable, Contracts.IMonitorEvents

#Region "Async service calls with ProxyResult return"

        Public Async Function ResetRelayAsync() As System.Threading.Tasks.Task(Of ProxyResult)
            ' Created up front so the catch blocks always have an object to set a code on, even
            ' when CheckContinueAsync itself throws.
            Dim Result2 As New ProxyResult
            Try
                'Make sure we're allowed to 'talk' with the server
                Result2 = Await CheckContinueAsync()
                If Not Result2.Ready Then Return Result2
                'We're OK, try the request and return
                Result2 = New ProxyResult
                Dim res As Contracts.StateResult = Await m_Client.ResetRelayAsync()
                ' A Nothing reply or one with Result False leaves the fresh ProxyResult without
                ' Success, with no exception raised.
                If res IsNot Nothing AndAlso res.Result Then
                    Dim resp As DataItems.StateResult = Converters.StateResultConverter.Convert(res)
                    ' Success also requires m_State to accept the new server state, so a reply the
                    ' state rejects is still reported as not successful.
                    If m_State.SetServerState(resp.State) Then
                        Result2.Code = ProxySupport.ProxyCodes.Success
                    End If
                End If
            Catch ex As FaultException(Of Contracts.ServiceDeniedException)
                ' A ServiceDeniedException fault becomes the ServiceDenied code instead of
                ' propagating to the caller.
                Result2.Code = ProxySupport.ProxyCodes.ServiceDenied
            Catch ex As Exception
                ' Any other failure is only traced; Result2 keeps whichever object it held when
                ' the exception was thrown.
                Trace.WriteLine(ex.ToString)
            End Try
            Return Result2
        End Function


        Public Async Function RunTestNowAsync(ItemID As String) As System.Threading.Tasks.Task(Of ProxyResult)
            Dim Result2 As New ProxyResult
            Try
                ' A null, empty or whitespace ItemID skips both the permission check and the
                ' server call, so the fresh ProxyResult comes back without Success.
                If Not String.IsNullOrWhiteSpace(ItemID) Then
                    'Make sure we're allowed to 'talk' with the server
                    Result2 = Await CheckContinueAsync()
                    If Not Result2.Ready Then Return Result2
                    'We're OK, try the request and return
                    Result2 = New ProxyResult
                    Dim res As Contracts.TestStateResult = Await m_Client.RunTestNowAsync(ItemID)
                    If res IsNot Nothing AndAlso res.Result Then
                        Dim resp As DataItems.TestStateResult(Of DataItems.TestClient) = Converters.TestStateResultConverter.ToClient(res)
                        ' Success depends on UpdateTestItemResult returning True for the converted
                        ' result, not just on the server's Result flag.
                        If m_State.UpdateTestItemResult(resp, True) Then
                            Result2.Code = ProxySupport.ProxyCodes.Success
                        End If
                    End If
                End If
            Catch ex As FaultException(Of Contracts.SystemMatchException)
                ' A SystemMatchException fault is mapped to SynchRequired, and SynchNow(False) is
                ' called from the catch block; the returned code does not depend on what SynchNow
                ' does.
                Result2.Code = ProxySupport.ProxyCodes.SynchRequired
                SynchNow(False)
            Catch ex As FaultException(Of Contracts.ServiceDeniedException)
                Result2.Code = ProxySupport.ProxyCodes.ServiceDenied
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return Result2
        End Function


        Public Async Function SendTestEMailAsync(MessageID As String,
                                                 TestVals As Settings.MailSettings) As Task(Of ProxyResult)
            Dim Result2 As New ProxyResult
            Try
                'Make sure we're allowed to 'talk' with the server
                Result2 = Await CheckContinueAsync()
                If Not Result2.Ready Then Return Result2
                'We're OK, try the request and return
                Result2 = New ProxyResult
                ' The client-side settings are converted to the contract type before sending;
                ' MessageID is passed through unchanged.
                Dim clsSet As Contracts.MailSettings = Converters.MailSettingsConverter.Convert(TestVals)
                Dim Res As Boolean = Await m_Client.SendTestEmailAsync(MessageID, clsSet)
                ' The server answers with a plain Boolean here, so nothing is written into
                ' m_State.
                If Res Then
                    Result2.Code = ProxySupport.ProxyCodes.Success
                End If
            Catch ex As FaultException(Of Contracts.ServiceDeniedException)
                Result2.Code = ProxySupport.ProxyCodes.ServiceDenied
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return Result2
        End Function

        Public Async Function SendTestMQTTAsync(MessageID As String,
                                                TestVals As Settings.MQTTSettings) As Task(Of ProxyResult)
            Dim Result2 As New ProxyResult
            Try
                'Make sure we're allowed to 'talk' with the server
                Result2 = Await CheckContinueAsync()
                If Not Result2.Ready Then Return Result2
                'We're OK, try the request and return
                Result2 = New ProxyResult
                ' Same pattern as the mail test: convert the MQTT settings, send them with
                ' MessageID, and report only the Boolean reply.
                Dim clsSet As Contracts.MQTTSettings = Converters.MQTTSettingsConverter.Convert(TestVals)
                Dim Res As Boolean = Await m_Client.SendTestMQTTAsync(MessageID, clsSet)
                If Res Then
                    Result2.Code = ProxySupport.ProxyCodes.Success
                End If
            Catch ex As FaultException(Of Contracts.ServiceDeniedException)
                Result2.Code = ProxySupport.ProxyCodes.ServiceDenied
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return Result2
        End Function

        Public Async Function SendTestSyslogAsync(LogVals As Settings.SyslogSettings) As System.Threading.Tasks.Task(Of ProxyResult)
            Dim Result2 As New ProxyResult
            Try
                'Make sure we're allowed to 'talk' with the server
                Result2 = Await CheckContinueAsync()
                If Not Result2.Ready Then Return Result2
                'We're OK, try the request and return
                Result2 = New ProxyResult
                ' Unlike the mail and MQTT tests, the syslog test sends only the converted
                ' settings, with no message identifier.
                Dim clsSet As Contracts.SyslogSettings = Converters.SyslogSettingsConverter.Convert(LogVals)
                Dim Res As Boolean = Await m_Client.SendTestSyslogAsync(clsSet)
                If Res Then
                    Result2.Code = ProxySupport.ProxyCodes.Success
                End If
            Catch ex As FaultException(Of Contracts.ServiceDeniedException)
                Result2.Code = ProxySupport.ProxyCodes.ServiceDenied
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return Result2
        End Function

#End Region

    End Class
End Namespace
