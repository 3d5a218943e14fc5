Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows

Imports StatusMonitor.Client.Proxy
Imports Nortavio.LogWriters

Partial Friend Class Application
	Inherits Global.System.Windows.Application

	' Logging support
	Private Const MAX_LOG_FILE_COUNT As Integer = 10
	''' <summary>
	''' Passed to the log stream as the per-file length and the file count: 10 files of 2,000,000
	''' bytes, about 20 MB.
	''' </summary>
	Private Const MAX_LOG_FILE_LENGTH As Long = 2000000

	' Private member for class
	Private m_Controller As AppController
	Private m_AppMutex As Mutex
	Private m_LogFileStream As FileStreamWithBackup
	Private m_LogFileListener As DatedTextTraceListener

	Public Sub New()
		MyBase.New()
		m_Controller = Nothing
		m_AppMutex = Nothing
		m_LogFileStream = Nothing
		m_LogFileListener = Nothing
	End Sub

	''' <summary>
	''' The registry section is set before any registry read. The mutex is checked before the log
	''' opens, so a second instance never touches the file. Logging starts before the controller so
	''' its traces reach the log.
	''' </summary>
	Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
		Dim Proceed As Boolean
		Dim IsBoot As Boolean
		Dim AppPath As String = ""
		Dim ExitMsg As String = ""
		Dim AppTitle As String = ""
		Dim SvcName As String = ""
		Dim ClientExists As Boolean = False

		Try
			Proceed = True
			Dim IsRemote As Boolean = False
			IsBoot = False
			AppTitle = My.Application.Info.Title
			' The app lives in the tray, so closing windows must not end it; only explicit
			' Shutdown calls exit.
			ShutdownMode = ShutdownMode.OnExplicitShutdown              ' Easier to control when the app should exit

			' Check for command line options
			If e.Args IsNot Nothing AndAlso e.Args.Count > 0 Then
				For Each CmdArg In e.Args
					' Options are case-insensitive; unknown arguments are ignored.
					Select Case CmdArg.ToLower
						Case "-remote"
							IsRemote = True
						Case "-boot"
							IsBoot = True
					End Select
				Next
			End If

			' Set the correct section of the registry based on the state of remote
			RegSettings.SetRemoteState(IsRemote)

			' Register this instance for the "ShowMe" press display console and notification requests
			NativeMethods.RegisterShowMeWindow(IsRemote)

			' Create unique client ID
			ClientHeaders.ClientID = Guid.NewGuid.ToString.ToLower

			' Do not allow autorun if disabled and app is not a remote request link boot only
			If IsBoot And Not IsRemote AndAlso Not RegSettings.GetBoolFromReg("AutoStart", True) Then Proceed = False

			' Make sure only one instance runs
			If Proceed Then
				Dim MutexString As String
				Dim CreatedNew As Boolean

				' Separate names let one local and one remote instance run side by side.
				If IsRemote Then
					MutexString = "NortavioVIPStatusMonitorRemoteMutex"
				Else
					MutexString = "NortavioVIPStatusMonitorMutex"
				End If
				' If CreatedNew is False, another instance holds the name. This one exits, and
				' outside boot it first asks the running instance to show its window.
				m_AppMutex = New Mutex(False, MutexString, CreatedNew)
				If CreatedNew Then
					GC.KeepAlive(m_AppMutex)
				Else
					Proceed = False
					If Not IsBoot Then
						' The direct start option is only available in the boot
						' startup mode. All other calls are requesting a displayed
						' console from an already running instance. Send a request
						' to the running instance using the Windows PostMessage
						' system call available through the interop support
						NativeMethods.PostMessage(NativeMethods.HWND_BROADCAST, NativeMethods.WM_SHOWME, IntPtr.Zero, IntPtr.Zero)

						' Send the request using a task to access the service
						Dim LaunchSignal As New AppLaunchSignal(IsRemote)
						LaunchSignal.SendLaunchSignal()
						LaunchSignal.Dispose()
					End If
				End If
			End If

			' Make sure there is a service to connect to
			If Proceed Then
				Try
					' The check is skipped under the debugger, at boot, and for remote starts.
					If Not Debugger.IsAttached AndAlso Not IsBoot And Not IsRemote Then
						Using PCO As New ServiceController("VIPStatusMonitorSvc")
							ClientExists = True
							SvcName = PCO.DisplayName
						End Using
					End If
				Catch opex As InvalidOperationException
					' The ServiceController constructor succeeds for any name, but DisplayName
					' throws when the service is not installed. Only that case stops startup;
					' other errors let the client try anyway.
					If ClientExists AndAlso String.IsNullOrWhiteSpace(SvcName) Then
						Proceed = False
						ExitMsg = "The VIP Status Monitor Service was not found on this computer." & vbCrLf &
							"The -remote flag can be used to start a remote session."
					End If
				Catch ex As Exception
					' Try to start client anyway
				End Try
			End If

			' Initialize the application path and logging
			If Proceed Then
				' Create path to application data folder
				AppPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
				AppPath = Path.Combine(AppPath, "Nortavio\VIPStatusMonitor")
				If Not Directory.Exists(AppPath) Then Directory.CreateDirectory(AppPath)
			End If

			' Initialize logging
			Try
				If Proceed Then

					Dim LogFilePath As String
					If IsRemote Then
						LogFilePath = Path.Combine(AppPath, "VIPStatusMonitor_Remote.log")
					Else
						LogFilePath = Path.Combine(AppPath, "VIPStatusMonitor.log")
					End If

					' Append keeps earlier entries; FileShare.Read lets the log be read while it
					' is being written.
					m_LogFileStream = New FileStreamWithBackup(LogFilePath, MAX_LOG_FILE_LENGTH, MAX_LOG_FILE_COUNT, FileMode.Append, System.IO.FileShare.Read)
					m_LogFileListener = New DatedTextTraceListener(m_LogFileStream)
					m_LogFileListener.AddBlankLines = True

					' Turn on output to the listeners
					Trace.AutoFlush = True
					' Clearing removes the default listener, so trace output goes only to the
					' file.
					Trace.Listeners.Clear()
					Trace.Listeners.Add(m_LogFileListener)
				End If
			Catch ex As Exception
				' Failure to initialize logging is not a fatal error
			End Try

			' Start
			If Proceed Then

				' Initialize everything else in the client
				m_Controller = New AppController(IsRemote)
				If Not m_Controller.StartClientSession(IsBoot) Then
					Proceed = False
					' A remote start that fails exits without a message.
					If Not IsRemote Then ExitMsg = "The " & AppTitle & " client could not be started."
				End If

			End If

		Catch ex As Exception
			Proceed = False
			Trace.WriteLine(ex.ToString)
			ExitMsg = "The " & AppTitle & " client could not be initialized." & vbCrLf & vbCrLf & ex.Message
		Finally
			' Every failed step ends here with a shutdown; at boot, no message box is shown.
			If Not Proceed AndAlso My.Application IsNot Nothing Then
				If ExitMsg.Length > 0 And Not IsBoot Then MsgBox(ExitMsg, MsgBoxStyle.Critical, AppTitle)
				My.Application.Shutdown()
			End If
		End Try
	End Sub

	Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
		Try
			ReleaseApplication()
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Exit follows and calls ReleaseApplication again. This is harmless because each field is set
	''' to Nothing once released.
	''' </summary>
	Private Sub Application_SessionEnding(sender As Object, e As SessionEndingCancelEventArgs) Handles Me.SessionEnding
		Try
			' Only called for desktop applications
			ReleaseApplication()
			Application.Current.Shutdown()
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' The controller is disposed while the listener is still attached, so its traces reach the
	''' log. The listener is disposed before the stream it writes to.
	''' </summary>
	Private Sub ReleaseApplication()
		Try
			' Release everything in the client
			If m_Controller IsNot Nothing Then
				m_Controller.Dispose()
				m_Controller = Nothing
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try

		Try
			Trace.Listeners.Clear()

			If m_LogFileListener IsNot Nothing Then
				m_LogFileListener.Dispose()
				m_LogFileListener = Nothing
			End If
		Catch ex As Exception
		End Try

		Try
			If m_LogFileStream IsNot Nothing Then
				m_LogFileStream.Dispose()
				m_LogFileStream = Nothing
			End If
		Catch ex As Exception
		End Try
	End Sub

End Class
