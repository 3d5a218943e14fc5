' Builds and wires the client's parts for one process: the launch signal, the test-state filter
' read from registry settings, the state manager, the service proxy and the tray icon. Failure
' events from the state manager and the proxy go to handlers that, depending on registry switches,
' start the audio alarm, show tray notifications and open the main window; a return to a good
' state stops the alarm. Every window request goes through LaunchShowWindow, which queues work on
' the WPF dispatcher, and one MainWindow instance is kept under a lock until it closes.
' StartClientSession must be called after construction to open the session, and Dispose unhooks
' and releases the parts.
Imports System.Threading
Imports System.Windows

Imports StatusMonitor
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.Support

Friend Class AppController
	Implements IDisposable

	''' <summary>
	''' Set before anything is released, so handlers that still fire during Dispose see it and do
	''' nothing.
	''' </summary>
	Private m_Disposed As Boolean
	Private m_IsRemote As Boolean
	Private m_Proxy As ClientProxy
	Private m_Alarm As AudioAlarm
	Private m_Window As MainWindow
	''' <summary>
	''' Guards m_Window, which dispatcher callbacks, the window's Closed handler and Dispose all
	''' touch.
	''' </summary>
	Private m_WindowLock As Object
	Private m_LaunchSignal As AppLaunchSignal
	Private m_State As ClientStateManager
	Private m_Filter As TestItemFilter
	Private m_NotifyComponent As NotifyIconWrapper

	' Delegate used to start main window on UI thread
	Private Delegate Sub ShowMainWindowDelegate(InitialItemID As String)

	''' <summary>
	''' Each Initialize step catches its own exceptions, and its Boolean result is ignored here, so
	''' a failed step leaves its field Nothing; the handlers check m_Proxy, m_Alarm and
	''' m_NotifyComponent for Nothing before using them.
	''' </summary>
	Public Sub New(IsRemote As Boolean)
		Try
			m_Disposed = False
			m_IsRemote = IsRemote
			m_WindowLock = New Object
			m_Alarm = New AudioAlarm

			' The state manager must exist before the proxy, which is given m_State, and the proxy
			' must exist before the tray icon, which receives both.
			InitializeLaunchSignal()
			InitializeFilter()
			InitializeStateManager()
			InitializeClientProxy()
			InitializeNotifyComponent()

			HelpManager.InitializeHelp()

		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Function InitializeClientProxy() As Boolean
		Try
			Dim SyncContext As SynchronizationContext

			' Captures the context of the constructing thread; when the controller is built from
			' the application's Startup handler, this is the WPF UI context, and the proxy is
			' given it.
			SyncContext = SynchronizationContext.Current
			m_Proxy = New ClientProxy(m_State, SyncContext)
			AddHandler m_Proxy.SynchFailLimitReached, AddressOf HandleServiceFailure
			' The close-all-remotes event is subscribed only in remote mode, and Dispose removes
			' it under the same condition.
			If m_IsRemote Then AddHandler m_Proxy.CloseAllRemotesEvent, AddressOf HandleCloseAllRemotesEvent
			Return True
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
			Return False
		End Try
	End Function

	Private Function InitializeFilter() As Boolean
		Try
			InitializeFilter = True

			' Muted is passed to the filter as an excluded state and is skipped when the per-state
			' registry flags are read below.
			Dim Exclude As New HashSet(Of Enums.TestStates) From {Enums.TestStates.Muted}

			m_Filter = New TestItemFilter(Exclude)
			' Each enum value is read as an Integer and turned back into TestStates by the loop
			' variable.
			Dim StatesArray() As Integer = CType([Enum].GetValues(GetType(Enums.TestStates)), Integer())
			If StatesArray.Length = 0 Then Return False

			Dim KeyName As String
			Dim Show As Boolean

			For Each NextState As Enums.TestStates In StatesArray
				If Not Exclude.Contains(NextState) Then
					KeyName = RegSettings.GetTestStateKey(NextState)
					If Not String.IsNullOrWhiteSpace(KeyName) Then
						Show = RegSettings.GetBoolFromReg(KeyName, False)
						' When a state's stored flag is True, that state is passed to HideState;
						' if HideState returns False, the method returns False at once and later
						' states are not applied.
						If Show AndAlso Not m_Filter.HideState(NextState) Then Return False
					End If
				End If
			Next
		Catch ex As Exception
			InitializeFilter = False
			Trace.WriteLine(ex.ToString)
		End Try
	End Function

	Private Function InitializeLaunchSignal() As Boolean
		Try
			Dim Success As Boolean = True

			m_LaunchSignal = New AppLaunchSignal(m_IsRemote)
			AddHandler m_LaunchSignal.LaunchSignalEvent, AddressOf HandleShowMainWindow
			' Success shows whether waiting for launch requests began; the handler stays attached
			' either way.
			If Not m_LaunchSignal.BeginWaitForLaunch Then Success = False

			Return Success
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
			Return False
		End Try
	End Function

	Private Function InitializeNotifyComponent() As Boolean
		Try
			m_NotifyComponent = New NotifyIconWrapper
			m_NotifyComponent.InitNotifyIcon(m_IsRemote, m_State, m_Proxy, m_Alarm)
			AddHandler m_NotifyComponent.ShowMainWindowEvent, AddressOf HandleShowMainWindow
			Return True
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
			Return False
		End Try
	End Function

	Private Function InitializeStateManager() As Boolean
		Try
			Dim GroupType As String
			Dim IPCidr As String
			Dim NetMask As String
			Dim NetCidr As Integer
			Dim NetMaskList As List(Of NetMaskDef)

			m_State = New ClientStateManager()
			AddHandler m_State.MonitorStateChanged, AddressOf HandleMonitorStateChanged
			AddHandler m_State.ServerStateFailureFound, AddressOf HandleServiceFailure
			AddHandler m_State.TestItemsFailed, AddressOf HandleTestItemsFailed

			' Set the sub net mask for the group view
			' Default to none so the "invalid" handler can be used
			GroupType = RegSettings.GetStringFromReg("ActiveGroupType", String.Empty)
			' Only a stored group type of 3 loads a CIDR; any other number, non-digit text or an
			' empty setting leaves the group net mask unset.
			If Not String.IsNullOrWhiteSpace(GroupType) AndAlso Validation.IsDigitString(GroupType) Then
				If CInt(GroupType) = 3 Then
					' Example: with no stored value the default "24" is used, and the loop picks
					' the NetMaskDef whose CIDR is 24; if no entry matches, an empty mask is
					' passed to SetGroupNetMask.
					IPCidr = RegSettings.GetStringFromReg("ViewNetworkCIDR", CStr(24))
					If Validation.IsDigitString(IPCidr) Then
						NetCidr = CInt(IPCidr)
						NetMask = String.Empty
						NetMaskList = IPSupport.GetAllNetMasks
						For Each NextNetMask In NetMaskList
							If NextNetMask.CIDR = NetCidr Then
								NetMask = NextNetMask.NetMask
								Exit For
							End If
						Next
						m_State.SetGroupNetMask(NetMask)
					End If
				End If
			End If

			Return True
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
			Return False
		End Try
	End Function

	Protected Overridable Sub Dispose(disposing As Boolean)
		Try
			' After the first call, later calls do nothing.
			If Not m_Disposed Then
				m_Disposed = True
				If disposing Then
					' Each resource is released in its own Try, so one failure does not stop the
					' rest; the launch signal and the tray icon are unhooked first, so no new
					' show-window requests arrive.
					Try
						' Dispose of managed resources.
						If m_LaunchSignal IsNot Nothing Then
							RemoveHandler m_LaunchSignal.LaunchSignalEvent, AddressOf HandleShowMainWindow
							m_LaunchSignal.Dispose()
							m_LaunchSignal = Nothing
						End If
					Catch ex As Exception
						' Ignore
					End Try

					Try
						If m_NotifyComponent IsNot Nothing Then
							RemoveHandler m_NotifyComponent.ShowMainWindowEvent, AddressOf HandleShowMainWindow
							m_NotifyComponent.ReleaseNotifyIcon()
							m_NotifyComponent.Dispose()
							m_NotifyComponent = Nothing
						End If
					Catch ex As Exception
						' Ignore
					End Try

					Try
						' If Close raises Closed on this thread, MainWindowClosed takes the same
						' lock again, which SyncLock allows on the same thread; the window is
						' closed while the proxy it was given is still alive.
						SyncLock m_WindowLock
							If m_Window IsNot Nothing Then
								m_Window.Close()
								m_Window = Nothing
							End If
						End SyncLock
					Catch ex As Exception
						' Ignore
					End Try

					Try
						If m_Proxy IsNot Nothing Then
							RemoveHandler m_Proxy.SynchFailLimitReached, AddressOf HandleServiceFailure
							If m_IsRemote Then RemoveHandler m_Proxy.CloseAllRemotesEvent, AddressOf HandleCloseAllRemotesEvent
							m_Proxy.Dispose()
							m_Proxy = Nothing
						End If
					Catch ex As Exception
						' Ignore
					End Try

					Try
						If m_State IsNot Nothing Then
							RemoveHandler m_State.MonitorStateChanged, AddressOf HandleMonitorStateChanged
							RemoveHandler m_State.ServerStateFailureFound, AddressOf HandleServiceFailure
							RemoveHandler m_State.TestItemsFailed, AddressOf HandleTestItemsFailed
							' The state manager is only unhooked and dropped, not disposed.
							m_State = Nothing
						End If
					Catch ex As Exception
						' Ignore
					End Try

					Try
						If m_Alarm IsNot Nothing Then
							m_Alarm.Dispose()
							m_Alarm = Nothing
						End If
					Catch ex As Exception
						' Ignore
					End Try
				End If

			End If
		Catch ex As Exception
			' Eat exception
		End Try
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Try
			Dispose(True)
			GC.SuppressFinalize(Me)
		Catch ex As Exception
			' Eat exception
		End Try
	End Sub

	Private Sub HandleCloseAllRemotesEvent(sender As Object, e As EventArgs)
		Try
			If m_IsRemote Then
				' Shutdown raises the application's Exit event, whose handler disposes this
				' controller.
				Application.Current.Shutdown()
			End If

		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Sub HandleMonitorStateChanged(sender As Object, e As DataItems.MainStateEventArgs)
		Try
			If Not m_Disposed AndAlso e.ServerStateSet Then
				' Example: a MainState of Okay or Unknown silences the alarm; NotPresent silences
				' it only when the last state was Failed, Missing or Muted; every other
				' combination leaves the alarm as it is.
				If e.MainState = Enums.TestStates.Okay Or e.MainState = Enums.TestStates.Unknown Then
					If m_Alarm IsNot Nothing Then m_Alarm.StopAlarm()
				ElseIf e.MainState = Enums.TestStates.NotPresent AndAlso (e.LastState = Enums.TestStates.Failed Or e.LastState = Enums.TestStates.Missing Or e.LastState = Enums.TestStates.Muted) Then
					If m_Alarm IsNot Nothing Then m_Alarm.StopAlarm()
				End If
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Sub HandleShowMainWindow(sender As Object, e As EventArgs)
		Try
			LaunchShowWindow("")
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Sub HandleServiceFailure(sender As Object, e As EventArgs)
		Try
			If Not m_Disposed Then
				' Wired to both the proxy's sync-failure limit and the state manager's
				' server-failure event; each of the three reactions has its own registry switch,
				' which is on when unset.
				If RegSettings.GetBoolFromReg("AlarmNotifications", True) Then
					If m_Alarm IsNot Nothing Then m_Alarm.StartAlarm()
				End If
				If RegSettings.GetBoolFromReg("TrayNotifications", True) Then
					If m_NotifyComponent IsNot Nothing Then m_NotifyComponent.ShowServiceFailure()
				End If
				If RegSettings.GetBoolFromReg("ShowWindowOnFail", True) Then
					LaunchShowWindow("")
				End If
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Sub HandleTestItemsFailed(sender As Object, e As NotifyEventArgs)
		Try
			' An empty or Nothing item list raises no notification.
			If Not m_Disposed AndAlso e.Items IsNot Nothing AndAlso e.Items.Count > 0 Then

				If RegSettings.GetBoolFromReg("AlarmNotifications", True) Then
					If m_Alarm IsNot Nothing Then m_Alarm.StartAlarm()
				End If

				If RegSettings.GetBoolFromReg("TrayNotifications", True) Then
					If m_NotifyComponent IsNot Nothing Then
						m_NotifyComponent.ShowDeviceFailure(e.Items)
					End If
				End If

				If RegSettings.GetBoolFromReg("ShowWindowOnFail", True) Then
					Dim InitialItemID As String
					' With exactly one failed item, the window is asked to open on that item's ID;
					' with several, it gets no initial item.
					If e.Items.Count = 1 Then
						InitialItemID = e.Items.Item(0).ItemID
					Else
						InitialItemID = ""
					End If
					LaunchShowWindow(InitialItemID)
				End If

			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Sub LaunchShowWindow(InitialItemID As String)
		Try
			' Events may arrive off the UI thread, so window work is queued asynchronously on the
			' dispatcher; nothing is queued without an active session.
			If Not m_Disposed AndAlso m_Proxy IsNot Nothing AndAlso m_Proxy.SessionActive Then
				Application.Current.Dispatcher.BeginInvoke(
					New ShowMainWindowDelegate(AddressOf ShowMainWindow),
					System.Windows.Threading.DispatcherPriority.Normal,
					New Object() {InitialItemID})
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Sub MainWindowClosed(sender As Object, e As EventArgs)
		SyncLock m_WindowLock
			Try
				If m_Window IsNot Nothing Then RemoveHandler m_Window.Closed, AddressOf MainWindowClosed
			Catch ex As Exception
				Trace.WriteLine(ex.ToString)
			Finally
				' Clearing m_Window in Finally lets the next ShowMainWindow call build a new
				' window even if unhooking failed.
				m_Window = Nothing
			End Try
		End SyncLock
	End Sub

	Private Sub ShowMainWindow(InitialItemID As String)
		Try
			If Not m_Disposed Then
				SyncLock m_WindowLock
					' The session is checked again under the lock because it may have ended
					' between queuing and this dispatcher call.
					If m_Proxy IsNot Nothing AndAlso m_Proxy.SessionActive Then
						If m_Window Is Nothing Then
							' A new window is built only when none is open and an existing one is
							' reused, so InitialItemID takes effect only for a newly created
							' window.
							m_Window = New MainWindow()
							m_Window.Proxy = m_Proxy
							m_Window.StateManager = m_State
							m_Window.IsRemote = m_IsRemote
							m_Window.InitialItemID = InitialItemID
							m_Window.Alarm = m_Alarm
							m_Window.Filter = m_Filter
							m_Window.InitDisplayFromRegistry()
							AddHandler m_Window.Closed, AddressOf MainWindowClosed
						End If

						If m_Window.WindowState = WindowState.Minimized Then m_Window.WindowState = WindowState.Normal
						m_Window.Show()
						' The window is brought to the front only when it owns no other open
						' windows.
						If m_Window.OwnedWindows.Count = 0 Then m_Window.Activate()
					End If
				End SyncLock
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Public Function StartClientSession(IsBootStartup As Boolean) As Boolean
		Dim ShowWindow As Boolean
		Try
			ShowWindow = False

			' If a session is already active, ShowWindow keeps False and that is returned; the
			' startup handler treats False as a failed start and shuts down. A Nothing proxy
			' throws here, the exception is caught, and False is returned.
			If Not m_Proxy.SessionActive Then

				If m_IsRemote Then

					' Display the dialog box used to connect to a remote
					Dim ConnectDialog As New ConnectWindow()
					ConnectDialog.Proxy = m_Proxy
					' The modal connect dialog works through the proxy, and success is judged
					' afterward only by SessionActive.
					ConnectDialog.ShowDialog()
					If m_Proxy IsNot Nothing AndAlso m_Proxy.SessionActive Then ShowWindow = True

				Else

					' Delay start for this session type
					System.Threading.Thread.Sleep(1000)

					' Start the session
					Dim SessionStartInfo As New SessionInfo
					SessionStartInfo.SetLocalEndpoint("MonitorPipeEndpoint")
					' The local session targets the endpoint named MonitorPipeEndpoint after a
					' one-second delay.
					If m_Proxy.StartSession(SessionStartInfo, "").Success Then ShowWindow = True

				End If

				' Show the window when created
				If ShowWindow AndAlso Not IsBootStartup Then ShowMainWindow("")

			End If

			' At boot the session is started but the window is not shown, yet True is still
			' returned on success.
			Return ShowWindow

		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
			Return ShowWindow
		End Try
	End Function

End Class
