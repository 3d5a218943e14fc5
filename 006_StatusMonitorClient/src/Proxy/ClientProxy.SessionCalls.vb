' Client-side wrappers for session and settings calls to the monitor service. Each method first
' awaits CheckContinueAsync and calls m_Client only when that result is Ready. Contract objects
' are converted to client data items through the converters. Code becomes Success only when the
' remote call reports success. A ServiceDenied fault maps to ServiceDenied, and a SystemMatch
' fault maps to SynchRequired and also starts SynchNow(False). CreateNewSessionAsync and
' EditTestItemAsync also change the shared m_State before reporting success.
#Region " Imports "

Imports System.ServiceModel
Imports System.ServiceModel.Description


Imports MonitorContracts = StatusMonitor.Contracts
Imports MonitorDataItems = StatusMonitor.DataItems
Imports MonitorSettings = StatusMonitor.Settings
Imports MonitorConverters = StatusMonitor.Converters

#End Region

Namespace Proxy

    Partial Friend Class ClientProxy
        Implements IDisposable
        Implements MonitorContracts.IMonitorEvents

        Public Async Function CloseAllRemotesAsync() As Task(Of ProxyResult)

            'Initialize result:
            Dim _Result As ProxyResult = New ProxyResult

            Try
                ' When the check is not Ready, its own result is what gets returned, so the caller
                ' sees why no remote call was made.
                _Result = Await CheckContinueAsync()
                If _Result.Ready Then
                    'Initialize result:
                    _Result = New ProxyResult
                    ' The fresh result replaces the Ready check result, so the code stays at a new
                    ' ProxyResult's default unless the service returns True.
                    If Await m_Client.CloseAllRemotesAsync Then
                        _Result.Code = ProxySupport.ProxyCodes.Success
                    End If
                End If

            Catch X As FaultException(Of MonitorContracts.ServiceDeniedException)
                'Set the error code in the result:
                _Result.Code = ProxySupport.ProxyCodes.ServiceDenied
                '
            Catch X As Exception
                ' Any other exception is only traced; the caller gets whatever _Result held at
                ' that moment, for example the fresh result created after the check.
                Trace.WriteLine(X.ToString)
            End Try

            ' Return Result
            Return _Result

        End Function
        Public Async Function CreateNewSessionAsync() As Task(Of ProxyResult)

            'Initialize result:
            Dim _Result As ProxyResult = New ProxyResult

            Try
                ' As in CloseAllRemotesAsync, a not-Ready check result is returned unchanged.
                _Result = Await CheckContinueAsync()
                If _Result.Ready Then
                    'Initialize result:
                    _Result = New ProxyResult
                    Dim _StateResult As MonitorContracts.StateResult = Await m_Client.CreateNewSessionAsync
                    ' On success the steps run in order: convert the state, clear the test items
                    ' tied to that state, then SynchNow(True), and only then set Success. A
                    ' failure in any step falls to the general catch with no Success code.
                    If _StateResult.Result Then
                        'State result
                        Dim _State As MonitorDataItems.StateResult = MonitorConverters.StateResultConverter.Convert(_StateResult)
                        'This is a new remote, so clear out any previous old test items:
                        m_State.ClearTestItems(_State.State)
                        'Now refresh client system:
                        SynchNow(True)
                        _Result.Code = ProxySupport.ProxyCodes.Success
                    End If
                End If

            Catch X As FaultException(Of MonitorContracts.SystemMatchException)
                'Set the error code in the result:
                _Result.Code = ProxySupport.ProxyCodes.SynchRequired
                ' A SystemMatch fault means the client must resynchronise. SynchNow(False) is
                ' started here so a later retry can work, while this call reports SynchRequired.
                SynchNow(False)
                '
            Catch X As FaultException(Of MonitorContracts.ServiceDeniedException)
                'Set the error code in the result:
                _Result.Code = ProxySupport.ProxyCodes.ServiceDenied
                '
            Catch X As Exception
                Trace.WriteLine(X.ToString)
            End Try

            ' Return Result
            Return _Result

        End Function
        Public Async Function EditTestItemAsync(Item As MonitorDataItems.TestClient) As Task(Of ProxyResult)

            'Initialize result:
            Dim _Result As ProxyResult = New ProxyResult

            Try
                ' A Nothing item skips the check and the service entirely, and returns the initial
                ' new ProxyResult.
                If Item IsNot Nothing Then
                    _Result = Await CheckContinueAsync()
                    If _Result.Ready Then
                        'Initialize result:
                        _Result = New ProxyResult
                        ' The client item is converted to its contract form before it is sent to
                        ' the service.
                        Dim _NewItem As MonitorContracts.TestItem = MonitorConverters.TestConverter.ToContract(Item)
                        Dim _StateResult As MonitorContracts.TestStateResult = Await m_Client.EditTestItemAsync(_NewItem)
                        'Result:
                        If _StateResult IsNot Nothing AndAlso _StateResult.Result Then
                            'Update State and create the proxy result:
                            Dim _Result2 As MonitorDataItems.TestStateResult(Of MonitorDataItems.TestClient) = MonitorConverters.TestStateResultConverter.ToClient(_StateResult)
                            'Only proceed if there are changes:
                            If m_State.UpdateTestItemResult(_Result2) Then
                                ' Success needs two things: the service must report success, and
                                ' m_State.UpdateTestItemResult must return True. An edit the
                                ' service accepts but the state treats as no change therefore
                                ' returns without Success.
                                _Result.Code = ProxySupport.ProxyCodes.Success
                            End If
                        End If
                    End If
                End If

            Catch X As FaultException(Of MonitorContracts.SystemMatchException)
                'Set the error code in the result:
                _Result.Code = ProxySupport.ProxyCodes.SynchRequired
                ' Same resynchronisation path as in CreateNewSessionAsync.
                SynchNow(False)
                '
            Catch X As FaultException(Of MonitorContracts.ServiceDeniedException)
                'Set the error code in the result:
                _Result.Code = ProxySupport.ProxyCodes.ServiceDenied
                '
            Catch X As Exception
                Trace.WriteLine(X.ToString)
            End Try

            ' Return Result
            Return _Result

        End Function
        Public Async Function GetNetInterfacesAsync() As Task(Of ProxyResult(Of List(Of MonitorSettings.NetInterface)))

            'Initialize result:
            Dim _Result As New ProxyResult(Of List(Of MonitorSettings.NetInterface))

            Try

                ' A separate non-generic variable holds the check because its type differs from
                ' the typed result. When it is not Ready, Merge carries its status into the typed
                ' result.
                Dim _Result2 As ProxyResult = Await CheckContinueAsync()
                If _Result2.Ready Then
                    'Now get the remote list if any:
                    Dim _Items As List(Of MonitorContracts.NetInterface) = Await m_Client.GetNetInterfacesAsync()
                    ' A Nothing list leaves Item as Nothing with no Success code. An empty list
                    ' gives an empty Item and Success.
                    If _Items IsNot Nothing Then
                        _Result.Item = New List(Of MonitorSettings.NetInterface)
                        'Convert the list:
                        For Each _Item As MonitorContracts.NetInterface In _Items
                            Dim _NetInterface As MonitorSettings.NetInterface = MonitorConverters.NetInterfaceConverter.Convert(_Item)
                            ' Items the converter returns as Nothing are dropped. For example,
                            ' three contract interfaces with one unconvertible give a list of two,
                            ' still marked Success.
                            If _NetInterface IsNot Nothing Then
                                _Result.Item.Add(_NetInterface)
                            End If
                        Next
                        _Result.Code = ProxySupport.ProxyCodes.Success
                    End If

                Else
                    'Merge into result:
                    _Result.Merge(_Result2)
                End If

            Catch X As FaultException(Of MonitorContracts.ServiceDeniedException)
                'Set the error code in the result:
                _Result.Code = ProxySupport.ProxyCodes.ServiceDenied
                '
            Catch X As Exception
                ' A failure part way through conversion can leave Item partly filled without a
                ' Success code.
                Trace.WriteLine(X.ToString)
            End Try

            ' Return Result
            Return _Result

        End Function
        Public Async Function GetSecureSettingsAsync() As Task(Of ProxyResult(Of MonitorSettings.SecureSettings))

            'Initialize result:
            Dim _Result As New ProxyResult(Of MonitorSettings.SecureSettings)

            Try

                Dim _Result2 As ProxyResult = Await CheckContinueAsync()
                ' Same check-and-merge pattern as GetNetInterfacesAsync.
                If _Result2.Ready Then
                    'Now get the item:
                    Dim _NewItem As MonitorContracts.SecureSettings = Await m_Client.GetSecureSettingsAsync()
                    If _NewItem IsNot Nothing Then
                        ' If the service returns Nothing, Item stays Nothing and the code is not
                        ' Success. Otherwise the item is set before the code.
                        _Result.Item = MonitorConverters.SecureSettingsConverter.Convert(_NewItem)
                        _Result.Code = ProxySupport.ProxyCodes.Success
                    End If
                Else
                    'Merge into result:
                    _Result.Merge(_Result2)
                End If

            Catch X As FaultException(Of MonitorContracts.ServiceDeniedException)
                'Set the error code in the result:
                _Result.Code = ProxySupport.ProxyCodes.ServiceDenied
                '
            Catch X As Exception
                ' Other exceptions are traced only; there is no SystemMatch handling in this
                ' method, unlike the session calls.
                Trace.WriteLine(X.ToString)
            End Try

            ' Return Result
            Return _Result

        End Function

    End Class

End Namespace
