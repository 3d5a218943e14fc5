#Region " Imports"

Imports System.Diagnostics
Imports System.Threading
Imports System.Timers
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports StatusMonitor.DataItems

#End Region

#Region " NotifyIconWrapper"

''' <summary>
''' Owns the tray icon, its menu and the alert queue. All alert state is guarded by m_PopLock.
''' </summary>
Friend Class NotifyIconWrapper

#Region " Constants "

    ''' <summary>
    ''' An identical generic alert is skipped this many times before it is shown again.
    ''' </summary>
    Private Const POP_SKIP_COUNT As Integer = 3
    ''' <summary>
    ''' Delay from idle to the first check, so a burst of failures arriving together is reported as
    ''' one alert.
    ''' </summary>
    Private Const POP_INIT_INTERVAL As Integer = 1000
    ''' <summary>
    ''' Gap between checks, also used as the balloon display time.
    ''' </summary>
    Private Const POP_MAIN_INTERVAL As Integer = 10000

#End Region

#Region " Data"

    Private m_Released As Boolean
    Private m_IsRemote As Boolean
    Private m_CmdActive As Boolean

    'alarm instance
    Private m_Alarm As AudioAlarm

    Private m_Proxy As Client.Proxy.ClientProxy
    Private m_State As ClientStateManager

    'this structure is used to control the balloon tips we pop up
    Private m_PopLock As New Object
    Private m_PopActive As Boolean
    Private m_PopSkipCount As Integer
    Private m_PopLast As PopData
    Private m_PopServiceError As Boolean
    Private m_PopTimer As Timers.Timer
    ''' <summary>
    ''' Only the timer tick dequeues from here.
    ''' </summary>
    Private m_FailItems As Queue(Of TestClient)

#End Region

#Region " Events"

    Public Delegate Sub ShowMainWindowEventEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ShowMainWindowEvent As ShowMainWindowEventEventHandler

#End Region

