' Handles server callbacks for IMonitorEvents and wraps the service calls the client makes. The
' mail, MQTT and VAlert result callbacks convert the contract result and raise a client event
' straight away on the calling thread. The server-state and test-item callbacks check
' CanHandleStateEvent, then post a matching *Event method to m_SynchContext; that method checks
' again, converts the payload and applies it to m_State. The async service methods first await
' CheckContinueAsync, then call m_Client and map the outcome or a fault to a ProxyResult code.
' Each non-empty method traps and traces its exceptions instead of letting them reach the caller.
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Contracts
Imports StatusMonitor.Converters
Imports StatusMonitor.Client.Converters
Imports StatusMonitor.DataItems
Imports StatusMonitor.Globals
Imports System.ServiceModel

Namespace Proxy
    ''' <summary>
    ''' client proxy - connects to server via ServiceModel
    ''' </summary>
    Partial Friend Class ClientProxy
        Implements IDisposable
        Implements IMonitorEvents

        ' ******************************** M E S S A G E S  *****************************************************
        '
        ' ServiceHost callbacks come across on ServiceHost thread,
        ' so need to marshal everything to sync context.

#Region "Events"

        '   **********************************************************************************
        'Notification stuff

#Region "TestMailComplete"
        Friend Event TestMailComplete As TestMailCompleteEventHandler

        ''' <summary>
        ''' The event is raised on the thread that delivered the callback, with no posting to
        ''' m_SynchContext, so subscribers run on that thread. If the conversion throws, the error
        ''' is only traced and TestMailComplete is not raised.
        ''' </summary>
        Public Sub SendMailComplete(obj As StatusMonitor.Contracts.SendMailResult) Implements StatusMonitor.Contracts.IMonitorEvents.SendMailComplete
            Try
                Dim data = StatusMonitor.Converters.SendMailResultConverter.Convert(obj)
                RaiseEvent TestMailComplete(Me, data)

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
#End Region

        Friend Event TestMQTTComplete As TestMQTTCompleteEventHandler

        ''' <summary>
        ''' Same pattern as SendMailComplete: convert, then raise TestMQTTComplete on the callback
        ''' thread; a conversion failure is traced and the event is skipped.
        ''' </summary>
        Public Sub SendMQTTComplete(obj As StatusMonitor.Contracts.SendMQTTResult) Implements StatusMonitor.Contracts.IMonitorEvents.SendMQTTComplete
            Try
                Dim data = StatusMonitor.Converters.SendMQTTResultConverter.Convert(obj)
                RaiseEvent TestMQTTComplete(Me, data)

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        Friend Event TestVAlertComplete As TestVAlertCompleteEventHandler

        ''' <summary>
        ''' Same pattern again for VAlert results; nothing is marshalled, and a failed conversion
        ''' means TestVAlertComplete is not raised.
        ''' </summary>
        Public Sub SendVAlertComplete(obj As StatusMonitor.Contracts.SendVAlertResult) Implements StatusMonitor.Contracts.IMonitorEvents.SendVAlertComplete
            Try
                Dim data = StatusMonitor.Converters.SendVAlertResultConverter.Convert(obj)
                RaiseEvent TestVAlertComplete(Me, data)

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

#End Region


