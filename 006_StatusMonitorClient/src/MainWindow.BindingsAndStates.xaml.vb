' Wires the main window's controls to the shared m_State object and keeps the window's layout,
' buttons, message line and title in step with that state. The Initialize…Bindings functions build
' one-way WPF bindings and multi-bindings from m_State properties to controls, several through
' converters fetched as resources, while the Set… routines write control properties directly from
' current values. Each routine catches its own exceptions and writes them to Trace, and those
' returning Boolean report False instead of throwing, so callers can fold results together as
' SetAvailableButtons does. The m_IsCollapsed field is shared by SetMainCollapsed,
' SaveSizeToRegistry and SetMessageState and decides which registry keys and visibilities apply.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading
Imports MonitorGlobals
Imports MonitorSupport
Imports StatusMonitor.Support
Imports StatusMonitor.Client.Controls

#End Region 'Imports

Partial Class MainWindow
    Inherits Window

#Region "Methods"

    ''' <summary>
    ''' Binds the reset-relays button's enabled state to RelayState and colours the reset-relays
    ''' text from a converter fed two inputs; does nothing, yet still returns True, while m_State is
    ''' Nothing.
    ''' </summary>
    Private Function InitializeRelayBindings(ByVal sender As Object) As Boolean
        Try
            If m_State IsNot Nothing Then
                Dim BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("RelayState")
                    .Mode = BindingMode.OneWay
                End With
                cmdResetRelays.SetBinding(Button.IsEnabledProperty, BindingObj)

                ' The converter receives values in the order the bindings are added: first the
                ' text block's own IsEnabled, then RelayMustReset, so reordering these Adds
                ' changes what the converter sees.
                Dim MultiBindingObj = New MultiBinding
                BindingObj = New Binding
                With BindingObj
                    .Source = txtResetRelays
                    .Path = New PropertyPath("IsEnabled")
                    .Mode = BindingMode.OneWay
                End With
                MultiBindingObj.Bindings.Add(BindingObj)
                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("RelayMustReset")
                    .Mode = BindingMode.OneWay
                End With
                MultiBindingObj.Bindings.Add(BindingObj)
                MultiBindingObj.Converter = New DataDisplay.MustResetRelayColorConverter
                txtResetRelays.SetBinding(TextBlock.ForegroundProperty, MultiBindingObj)
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the service version text from m_State in the version label; returns True without
    ''' binding when m_State is Nothing.
    ''' </summary>
    Private Function InitializeServiceVersionBindings() As Boolean
        Try
            If m_State IsNot Nothing Then
                Dim BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("ServiceVersionString")
                    .Mode = BindingMode.OneWay
                End With
                lblServiceVersion.SetBinding(ContentProperty, BindingObj)
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Binds the six per-status count properties to their summary text blocks; the converter here
    ''' is looked up on the window itself, whereas the port and network setups look it up through
    ''' their sender argument.
    ''' </summary>
    Private Function InitializeSummaryBindings() As Boolean
        Try
            Dim BindingObj = New Binding
            With BindingObj
                .Source = m_State
                .Path = New PropertyPath("UnknownCount")
                .Mode = BindingMode.OneWay
            End With
            txtUnknownSummary.SetBinding(TextBlock.TextProperty, BindingObj)

            BindingObj = New Binding
            With BindingObj
                .Source = m_State
                .Path = New PropertyPath("NormalCount")
                .Mode = BindingMode.OneWay
            End With
            txtNormalSummary.SetBinding(TextBlock.TextProperty, BindingObj)

            BindingObj = New Binding
            With BindingObj
                .Source = m_State
                .Path = New PropertyPath("WarningCount")
                .Mode = BindingMode.OneWay
            End With
            txtWarningSummary.SetBinding(TextBlock.TextProperty, BindingObj)

            BindingObj = New Binding
            With BindingObj
                .Source = m_State
                .Path = New PropertyPath("FailureCount")
                .Mode = BindingMode.OneWay
            End With
            txtFailureSummary.SetBinding(TextBlock.TextProperty, BindingObj)

            BindingObj = New Binding
            With BindingObj
                .Source = m_State
                .Path = New PropertyPath("AlarmCount")
                .Mode = BindingMode.OneWay
            End With
            txtAlarmSummary.SetBinding(TextBlock.TextProperty, BindingObj)

            BindingObj = New Binding
            With BindingObj
                .Source = m_State
                .Path = New PropertyPath("DisabledCount")
                .Mode = BindingMode.OneWay
            End With
            txtDisabledSummary.SetBinding(TextBlock.TextProperty, BindingObj)

            BindingObj = New Binding
            With BindingObj
                .Source = m_State
                .Path = New PropertyPath("ShowAlarmCount")
                .Mode = BindingMode.OneWay
                ' DirectCast requires the "BoolVisConverter" resource to be a
                ' BoolVisibleConverter; a missing key or another type raises an exception, which
                ' is caught and turns the result into False.
                .Converter = DirectCast(FindResource("BoolVisConverter"), DataDisplay.BoolVisibleConverter)
            End With
            cmdFilterAlarm.SetBinding(UIElement.VisibilityProperty, BindingObj)
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the ports panel only while ServerStateSet is true and binds each port's number,
    ''' background and link foreground to its value and state; the remote port border also gets
    ''' visibility and brush from three combined inputs.
    ''' </summary>
    Private Function InitializePortBindings(ByVal sender As Object) As Boolean
        Try
            If m_State IsNot Nothing Then
                Dim BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("ServerStateSet")
                    .Mode = BindingMode.OneWay
                    ' sender is typed Object, so FindResource on it is resolved late at run time;
                    ' it must be an element whose resources hold these keys, or the call throws
                    ' and the method returns False.
                    .Converter = DirectCast(sender.FindResource("BoolVisConverter"), DataDisplay.BoolVisibleConverter)
                End With
                WrapPanelPorts.SetBinding(UIElement.VisibilityProperty, BindingObj)

                ' One instance of each converter serves all three ports, so a change to a
                ' converter's mapping applies to the UDP, HB and remote displays alike.
                Dim BgConverter = DirectCast(sender.FindResource("PortBgConverter"), DataDisplay.PortBackgroundConverter)
                Dim FgConverter = DirectCast(sender.FindResource("PortFgConverter"), DataDisplay.PortForegroundConverter)
                Dim ConnectConverter = DirectCast(sender.FindResource("RemoteStateArgsConverter"), DataDisplay.RemoteArgsConverter)

                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("UDPPort")
                    .Mode = BindingMode.OneWay
                End With
                txtUDPPortValue.SetBinding(TextBlock.TextProperty, BindingObj)

                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("HBPort")
                    .Mode = BindingMode.OneWay
                End With
                txtHBPortValue.SetBinding(TextBlock.TextProperty, BindingObj)

                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("RemotePort")
                    .Mode = BindingMode.OneWay
                End With
                txtRemotePortValue.SetBinding(TextBlock.TextProperty, BindingObj)

                ' Each state property feeds two bindings: one through BgConverter for the main
                ' text background and one through FgConverter for the link foreground.
                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("UDPState")
                    .Mode = BindingMode.OneWay
                    .Converter = BgConverter
                End With
                txtUDPPortMain.SetBinding(TextBlock.BackgroundProperty, BindingObj)

                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("UDPState")
                    .Mode = BindingMode.OneWay
                    .Converter = FgConverter
                End With
                lnkUDPPort.SetBinding(TextElement.ForegroundProperty, BindingObj)

                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("HBState")
                    .Mode = BindingMode.OneWay
                    .Converter = BgConverter
                End With
                txtHBPortMain.SetBinding(TextBlock.BackgroundProperty, BindingObj)

                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("HBState")
                    .Mode = BindingMode.OneWay
                    .Converter = FgConverter
                End With
                lnkHBPort.SetBinding(TextElement.ForegroundProperty, BindingObj)

                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("RemoteState")
                    .Mode = BindingMode.OneWay
                    .Converter = BgConverter
                End With
                txtRemotePortMain.SetBinding(TextBlock.BackgroundProperty, BindingObj)

                BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("RemoteState")
                    .Mode = BindingMode.OneWay
                    .Converter = FgConverter
                End With
                lnkRemotePort.SetBinding(TextElement.ForegroundProperty, BindingObj)

                ' These three bindings are added to both MultiBindings below, so both targets
                ' always receive the same RemoteState, RemotePort and RemoteConnects values in
                ' that order.
                Dim RemoteBinding = New Binding
                With RemoteBinding
                    .Source = m_State
                    .Path = New PropertyPath("RemoteState")
                    .Mode = BindingMode.OneWay
                End With
                Dim RemotePortBinding = New Binding
                With RemotePortBinding
                    .Source = m_State
                    .Path = New PropertyPath("RemotePort")
                    .Mode = BindingMode.OneWay
                End With
                Dim RemoteConnectsBinding = New Binding
                With RemoteConnectsBinding
                    .Source = m_State
                    .Path = New PropertyPath("RemoteConnects")
                    .Mode = BindingMode.OneWay
                End With

                Dim MultiBindingObj = New MultiBinding
                MultiBindingObj.Bindings.Add(RemoteBinding)
                MultiBindingObj.Bindings.Add(RemotePortBinding)
                MultiBindingObj.Bindings.Add(RemoteConnectsBinding)
                MultiBindingObj.Converter = ConnectConverter
                ' DependencyProperty.ToString returns the property name, and that name is the only
                ' thing that differs between the two MultiBindings sharing ConnectConverter.
                MultiBindingObj.ConverterParameter = VisibilityProperty.ToString
                BorderRemotePort.SetBinding(VisibilityProperty, MultiBindingObj)
                MultiBindingObj = New MultiBinding
                MultiBindingObj.Bindings.Add(RemoteBinding)
                MultiBindingObj.Bindings.Add(RemotePortBinding)
                MultiBindingObj.Bindings.Add(RemoteConnectsBinding)
                MultiBindingObj.Converter = ConnectConverter
                MultiBindingObj.ConverterParameter = Border.BorderBrushProperty.ToString
                BorderRemotePort.SetBinding(Border.BorderBrushProperty, MultiBindingObj)
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the adapter border only while ServerStateSet is true, using the same sender-based
    ''' converter lookup as the port bindings.
    ''' </summary>
    Private Function InitializeNetworkBindings(ByVal sender As Object) As Boolean
        Try
            If m_State IsNot Nothing Then
                Dim BindingObj = New Binding
                With BindingObj
                    .Source = m_State
                    .Path = New PropertyPath("ServerStateSet")
                    .Mode = BindingMode.OneWay
                    .Converter = DirectCast(sender.FindResource("BoolVisConverter"), DataDisplay.BoolVisibleConverter)
                End With
                BorderAdapter.SetBinding(VisibilityProperty, BindingObj)
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Popup placement callback returning a single horizontal-axis placement that lifts the popup
    ''' by its own height, so it sits above the target's top-left corner.
    ''' </summary>
    Private Function PortPopupPlacementCallback(ByVal popupSize As Size, ByVal targetSize As Size, ByVal offset As Point) As CustomPopupPlacement()
        Dim tmpArray() As CustomPopupPlacement = {New CustomPopupPlacement}
        Dim placements() As CustomPopupPlacement = tmpArray
        Dim OffsetY As Double
        Try
            placements(0).PrimaryAxis = PopupPrimaryAxis.Horizontal
            ' OffsetY stays 0 when the height is not positive; for example a popup 80 high gets
            ' the point (0, -80), one of height 0 gets (0, 0).
            If popupSize.Height > 0 Then
                OffsetY = -popupSize.Height
            End If
            placements(0).Point = New Point(0, OffsetY)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return placements
    End Function

    ''' <summary>
    ''' Takes m_ViewLock so the refresh cannot overlap other code that locks the same object around
    ''' m_DataView; a Nothing view is skipped.
    ''' </summary>
    Private Sub RefreshView()
        Try
            SyncLock m_ViewLock
                If m_DataView IsNot Nothing Then
                    m_DataView.Refresh()
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes position, and in normal mode also size and window state, to the registry under
    ''' separate keys per mode; any failed write makes the result False, but the remaining writes
    ''' are still attempted.
    ''' </summary>
    Private Function SaveSizeToRegistry() As Boolean
        Try
            Dim SaveResults = True
            If m_IsCollapsed Then
                ' CInt rounds to the nearest integer with ties to even, so Left 120.5 is stored as
                ' "120" and 121.5 as "122".
                If Not RegSettings.SaveStringToReg("MainCollapsedLeft", CStr(CInt(Left))) Then
                    SaveResults = False
                End If
                If Not RegSettings.SaveStringToReg("MainCollapsedTop", CStr(CInt(Top))) Then
                    SaveResults = False
                End If
            Else
                ' A minimized state is never written, so the stored MainWinState keeps the last
                ' normal or maximized value.
                If WindowState <> WindowState.Minimized Then
                    If Not RegSettings.SaveStringToReg("MainWinState", CStr(CInt(WindowState))) Then
                        SaveResults = False
                    End If
                End If
                If Not RegSettings.SaveStringToReg("MainLeft", CStr(CInt(Left))) Then
                    SaveResults = False
                End If
                If Not RegSettings.SaveStringToReg("MainTop", CStr(CInt(Top))) Then
                    SaveResults = False
                End If
                If Not RegSettings.SaveStringToReg("MainWidth", CStr(CInt(Width))) Then
                    SaveResults = False
                End If
                If Not RegSettings.SaveStringToReg("MainHeight", CStr(CInt(Height))) Then
                    SaveResults = False
                End If
            End If
            Return SaveResults
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the silence-alarm button only when an alarm object exists and the AlarmNotifications
    ''' registry value reads true; otherwise it hides the button.
    ''' </summary>
    Private Function SetAlarmAvailable() As Boolean
        Dim DoAlarms = False
        Try
            If m_Alarm IsNot Nothing Then
                DoAlarms = RegSettings.GetBoolFromReg("AlarmNotifications", True)
            End If
            If DoAlarms Then
                cmdSilenceAlarm.Visibility = Visibility.Visible
            Else
                cmdSilenceAlarm.Visibility = Visibility.Collapsed
                ' Stopping here means an alarm cannot keep running once its silence button has
                ' been hidden.
                If m_Alarm IsNot Nothing Then
                    m_Alarm.StopAlarm()
                End If
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates both optional buttons first, because the margin adjustments below read the
    ''' visibilities those calls have just set.
    ''' </summary>
    Private Function SetAvailableButtons() As Boolean
        Try
            Dim ButtonsOk = True
            If Not SetAlarmAvailable() Then
                ButtonsOk = False
            End If
            If Not SetResetRelayAvailable() Then
                ButtonsOk = False
            End If
            ' The visibility checks read only the visibilities set by the two calls above, so the
            ' margins are correct only if both calls ran.
            Dim AlarmLeft = cmdSilenceAlarm.Visibility = Visibility.Visible
            Dim RelayLeft = cmdResetRelays.Visibility = Visibility.Visible
            Dim tmpThickness = cmdFilterUnknown.Margin
            ' With a margin of Left 4 and Right 4, the filter button gets Right 0 when a button
            ' follows it and Right 4 when it is last, avoiding a doubled gap between neighbours.
            If AlarmLeft Or RelayLeft Then
                tmpThickness.Right = 0
            Else
                tmpThickness.Right = tmpThickness.Left
            End If
            cmdFilterUnknown.Margin = tmpThickness
            tmpThickness = cmdSilenceAlarm.Margin
            If RelayLeft Then
                tmpThickness.Right = 0
            Else
                tmpThickness.Right = tmpThickness.Left
            End If
            cmdSilenceAlarm.Margin = tmpThickness
            Return ButtonsOk
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Switches between the compact layout and the full layout, persists the choice and applies the
    ''' stored size for the new mode; m_IsCollapsed is still the old value while
    ''' InitSizeFromRegistry runs.
    ''' </summary>
    Private Function SetMainCollapsed(ByVal IsCollapsed As Boolean) As Boolean
        Dim Results As Boolean
        Try
            Results = True
            ' Clearing the selection first means no list item stays selected across the switch,
            ' including when the list is about to be hidden.
            lstMain.SelectedItem = Nothing
            If IsCollapsed Then
                GridToolbar.Visibility = Visibility.Collapsed
                cmdExitRemote.Visibility = Visibility.Collapsed
                ToolBarMain.Visibility = Visibility.Collapsed
                txtMessage.Visibility = Visibility.Collapsed
                lstMain.Visibility = Visibility.Collapsed
                txtSilenceAlarm.Visibility = Visibility.Collapsed
                txtResetRelays.Visibility = Visibility.Collapsed
                ' With their caption text hidden, the two buttons carry that text as tooltips; the
                ' expanded branch removes the tooltips again.
                cmdSilenceAlarm.ToolTip = txtSilenceAlarm.Text
                cmdResetRelays.ToolTip = txtResetRelays.Text
                ResizeMode = ResizeMode.CanMinimize
                GridMain.Style = DirectCast(FindResource("MainCollapsedBGStyle"), Style)
            Else
                GridToolbar.Visibility = Visibility.Visible
                cmdExitRemote.Visibility = If(IsRemote, Visibility.Visible, Visibility.Collapsed)
                ToolBarMain.Visibility = Visibility.Visible
                ' Restores the message only if one is pending, matching the rule SetMessageState
                ' applies.
                txtMessage.Visibility = If(txtMessage.Text.Length > 0, Visibility.Visible, Visibility.Collapsed)
                lstMain.Visibility = Visibility.Visible
                txtSilenceAlarm.Visibility = Visibility.Visible
                txtResetRelays.Visibility = Visibility.Visible
                cmdSilenceAlarm.ToolTip = Nothing
                cmdResetRelays.ToolTip = Nothing
                ResizeMode = ResizeMode.CanResize
                GridMain.Style = DirectCast(FindResource("MainNormalBGStyle"), Style)
            End If
            ' A failed size restore only marks the result False; the layout change above has
            ' already been applied.
            If Not InitSizeFromRegistry(IsCollapsed) Then
                Results = False
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Results = False
        Finally
            ' Runs even after an exception, so the registry flag and m_IsCollapsed always reflect
            ' the requested mode, whether or not the layout switch completed.
            RegSettings.SaveBoolToReg("MainCollapsed", IsCollapsed)
            m_IsCollapsed = IsCollapsed
        End Try
        Return Results
    End Function

    ''' <summary>
    ''' Derives each toolbar command's enabled state from the server state, file result and item
    ''' counts, then always updates the message line.
    ''' </summary>
    Private Sub SetMainControlStates()
        Dim DoMsg = False
        Dim MsgStr = ""
        Try
            Dim ServerState As Boolean
            Dim IsError As Boolean
            Dim HasItems = False
            Dim HasTotalItems = False
            Dim FileState = Enums.ReadResults.Unknown
            If m_State IsNot Nothing Then
                FileState = m_State.FileResult
                ServerState = m_State.ServerStateSet
                IsError = FileValidation.IsFileErrorState(FileState)
                If m_State.ItemCount > 0 Then HasItems = True
                If m_State.TotalItems > 0 Then HasTotalItems = True
            End If
            ' With the server state set, only a file error produces a message and the commands
            ' stay usable; the all-disabled case arises only when the state is not set.
            If ServerState Then 'If Server is in a set state...
                If IsError Then
                    MsgStr = FileValidation.GetFileErrorString(FileState, False)
                End If
            Else 'Server is not in a set state
                ' AndAlso means IsConnected is queried only when there are no items; with m_State
                ' Nothing, HasItems is False, so the proxy is always asked.
                If Not HasItems AndAlso Not m_Proxy.IsConnected() Then
                    DoMsg = True
                    MsgStr = "A connection to the Status Monitor service has not been established."
                End If
            End If
            ' For example, state not set, no items and no connection disables all ten commands and
            ' shows the connection message.
            If DoMsg Then
                'Disable all functions until a connection is established
                cmdNew.IsEnabled = False
                cmdOpen.IsEnabled = False
                cmdSave.IsEnabled = False
                cmdImport.IsEnabled = False
                cmdAdd.IsEnabled = False
                cmdEdit.IsEnabled = False
                cmdDelete.IsEnabled = False
                cmdConvert.IsEnabled = False
                cmdSettings.IsEnabled = False
                cmdPassword.IsEnabled = False
            Else
                cmdOpen.IsEnabled = True
                cmdSettings.IsEnabled = True
                cmdPassword.IsEnabled = True
                ' Save needs either ItemCount or TotalItems above zero; Open, Settings and
                ' Password are enabled in every case outside the no-connection message.
                cmdSave.IsEnabled = HasItems Or HasTotalItems
                ' On a file error only New and Open stay available among the file commands,
                ' leaving a way to replace the failed file.
                If IsError Then
                    cmdNew.IsEnabled = True
                    cmdImport.IsEnabled = False
                    cmdAdd.IsEnabled = False
                    cmdEdit.IsEnabled = False
                    cmdDelete.IsEnabled = False
                    cmdConvert.IsEnabled = False
                Else
                    cmdNew.IsEnabled = HasItems Or HasTotalItems
                    cmdImport.IsEnabled = True
                    cmdAdd.IsEnabled = True
                    cmdEdit.IsEnabled = HasItems
                    cmdDelete.IsEnabled = HasItems
                    cmdConvert.IsEnabled = HasItems
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' Runs in Finally so the message line is updated even after an exception; an empty
            ' MsgStr clears and hides it.
            SetMessageState(MsgStr)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string and other text is trimmed, so a whitespace-only message
    ''' hides the message line.
    ''' </summary>
    Private Sub SetMessageState(ByVal msgStr As String)
        Try
            If msgStr Is Nothing Then
                msgStr = ""
            Else
                msgStr = Trim(msgStr)
            End If
            If msgStr.Length > 0 Then
                txtMessage.Text = msgStr
                ' While collapsed the text is kept but hidden; SetMainCollapsed shows it again on
                ' expanding because its length is then above zero.
                txtMessage.Visibility = If(m_IsCollapsed, Visibility.Collapsed, Visibility.Visible)
            Else
                txtMessage.Text = ""
                txtMessage.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The reset-relays button is visible only when m_State exists and RelayManual is true, and
    ''' collapsed in every other case.
    ''' </summary>
    Private Function SetResetRelayAvailable() As Boolean
        Try
            Dim resetRelayVis = Visibility.Collapsed
            If m_State IsNot Nothing Then
                If m_State.RelayManual Then
                    resetRelayVis = Visibility.Visible
                End If
            End If
            cmdResetRelays.Visibility = resetRelayVis
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the status text directly; any exception is only traced.
    ''' </summary>
    Private Sub SetStatusMsg(ByVal msgStr As String)
        Try
            txtStatus.Text = msgStr
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Collapsed mode and the period before m_Loaded always use Normal; otherwise the stored
    ''' integer is converted back to a WindowState, and text that CInt cannot convert throws and
    ''' yields False.
    ''' </summary>
    Private Function SetWindowState(ByVal IsCollapsed As Boolean) As Boolean
        Try
            If IsCollapsed Then
                WindowState = WindowState.Normal
            Else
                If Not m_Loaded Then
                    WindowState = WindowState.Normal
                Else
                    ' The fallback is Normal written as its integer text, the same form
                    ' SaveSizeToRegistry stores.
                    WindowState = CType(CInt(RegSettings.GetStringFromReg("MainWinState", CStr(CInt(WindowState.Normal)))), WindowState)
                End If
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the window title from the remote flag, remote host and paused flag, and greys the
    ''' main list while paused.
    ''' </summary>
    Private Function SetupForPausedState() As Boolean
        Dim hostStr = ""
        Dim stateStr = ""
        Dim IsRemoteStr = ""
        Dim Paused = False

        Try
            If IsRemote Then
                IsRemoteStr = "Remote "
                If m_Proxy IsNot Nothing Then
                    hostStr = m_Proxy.RemoteHost
                    ' A blank host adds nothing; otherwise it is bracketed, so host "hostA"
                    ' becomes " - [hostA]".
                    If String.IsNullOrWhiteSpace(hostStr) Then
                        hostStr = String.Empty
                    Else
                        hostStr = " - [" & hostStr & "]"
                    End If
                End If
            End If
            If m_State IsNot Nothing Then
                Paused = m_State.Paused
            End If
            If Paused Then
                stateStr = " - ( PAUSED )"
                ' Removes the system brush resource reference set in the unpaused branch before
                ' the fixed grey brush is assigned.
                lstMain.ClearValue(Control.BackgroundProperty)
                lstMain.Background = Brushes.LightGray
            Else
                lstMain.SetResourceReference(Control.BackgroundProperty, SystemColors.WindowBrushKey)
            End If
            ' For example, remote, host "hostA" and paused gives "Remote " plus the application
            ' title plus " - [hostA] - ( PAUSED )".
            Title = IsRemoteStr & My.Application.Info.Title & hostStr & stateStr
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

#End Region 'Methods

End Class
