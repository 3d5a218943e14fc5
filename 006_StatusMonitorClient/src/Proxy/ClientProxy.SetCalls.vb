Imports System.ServiceModel

Imports StatusMonitor.Contracts

Namespace Proxy

    Partial Friend Class ClientProxy
        Implements IDisposable
        Implements Contracts.IMonitorEvents

        ''' <summary>
        ''' Returns Success only when the server accepts the test alert. Unexpected errors are
        ''' traced and not rethrown, so callers see failure only through the returned code.
        ''' </summary>
        Public Async Function SendTestVAlertAsync(MessageID As String, TestVals As Settings.VAlertSettings) As Task(Of ProxyResult)

            Dim Result As New ProxyResult
            Try
                Result = Await CheckContinueAsync()
                If Result.Ready Then
                    ' Replacing the result drops the code from CheckContinueAsync. A False reply
                    ' from the server therefore returns the default code of a new ProxyResult.
                    Result = New ProxyResult
                    ' Send the test notification message to the server:
                    Dim Settings = Converters.VAlertSettingsConverter.Convert(TestVals)
                    If Await m_Client.SendTestVAlertAsync(MessageID, Settings) Then
                        Result.Code = ProxySupport.ProxyCodes.Success
                    End If
                End If

            Catch FaultEx As FaultException(Of ServiceDeniedException)
                ' ServiceDeniedException = The client failed to get the required ClientID. May not be logged in, etc
                ' This exception can also occur if the ClientID is not in the server's client-pool
                ' (Throws on: client proxy)
                Result.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                ' 'm_Client' not created, opening, or terminated abnormally:
                ' (Throws on: client proxy)
                Trace.WriteLine(ex.ToString)
            End Try

            ' After an exception other than ServiceDenied, Result keeps the code it had at that
            ' moment: the CheckContinueAsync code before the reset, or the new default after it.
            Return Result

        End Function

        ''' <summary>
        ''' Success depends only on the server's reply. The local state is not updated here.
        ''' </summary>
        Public Async Function SetHeartbeatEnabledAsync(Enabled As Boolean) As Task(Of ProxyResult)

            Dim Result As New ProxyResult
            Try
                ' See if the sync task has been canceled, completed or failed:
                Result = Await CheckContinueAsync()
                If Result.Ready Then
                    ' As in SendTestVAlertAsync, the reset means a False reply never returns the
                    ' ready code.
                    Result = New ProxyResult
                    ' Ask the server to enable/disable the heartbeat:
                    If Await m_Client.SetHeartbeatEnabledAsync(Enabled) Then
                        ' Server changed the enabled state:
                        Result.Code = ProxySupport.ProxyCodes.Success
                    End If
                End If

            Catch FaultEx As FaultException(Of ServiceDeniedException)
                ' ServiceDeniedException = The client failed to get the required ClientID. May not be logged in, etc
                ' This exception can also occur if the ClientID is not in the server's client-pool
                ' (Throws on: client proxy)
                Result.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                ' 'm_Client' not created, opening, or terminated abnormally:
                ' (Throws on: client proxy)
                Trace.WriteLine(ex.ToString)
            End Try

            Return Result

        End Function

        ''' <summary>
        ''' Success requires the server to confirm the change and the local state to accept the
        ''' returned item result. If the local update returns False, the server has already changed
        ''' the item but the caller does not get Success.
        ''' </summary>
        Public Async Function SetItemDisabledAsync(ItemID As String, Disabled As Boolean) As Task(Of ProxyResult)

            Dim Result As New ProxyResult
            ' A null, empty or whitespace ItemID skips the server call and returns the initial
            ' ProxyResult unchanged.
            Try
                ' See if the sync task has been canceled, completed or failed:
                If String.IsNullOrWhiteSpace(ItemID) = False Then
                    Result = Await CheckContinueAsync()
                    If Result.Ready Then

                        Result = New ProxyResult

                        ' Request a test-item disable/enable change:
                        Dim z = Await m_Client.SetItemDisabledAsync(ItemID, Disabled)
                        ' A null reply is handled the same as a False Result.
                        If z IsNot Nothing AndAlso z.Result Then
                            ' Got the current item state from the monitor (it would be disabled if 'Disabled' was set to true,
                            ' or it would be enabled if 'Disabled' was set to false.
                            ' Update the test-item result with the new state:
                            Dim x = Converters.TestStateResultConverter.ToClient(z)
                            If m_State.UpdateTestItemResult(x) Then
                                ' Client was updated, ready to notify upstream clients:
                                Result.Code = ProxySupport.ProxyCodes.Success
                            End If
                        End If

                    End If
                End If

            Catch FaultEx As FaultException(Of SystemMatchException)
                ' SystemMatchException = The client specified a test-item that does not exist on the server
                ' (Throws on: server)
                ' If this happens, then this client did not get the most updated copy of the server's client-state
                Result.Code = ProxySupport.ProxyCodes.SynchRequired
                ' A missing test item means this client's state no longer matches the server.
                ' SynchNow is called here as well as returning SynchRequired.
                SynchNow(False)

            Catch FaultEx As FaultException(Of ServiceDeniedException)
                ' ServiceDeniedException = The client failed to get the required ClientID. May not be logged in, etc
                ' This exception can also occur if the ClientID is not in the server's client-pool
                ' (Throws on: client proxy)
                Result.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                ' 'm_Client' not created, opening, or terminated abnormally:
                ' (Throws on: client proxy)
                Trace.WriteLine(ex.ToString)
            End Try

            Return Result

        End Function

        ''' <summary>
        ''' InterfaceID is passed to the server as given. Success requires SetServerState to accept
        ''' the state the server returns.
        ''' </summary>
        Public Async Function SetNetInterfaceAsync(InterfaceID As String) As Task(Of ProxyResult)

            Dim Result As New ProxyResult
            Try

                Result = Await CheckContinueAsync()
                If Result.Ready Then

                    Result = New ProxyResult

                    ' Request a NetInterface change from the server:
                    Dim z = Await m_Client.SetNetInterfaceAsync(InterfaceID)
                    If z IsNot Nothing AndAlso z.Result Then
                        ' Server returned the new server-state. Update the local client-state:
                        Dim x = Converters.StateResultConverter.Convert(z)
                        ' Only the State part of the converted reply is applied locally.
                        If m_State.SetServerState(x.State) Then
                            ' Client was updated, now ready to notify upstream clients:
                            Result.Code = ProxySupport.ProxyCodes.Success
                        End If
                    End If

                End If

            Catch FaultEx As FaultException(Of ServiceDeniedException)
                ' ServiceDeniedException = The client failed to get the required ClientID. May not be logged in, etc
                ' This exception can also occur if the ClientID is not in the server's client-pool
                ' (Throws on: client proxy)
                Result.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                ' 'm_Client' not created, opening, or terminated abnormally:
                ' (Throws on: client proxy)
                Trace.WriteLine(ex.ToString)
            End Try

            Return Result

        End Function

        ''' <summary>
        ''' Works like SetNetInterfaceAsync. After pausing or resuming, the server replies with its
        ''' state, and that state replaces the local server state.
        ''' </summary>
        Public Async Function SetPausedStateAsync(Paused As Boolean) As Task(Of ProxyResult)

            Dim Result As New ProxyResult
            Try

                Result = Await CheckContinueAsync()
                If Result.Ready Then

                    Result = New ProxyResult

                    Dim y = Await m_Client.SetPausedStateAsync(Paused)
                    ' A null reply or a False Result leaves the default code, and the local state
                    ' is not changed.
                    If y IsNot Nothing AndAlso y.Result Then

                        Dim x = Converters.StateResultConverter.Convert(y)
                        If m_State.SetServerState(x.State) Then
                            Result.Code = ProxySupport.ProxyCodes.Success
                        End If

                    End If

                End If

            Catch FaultEx As FaultException(Of ServiceDeniedException)
                ' ServiceDeniedException = The client failed to get the required ClientID. May not be logged in, etc
                ' This exception can also occur if the ClientID is not in the server's client-pool
                ' (Throws on: client proxy)
                Result.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                ' 'm_Client' not created, opening, or terminated abnormally:
                ' (Throws on: client proxy)
                Trace.WriteLine(ex.ToString)
            End Try

            Return Result

        End Function

    End Class

End Namespace