#Region "Server Event Callbacks - Database sync/updates"

        ' cant do these on transaction thread - post them to the sync context
        ' and process there

        ' syncing tested items only - dont need other dbs

        '   **********************************************************************************
        '   Tests
        '   **********************************************************************************

        Private Sub ServerPulse(ByVal obj As TrackParams) Implements IMonitorEvents.ServerPulse
        End Sub

        ''' <summary>
        ''' Post returns without waiting, so the callback thread never runs the m_State update
        ''' itself. When CanHandleStateEvent is False, nothing is queued and the state change is
        ''' dropped.
        ''' </summary>
        Private Sub ServerStateChanged(ByVal obj As StatusMonitor.Contracts.ServerState) Implements IMonitorEvents.ServerStateChanged
            Try
                If CanHandleStateEvent() = True Then
                    m_SynchContext.Post(AddressOf ServerStateChangedEvent, obj)
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        ''' <summary>
        ''' Runs later on m_SynchContext, which is the only place the server state reaches m_State.
        ''' </summary>
        Private Sub ServerStateChangedEvent(ByVal obj As StatusMonitor.Contracts.ServerState)
            Try
                ' Checked again because the proxy's state can change between the Post and this
                ' call running; a stale queued event is then discarded.
                If CanHandleStateEvent() = False Then Return

                ' A null payload is ignored silently rather than passed to the converter.
                If obj Is Nothing Then Return

                Dim item = ServerStateConverter.Convert(obj)
                m_State.SetServerState(item)

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        '   *********************************************************************************************
        '   04-01-16 queue up events fired - cant have sql statements (modification) on a 
        '   servicehost thread (which can reenter for long sql calls - deadlocks)
        '   *********************************************************************************************

        Private Sub TestItemAdded(ByVal obj As TestStateResult) Implements IMonitorEvents.TestItemAdded
            ' Same deferral as ServerStateChanged: no m_State change happens on the service
            ' thread, only the Post.
            Try
                If CanHandleStateEvent() = True Then
                    m_SynchContext.Post(AddressOf TestItemAddedEvent, obj)
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        ''' <summary>
        ''' Runs on m_SynchContext. This is the only path from the TestItemAdded callback into
        ''' m_State.AddTestItemResult.
        ''' </summary>
        Private Sub TestItemAddedEvent(ByVal obj As TestStateResult)
            Try
                If CanHandleStateEvent() = False Then Return

                If obj Is Nothing Then Return
                ' Both the result and its Item must be present before conversion; a result with no
                ' Item is dropped.
                If obj.Item Is Nothing Then Return

                Dim item = TestStateResultConverter.ToClient(obj)
                m_State.AddTestItemResult(item)

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        '   *********************************************************************************************
        '   
        '   *********************************************************************************************
        Private Sub TestItemModified(ByVal obj As TestStateResult) Implements IMonitorEvents.TestItemModified
            ' Queues TestItemModifiedEvent only while CanHandleStateEvent is True; otherwise the
            ' modification is lost, not deferred.
            Try
                If CanHandleStateEvent() = True Then
                    m_SynchContext.Post(AddressOf TestItemModifiedEvent, obj)
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        ''' <summary>
        ''' Applies the change with the one-argument UpdateTestItemResult, unlike
        ''' TestItemStateEvent, which passes True.
        ''' </summary>
        Private Sub TestItemModifiedEvent(ByVal obj As TestStateResult)
            Try
                If CanHandleStateEvent() = False Then Return

                If obj Is Nothing Then Return
                If obj.Item Is Nothing Then Return

                Dim item = TestStateResultConverter.ToClient(obj)
                m_State.UpdateTestItemResult(item)

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

#Region "tests"
        '   ******************************************************************************************
        '
        '   ******************************************************************************************
        Private Sub TestItemRemoved(ByVal obj As TestStateResult) Implements IMonitorEvents.TestItemRemoved
            ' Removal follows the same post-then-recheck flow as add and modify.
            Try
                If CanHandleStateEvent() = True Then
                    m_SynchContext.Post(AddressOf TestItemRemovedEvent, obj)
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        ''' <summary>
        ''' The removed item is converted in full before m_State.RemoveTestItemResult is called, so
        ''' it needs a non-null Item like the other test callbacks.
        ''' </summary>
        Private Sub TestItemRemovedEvent(ByVal obj As TestStateResult)
            Try
                If CanHandleStateEvent() = False Then Return

                If obj Is Nothing Then Return
                If obj.Item Is Nothing Then Return

                Dim item = TestStateResultConverter.ToClient(obj)
                m_State.RemoveTestItemResult(item)

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        '   ******************************************************************************************
        '
        '   ******************************************************************************************
        Private Sub TestItemStateChanged(ByVal obj As TestStateResult) Implements IMonitorEvents.TestItemStateChanged
            ' State changes are posted to TestItemStateEvent, not to TestItemModifiedEvent, so
            ' they can take the flagged update path.
            Try
                If CanHandleStateEvent() = True Then
                    m_SynchContext.Post(AddressOf TestItemStateEvent, obj)
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
        Private Sub TestItemStateEvent(ByVal obj As TestStateResult)
            Try
                If CanHandleStateEvent() = False Then Return

                If obj Is Nothing Then Return
                If obj.Item Is Nothing Then Return

                Dim item = TestStateResultConverter.ToClient(obj)
                ' The conversion matches TestItemModifiedEvent; the only difference is the True
                ' argument to UpdateTestItemResult.
                m_State.UpdateTestItemResult(item, True)

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

#End Region


#End Region