#Region " Properties"

    ''' <summary>
    ''' Any error reading the proxy counts as no session, which disables Open Monitor and Pause.
    ''' </summary>
    Private ReadOnly Property SessionActive() As Boolean
        Get
            Dim active As Boolean = False
            Try
                If (m_Proxy IsNot Nothing) Then active = m_Proxy.SessionActive
            Catch ex As Exception
                'ignore the error
            End Try
            Return active
        End Get
    End Property

#End Region

#Region " Routines"

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Try
            'close the app
            System.Windows.Application.Current.Shutdown()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Private Sub mnuOpenMonitor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenMonitor.Click
        Try
            If (Me.SessionActive) Then
                'try to show the main window
                RaiseEvent ShowMainWindowEvent(Me, New EventArgs)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Private Sub mnuSilenceAlarm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSilenceAlarm.Click
        Try
            'stop the alarm
            If (m_Alarm IsNot Nothing) Then m_Alarm.StopAlarm()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Private Async Sub mnuPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPause.Click
        Dim pause As Boolean
        Dim handled As Boolean
        Dim result As Client.Proxy.ProxyResult

        ' m_CmdActive blocks a second click while the awaited call is still running. Without it,
        ' two overlapping toggles could cancel each other out.
        If (Me.SessionActive AndAlso Not m_CmdActive) Then
            Try
                m_CmdActive = True
                'toggle the paused state
                pause = Not m_State.Paused
                ' Repeats the call until HandleProxyResult returns True. The menu text only
                ' changes later, through the MonitorStateChanged handler.
                While (Not handled)
                    result = Await m_Proxy.SetPausedStateAsync(pause)
                    handled = m_Proxy.HandleProxyResult(Nothing, result)
                End While
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                'ignore the error
            Finally
                m_CmdActive = False
            End Try
        End If
    End Sub

    Private Sub MainContextMenuStrip_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MainContextMenuStrip.Opening
        Dim active As Boolean = False
        Dim alarmActive As Boolean = False
        Dim alarmEnabled As Boolean = False

        Try
            'check the session state
            active = Me.SessionActive

            'update the exit button
            Me.mnuExit.Enabled = True

            'update the open monitor button
            Me.mnuOpenMonitor.Enabled = active

            'update the pause/resume button
            Me.mnuPause.Enabled = active

            'set the alarm state
            If (m_Alarm IsNot Nothing) Then
                ' The silence item is shown only when alarm notifications are on, which is the
                ' default when the setting is absent. It is enabled only while the alarm itself is
                ' enabled.
                alarmActive = RegSettings.GetBoolFromReg("AlarmNotifications", True)
                If (alarmActive) Then
                    alarmEnabled = m_Alarm.Enabled
                End If
            End If

            'update the silence alarm button
            Me.mnuSilenceAlarm.Enabled = alarmEnabled

            'show or hide the silence alarm button and its separator
            Me.mnuSilenceAlarm.Visible = alarmActive
            ' Hidden together with the silence item so no separator is left hanging above Exit.
            Me.mnuSeparator3.Visible = alarmActive

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Private Sub MainNotifyIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MainNotifyIcon.MouseDoubleClick
        Try
            If (Me.SessionActive) Then
                'try to show the main window
                RaiseEvent ShowMainWindowEvent(Me, New EventArgs)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Public Sub InitNotifyIcon(ByVal IsRemote As Boolean, ByRef StateObj As ClientStateManager, ByRef ProxyObj As Client.Proxy.ClientProxy, ByRef AlarmObj As AudioAlarm)
        Dim args As MainStateEventArgs

        Try

            m_Released = False

            m_IsRemote = IsRemote
            m_State = StateObj
            m_Proxy = ProxyObj
            m_Alarm = AlarmObj

            'setup the pop struct
            SyncLock m_PopLock
                m_PopSkipCount = 0
                m_PopLast = Nothing
                m_PopActive = False
                m_PopServiceError = False
                ' The queue is kept and cleared on re-initialisation. The timer only exists
                ' between Init and Release, because Release disposes it and sets it to Nothing.
                If (m_FailItems Is Nothing) Then
                    m_FailItems = New Queue(Of TestClient)
                Else
                    m_FailItems.Clear()
                End If
                If (m_PopTimer Is Nothing) Then
                    m_PopTimer = New Timers.Timer
                    m_PopTimer.Enabled = False
                    ' One-shot, so each tick decides for itself whether another is needed.
                    m_PopTimer.AutoReset = False
                    m_PopTimer.Interval = POP_INIT_INTERVAL
                    AddHandler m_PopTimer.Elapsed, AddressOf PopTimerEvent
                End If
            End SyncLock

            'set the text of the mnuExit button to show if we are in remote or local mode
            If (m_IsRemote) Then
                mnuExit.Text = "Exit Remote Session"
            Else
                mnuExit.Text = "Exit"
            End If

            'set the icon state
            If (m_State Is Nothing) Then
                args = New MainStateEventArgs
                args.ServerStateSet = True
                SetupMainIcon(args)
            Else
                'get the last state
                args = m_State.GetMainStateEventArgs()
                ' Forcing ServerStateSet makes the first icon come from MainState, not from the
                ' no-server-state branch.
                args.ServerStateSet = True
                SetupMainIcon(args)
                'add a handler to update as the state changes
                AddHandler m_State.MonitorStateChanged, AddressOf HandleMonitorStateChanged
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Public Sub ReleaseNotifyIcon()
        Try

            ' Set first so timer ticks and failure calls that arrive during teardown do nothing.
            m_Released = True

            'remove the monitor state changed handler
            If (m_State IsNot Nothing) Then
                RemoveHandler m_State.MonitorStateChanged, AddressOf HandleMonitorStateChanged
            End If

            'stop the pop timer
            SyncLock m_PopLock
                If (m_PopTimer IsNot Nothing) Then
                    m_PopTimer.Enabled = False
                    RemoveHandler m_PopTimer.Elapsed, AddressOf PopTimerEvent
                    m_PopTimer.Dispose()
                    m_PopTimer = Nothing
                End If
                If (m_FailItems IsNot Nothing) Then m_FailItems.Clear()
                m_PopSkipCount = 0
                m_PopLast = Nothing
                m_PopActive = False
                m_PopServiceError = False
            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Private Sub HandleMonitorStateChanged(ByVal sender As Object, ByVal e As MainStateEventArgs)
        Try
            'use the dispatcher as this code is running on a different thread
            'pass along the state
            System.Windows.Application.Current.Dispatcher.BeginInvoke(New SetupMainIconDelegate(AddressOf SetupMainIcon), _
                DispatcherPriority.Normal, _
                New Object() {e})
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Private Delegate Sub SetupMainIconDelegate(ByVal args As MainStateEventArgs)
    Private Sub SetupMainIcon(ByVal args As MainStateEventArgs)
        Dim remotePrefix As String
        Dim paused As Boolean

        Try
            remotePrefix = If(m_IsRemote, "Remote ", "")
            If (args.ServerStateSet) Then
                paused = args.Paused
            Else
                paused = False
            End If
            'update the paused text
            If (paused) Then
                Me.mnuPause.Text = "Resume Monitor"
                ' NotifyIcon.Text throws when longer than 63 characters on .NET Framework. The
                ' catch below would then skip the icon update too, so the remote prefix plus the
                ' title and suffix must stay within that.
                Me.MainNotifyIcon.Text = remotePrefix & My.Application.Info.Title & " - (Paused)"
            Else
                Me.mnuPause.Text = "Pause Monitor"
                Me.MainNotifyIcon.Text = remotePrefix & My.Application.Info.Title
            End If

            'update the icon
            If (Not args.ServerStateSet) Then
                'if we have not received server state then we do not know the actual state of the system
                If (m_Proxy.SessionActive And String.IsNullOrWhiteSpace(args.SystemID)) Then
                    Me.MainNotifyIcon.Icon = My.Resources.IconFailure
                Else
                    Me.MainNotifyIcon.Icon = My.Resources.IconUnknown
                End If
            Else
                Select Case (args.MainState)
                    Case Enums.TestStates.Normal
                        Me.MainNotifyIcon.Icon = If(paused, My.Resources.IconNormalPaused, My.Resources.IconNormal)
                    Case Enums.TestStates.Warning
                        Me.MainNotifyIcon.Icon = If(paused, My.Resources.IconWarningPaused, My.Resources.IconWarning)
                    Case Enums.TestStates.Failed
                        Me.MainNotifyIcon.Icon = If(paused, My.Resources.IconFailurePaused, My.Resources.IconFailure)
                    Case Enums.TestStates.Alarm
                        Me.MainNotifyIcon.Icon = If(paused, My.Resources.IconAlarmPaused, My.Resources.IconAlarm)
                    Case Enums.TestStates.Disabled
                        Me.MainNotifyIcon.Icon = If(paused, My.Resources.IconDisabledPaused, My.Resources.IconDisabled)
                    Case Else
                        Me.MainNotifyIcon.Icon = If(paused, My.Resources.IconUnknownPaused, My.Resources.IconUnknown)
                End Select
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore errors
        End Try
    End Sub

#Region "PopupData Structure"

    Private Class PopData
        Public Property Title As String = ""
        Public Property Message As String = ""
        Public Property IsGeneric As Boolean = False
        Public Property IconType As ToolTipIcon = ToolTipIcon.None
        ''' <summary>
        ''' Compares by value so a rebuilt but identical alert counts as a repeat. Nothing or
        ''' another type never matches, so the first generic alert after a reset always shows.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim test As PopData
            Try
                If (obj IsNot Nothing) Then
                    test = TryCast(obj, PopData)
                    If (test IsNot Nothing) Then
                        'the title, message, generic flag and icon must all match
                        If (StrComp(Me.Title, test.Title) <> 0) Then
                            Return False
                        ElseIf (StrComp(Me.Message, test.Message) <> 0) Then
                            Return False
                        ElseIf (Me.IsGeneric <> test.IsGeneric) Then
                            Return False
                        ElseIf (Me.IconType <> test.IconType) Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
                'ignore errors
            End Try
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Runs on a thread-pool thread because the timer has no synchronizing object. The timer is
    ''' one-shot, so each tick must either re-arm it through SetPopActive or clear m_PopActive.
    ''' Otherwise ShowDeviceFailure and ShowServiceFailure would never start it again.
    ''' </summary>
    Private Sub PopTimerEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Dim showPopUp, skipMessage As Boolean
        Dim data As PopData = Nothing
        SyncLock m_PopLock
            Try
                'stop the timer
                m_PopTimer.Enabled = False
                ' Guards against a tick that was already queued when ReleaseNotifyIcon ran.
                If (Not m_Released) Then
                    'get the data being displayed in the pop
                    If (m_PopServiceError) Then
                        'we had a service error that trumps everything with a generic error message
                        m_PopServiceError = False   'reset the error
                        data = GetServiceFailurePopData()
                    Else
                        'get any device errors that are currently set
                        data = GetDeviceFailurePopData()
                    End If
                    'show the popup if there is a message
                    If ((Not data Is Nothing) AndAlso Not String.IsNullOrWhiteSpace(data.Message)) Then
                        ' Throttling works like this. A non-generic alert always shows. A generic
                        ' alert shows when it differs from the last one shown. An identical
                        ' generic alert is skipped three times and shown on the fourth tick, so
                        ' with 10 second ticks it repeats at most every 40 seconds.
                        If (data.IsGeneric = False) Then
                            'this is not a generic message
                            'these messages are pre-defined to be important and should be displayed immediately
                            showPopUp = True
                        ElseIf (data.Equals(m_PopLast) = False) Then
                            'this is generic message but it does not match the last message that was displayed
                            'if the generic message is an exact match of the last then it is skipped until
                            'the skip count is reached
                            showPopUp = True
                        ElseIf (m_PopSkipCount >= POP_SKIP_COUNT) Then
                            'we are seeing the same message over and over again
                            'just show it every skip count intervals
                            showPopUp = True
                        Else
                            'we arrive at the skip message when this popup is an exact match of the one preceding it
                            skipMessage = True
                            'increment the skip count
                            m_PopSkipCount += 1
                        End If
                    End If
                    If (showPopUp) Then
                        'this is unique or important to show
                        m_PopSkipCount = 0
                        'show the popup to the user for 10 seconds
                        m_PopLast = data
                        SetPopActive(POP_MAIN_INTERVAL)
                        Me.MainNotifyIcon.ShowBalloonTip(POP_MAIN_INTERVAL, data.Title, data.Message, data.IconType)
                    ElseIf (skipMessage Or m_PopServiceError Or (m_FailItems.Count > 0)) Then
                        'keep the timer running as there is more to show or we skipped
                        'a message we are seeing over and over again
                        SetPopActive(POP_MAIN_INTERVAL)
                    ElseIf (m_PopLast IsNot Nothing) Then
                        'reset the last message and check again after the main interval
                        m_PopSkipCount = 0
                        m_PopLast = Nothing
                        SetPopActive(POP_MAIN_INTERVAL)
                    Else
                        m_PopSkipCount = 0
                        m_PopLast = Nothing
                        ' This is the only normal path where the timer goes idle. The next
                        ' ShowDeviceFailure or ShowServiceFailure call restarts it at the short
                        ' interval.
                        m_PopActive = False
                    End If
                End If
            Catch ex As Exception
                m_PopSkipCount = 0
                m_PopLast = Nothing
                m_PopActive = False
                Trace.WriteLine(ex.ToString)
                'ignore the error
            End Try
        End SyncLock
    End Sub

#End Region

    Private Function GetDeviceFailurePopData() As PopData
        Dim data As TestClient
        Dim oldState As Enums.TestStates
        Dim popData As PopData = Nothing

        Try

            ' m_PopLock is already held when this is called from PopTimerEvent. SyncLock is
            ' re-entrant on the same thread, so this does not block.
            SyncLock m_PopLock
                'make sure we have fail items
                If (Not m_FailItems Is Nothing) Then
                    If (m_FailItems.Count > 0) Then
                        popData = New PopData
                        popData.Message = ""
                        popData.IconType = ToolTipIcon.None
                        popData.Title = My.Application.Info.Title & " Alert"
                        'check if only one item has failed
                        If (m_FailItems.Count = 1) Then
                            data = m_FailItems.Dequeue
                            Select Case data.Status
                                Case Enums.TestStates.Alarm
                                    'we set the state to alarm and return
                                    popData.Message = "An alarm has occurred on '" & data.Title & "'"
                                    popData.IconType = ToolTipIcon.Error
                                Case Enums.TestStates.Failed
                                    'we set the state to failed and return
                                    popData.Message = "A failure has occurred on '" & data.Title & "'"
                                    popData.IconType = ToolTipIcon.Error
                                Case Enums.TestStates.Warning
                                    'we set the state to error and return
                                    popData.Message = "An error has occurred on '" & data.Title & "'"
                                    popData.IconType = ToolTipIcon.Warning
                                Case Enums.TestStates.Disabled
                                    If (data.Result = Enums.TestResults.ResultDisabled) Then
                                        'we set the state to disabled and return
                                        popData.Message = "Disabled items where detected on '" & data.Title & "'"
                                        popData.IconType = ToolTipIcon.Warning
                                    End If
                            End Select
                        Else
                            'there is more then one item that has failed
                            popData.IsGeneric = True
                            'lets set the highest level fails to be displayed
                            oldState = Enums.TestStates.Unknown
                            ' With several items the whole queue is drained into one generic alert
                            ' at the highest severity seen. The order is Alarm, then Failed, then
                            ' Warning, then Disabled. For example, Warning, Failed and Disabled
                            ' give "Failures have been detected" with an error icon.
                            While (m_FailItems.Count > 0)
                                data = m_FailItems.Dequeue
                                Select Case data.Status
                                    Case Enums.TestStates.Alarm
                                        oldState = Enums.TestStates.Alarm
                                        'this is the highest level of fault and we can abort
                                        m_FailItems.Clear()
                                    Case Enums.TestStates.Failed
                                        If (oldState <> Enums.TestStates.Alarm) Then
                                            'we set the state to failed upgrade it is not at the highest level
                                            oldState = Enums.TestStates.Failed
                                        End If
                                    Case Enums.TestStates.Warning
                                        If (oldState <> Enums.TestStates.Alarm And oldState <> Enums.TestStates.Failed) Then
                                            'we set the state to warning upgrade it is not at the highest level
                                            oldState = Enums.TestStates.Warning
                                        End If
                                    Case Enums.TestStates.Disabled
                                        ' Disabled only applies while nothing more severe has been
                                        ' seen. A later Warning or Failed still replaces it.
                                        If (oldState = Enums.TestStates.Unknown AndAlso data.Result = Enums.TestResults.ResultDisabled) Then
                                            'only set this level if there is no other failed tests
                                            'that are more severe
                                            oldState = Enums.TestStates.Disabled
                                        End If
                                End Select
                            End While
                            ' If every item had another status, such as Normal, the message stays
                            ' empty. PopTimerEvent then shows nothing, but the queue has still
                            ' been consumed.
                            Select Case oldState
                                Case Enums.TestStates.Alarm
                                    popData.Message = "Alarms have been detected"
                                    popData.IconType = ToolTipIcon.Error
                                Case Enums.TestStates.Failed
                                    popData.Message = "Failures have been detected"
                                    popData.IconType = ToolTipIcon.Error
                                Case Enums.TestStates.Warning
                                    popData.Message = "Errors have been detected"
                                    popData.IconType = ToolTipIcon.Warning
                                Case Enums.TestStates.Disabled
                                    popData.Message = "Disabled items have been detected"
                                    popData.IconType = ToolTipIcon.Warning
                            End Select

                        End If

                    End If
                End If

            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try

        Return popData
    End Function

    Private Function GetServiceFailurePopData() As PopData
        Dim data As New PopData
        Try
            'set the generic icon defaulting to error messaging to be displayed
            data.IsGeneric = True
            data.Title = My.Application.Info.Title & " Alert"
            data.Message = "A service error has occurred"
            data.IconType = ToolTipIcon.Error
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
        Return data
    End Function

    Private Sub SetPopActive(ByVal Interval As Integer)
        Try
            SyncLock m_PopLock
                ' After release the timer is Nothing, so a late call cannot re-arm it.
                If (Not m_Released) And (Not m_PopTimer Is Nothing) Then
                    m_PopActive = True
                    m_PopTimer.Interval = Interval
                    m_PopTimer.Enabled = True
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Public Sub ShowDeviceFailure(ByVal Items As List(Of TestClient))
        Try
            ' A null or empty list is ignored and the timer is not started.
            If (Items IsNot Nothing) Then
                If (Items.Count > 0) Then
                    'add the test items to the fail queue
                    SyncLock m_PopLock
                        ' Calls after ReleaseNotifyIcon, or before the first InitNotifyIcon, are
                        ' dropped.
                        If ((Not m_Released) And (Not m_FailItems Is Nothing)) Then
                            For Each item As TestClient In Items
                                m_FailItems.Enqueue(item)
                            Next
                            'turn on the pop if it is off
                            If (Not m_PopActive) Then SetPopActive(POP_INIT_INTERVAL)
                        End If
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

    Public Sub ShowServiceFailure()
        Try
            SyncLock m_PopLock
                If (Not m_Released) Then
                    'set the service error
                    m_PopServiceError = True
                    'turn on the pop if it is off
                    If (Not m_PopActive) Then SetPopActive(POP_INIT_INTERVAL)
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            'ignore the error
        End Try
    End Sub

#End Region

End Class

#End Region
