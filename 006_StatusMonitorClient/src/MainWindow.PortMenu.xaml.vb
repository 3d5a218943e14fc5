' Handles the commands of the port options popup, where the popup's Tag holds the port kind the
' menu was opened for. Each handler first closes the popup, then acts only on the port kinds it
' supports. Activation and close-all share the m_Active flag, so only one of them runs at a time.
' Their proxy call repeats until the proxy's HandleProxyResult returns True. Enable, disable and
' the heartbeat prompt hand the work to SetHeartbeatEnabled.
Imports MonitorContracts
Imports System.ServiceModel
Imports System.Windows.Input
Imports StatusMonitor.Client.MonitorGlobals
Imports StatusMonitor.Client.Proxy

Partial Class MainWindow
    Inherits System.Windows.Window

#Region "  Port Option menu handlers  "
    Private Async Sub PortActivate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Val reads leading numeric text from the Tag and gives 0 for text that is not a
            ' number, so an unset Tag becomes whichever port kind has value 0, or falls through to
            ' Case Else.
            Dim Which As PortTypes = CType(Val(Me.PopPorts.Tag), PortTypes)
            Me.PopPorts.IsOpen = False
            ' Leaves before the inner Try, so a click during a running activation or close-all
            ' neither runs a second request nor clears the flag early.
            If Me.m_Active Then Exit Try
            Try
                Me.m_Active = True
                Dim Prompted As Boolean = False
                ' Prompted actually means "stop": declining the remote warning sets it True, so
                ' the loop below never calls the proxy.
                If Which = PortTypes.Remote Then _
                    Prompted = (MsgBox("This tool may disconnect during activation.  Do you want to continue?", _
                                    MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, _
                                    "Activate Remote Access") <> MsgBoxResult.Yes)
                ' Each pass awaits one proxy call and lets HandleProxyResult decide; False repeats
                ' the same request, and True ends the loop.
                Do While Not Prompted
                    Me.Cursor = Cursors.Wait
                    Dim Result As ProxyResult
                    Select Case Which
                        Case PortTypes.LocalUDP
                            Result = Await Me.m_Proxy.ActivateUDPAsync()
                            Prompted = Me.m_Proxy.HandleProxyResult(Me, Result)
                        Case PortTypes.Heartbeat
                            Result = Await Me.m_Proxy.ActivateHeartAsync()
                            Prompted = Me.m_Proxy.HandleProxyResult(Me, Result)
                        Case PortTypes.Remote
                            Result = Await Me.m_Proxy.ActivateRemoteAsync()
                            Prompted = Me.m_Proxy.HandleProxyResult(Me, Result)
                        Case Else
                            ' An unknown port kind ends the loop at once without calling the
                            ' proxy.
                            Prompted = True
                    End Select
                Loop
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(ex.ToString())
            Finally
                ' Runs on success, exception or decline, so the guard flag and wait cursor never
                ' stay set.
                Me.m_Active = False
                Me.Cursor = Cursors.Arrow
            End Try
        Catch ex As Exception
            ' Async Sub handlers have no caller to observe a failure, so errors from reading the
            ' Tag or closing the popup are traced here.
            System.Diagnostics.Trace.WriteLine(ex.ToString())
        End Try
    End Sub
    Private Async Sub PortCloseAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim Which As PortTypes = CType(Val(Me.PopPorts.Tag), PortTypes)
            Me.PopPorts.IsOpen = False
            ' Close-all applies only to the remote port and is blocked while another activation or
            ' close-all is running.
            If Which <> PortTypes.Remote OrElse Me.m_Active Then Exit Try
            Try
                Me.m_Active = True
                ' Anything but a Valid password skips the confirmation, and the Finally block
                ' still clears the flag.
                Dim Res As ProxySupport.PasswordResults = Await Me.m_Proxy.CheckPasswordAsync(Me)
                If Res = ProxySupport.PasswordResults.Valid Then
                    ' Only a client that is itself remote adds the note that it will be cut off
                    ' too.
                    Dim Message As String = If(Me.IsRemote, " (including this one)", String.Empty)
                    Dim Prompted As Boolean = _
                        (MsgBox(String.Format("All remote clients{0} will be disconnected.  Do you want to continue?", Message), _
                                MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, _
                                "Disconnect All Remote Clients") <> MsgBoxResult.Yes)
                    Do While Not Prompted
                        Me.Cursor = Cursors.Wait
                        Dim Result As ProxyResult = Await Me.m_Proxy.CloseAllRemotesAsync()
                        Prompted = Me.m_Proxy.HandleProxyResult(Me, Result)
                    Loop
                End If
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(ex.ToString())
            Finally
                Me.m_Active = False
                Me.Cursor = Cursors.Arrow
            End Try
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString())
        End Try
    End Sub
    Private Async Sub PortDisable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim Which As PortTypes = CType(Val(Me.PopPorts.Tag), PortTypes)
            Me.PopPorts.IsOpen = False
            ' Disable has an effect only on the heartbeat port; other port kinds are ignored.
            If Which <> PortTypes.Heartbeat Then Exit Try
            Await Me.SetHeartbeatEnabled(False)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString())
        End Try
    End Sub
    Private Async Sub PortEnable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim Which As PortTypes = CType(Val(Me.PopPorts.Tag), PortTypes)
            Me.PopPorts.IsOpen = False
            If Which <> PortTypes.Heartbeat Then Exit Try
            Await Me.SetHeartbeatEnabled(True)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Async Sub gives the caller nothing to await, so the prompt and the enable run after the
    ''' caller has moved on.
    ''' </summary>
    Private Async Sub PromptToEnableHeartbeat()
        Try
            If MsgBox("Heartbeat Testing is recommended for the current configuration.  Do you want to enable it now?", _
                        MsgBoxStyle.YesNo Or MsgBoxStyle.Question, _
                        "Enable Heartbeat Testing") <> MsgBoxResult.Yes Then Exit Try
            Await Me.SetHeartbeatEnabled(True)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString())
        End Try
    End Sub
#End Region
End Class