#Region "Proxy Service Methods - activate endpoints"

        '   *******************************************************************************
        '   activate endpoints
        '   *******************************************************************************
        Public Async Function ActivateHeartAsync() As Task(Of ProxyResult)
            ' ret is created first inside the Try, so the ServiceDenied catch always has an object
            ' to set Code on.
            Dim ret As ProxyResult

            Try
                ret = New ProxyResult

                Dim result = Await CheckContinueAsync()
                ' A not-ready check result is returned as is, so the caller sees the reason from
                ' CheckContinueAsync rather than a generic code.
                If result.Ready = False Then Return result

                ' A fresh result replaces the one made before the check; if the service returns
                ' False, it goes back with its default Code.
                ret = New ProxyResult

                If Await m_Client.ActivateHeartAsync = True Then
                    ret.Code = ProxySupport.ProxyCodes.Success
                Else
                    'service says busy
                End If

            Catch vEx As FaultException(Of ServiceDeniedException)
                ' Only this fault gets its own code; any other exception is traced and the caller
                ' gets ret with its default Code.
                ret.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return ret
        End Function
        ''' <summary>
        ''' Same flow as ActivateHeartAsync: check readiness, call the endpoint, then map True to
        ''' Success and ServiceDeniedException to ServiceDenied.
        ''' </summary>
        Public Async Function ActivateRemoteAsync() As Task(Of ProxyResult)
            Dim ret As ProxyResult

            Try
                ret = New ProxyResult

                Dim result = Await CheckContinueAsync()
                If result.Ready = False Then Return result

                ret = New ProxyResult

                If Await m_Client.ActivateRemoteAsync = True Then
                    ret.Code = ProxySupport.ProxyCodes.Success
                Else
                    'service says busy
                End If

            Catch vEx As FaultException(Of ServiceDeniedException)
                ret.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return ret
        End Function

        ''' <summary>
        ''' Same flow again for the UDP endpoint; a False reply leaves the default Code in place.
        ''' </summary>
        Public Async Function ActivateUDPAsync() As Task(Of ProxyResult)
            Dim ret As ProxyResult

            Try
                ret = New ProxyResult

                Dim result = Await CheckContinueAsync()
                If result.Ready = False Then Return result

                ret = New ProxyResult

                If Await m_Client.ActivateUDPAsync = True Then
                    ret.Code = ProxySupport.ProxyCodes.Success
                Else
                    'service says busy
                End If

            Catch vEx As FaultException(Of ServiceDeniedException)
                ret.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return ret
        End Function

#End Region


#Region "Proxy Service Methods - tests"

        ''' <summary>
        ''' Sends a new test to the server and records the server's initial result locally. Success
        ''' needs both a True server result and a True return from m_State.AddTestItemResult.
        ''' </summary>
        Public Async Function AddTestItemAsync(Item As TestClient) As Task(Of ProxyResult)
            Dim ret As ProxyResult

            Try
                ret = New ProxyResult
                ' A null Item returns the default result without the readiness check or any server
                ' call.
                If Item Is Nothing Then Return ret

                Dim result = Await CheckContinueAsync()
                If result.Ready = False Then Return result

                ret = New ProxyResult

                Dim contractItem = TestConverter.ToContract(Item)
                Dim opResult = Await m_Client.AddTestItemAsync(contractItem)

                ' A null reply and a False result are treated the same: nothing is added to
                ' m_State and the default Code is returned.
                If opResult IsNot Nothing AndAlso
                   opResult.Result = True Then
                    'server add is async - returns immediately
                    'will get event with result

                    Dim clientResult = TestStateResultConverter.ToClient(opResult)

                    ' The same AddTestItemResult is later reached again through the TestItemAdded
                    ' callback; here its Boolean return alone decides whether Success is reported.
                    If m_State.AddTestItemResult(clientResult) Then
                        ret.Code = ProxySupport.ProxyCodes.Success
                    End If
                End If

            Catch vEx As FaultException(Of SystemMatchException)
                'server says needs synch
                ret.Code = ProxySupport.ProxyCodes.SynchRequired
                ' The caller gets SynchRequired in ret while SynchNow(False) starts the resync
                ' from inside the fault handler.
                SynchNow(False)

            Catch vEx As FaultException(Of ServiceDeniedException)
                ret.Code = ProxySupport.ProxyCodes.ServiceDenied

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return ret
        End Function

#End Region

    End Class

End Namespace
