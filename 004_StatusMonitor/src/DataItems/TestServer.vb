Option Explicit On
Option Strict On

Namespace DataItems
'/// <summary>Wrapper to allow servers to contain test item array information</summary>
Public Class TestServer
    Inherits TestBase

#Region "Methods Added for TestServer"

	'/// <summary>Date and time of most recent test for this server</summary>
	Private _LastChecked As DateTime
	Public Property LastChecked() As DateTime
		Get
			Return _LastChecked
		End Get
		Set(ByVal value As DateTime)
			_LastChecked = value
		End Set
	End Property

	'/// <summary>Flag indicating manual request from client program for most recent check</summary>
	Private _LastWasManual As Boolean = False
	Public Property LastWasManual() As Boolean
		Get
			Return _LastWasManual
		End Get
		Set(ByVal value As Boolean)
			_LastWasManual = value
		End Set
	End Property

	'/// <summary>Counter used to track the number of failed test attempts</summary>
	Private _FailCount As Integer = 0
	Public Property FailCount() As Integer
		Get
			Return _FailCount
		End Get
		Set(ByVal value As Integer)
			_FailCount = value
		End Set
	End Property

	'/// <summary>Flag indicating that mail alert has been sent for this server [Reset on next pass]</summary>
	Private _FailNotified As Boolean = False
	Public Property FailNotified() As Boolean
		Get
			Return _FailNotified
		End Get
		Set(ByVal value As Boolean)
			_FailNotified = value
		End Set
	End Property

	'/// <summary>Flag indicating that mail alert has EVER been sent for this server</summary>
	Private _EverNotified As Boolean = False
	Public Property EverNotified() As Boolean
		Get
			Return _EverNotified
		End Get
		Set(ByVal value As Boolean)
			_EverNotified = value
		End Set
	End Property

	'/// <summary>Copies the member properties from the specified item to this object</summary>
	Public Overloads Function CopyProperties(ByVal SrcItem As TestServer, ByVal CopyRuntime As Boolean) As Boolean
		Dim Result As Boolean = True
		Try
			If SrcItem Is Nothing Then
				Result = False
			Else
				'Copy passed property values and end
				If Not MyBase.CopyProperties(SrcItem, CopyRuntime) Then Result = False
				If CopyRuntime Then
					LastChecked = SrcItem.LastChecked
					LastWasManual = SrcItem.LastWasManual
					FailCount = SrcItem.FailCount
					FailNotified = SrcItem.FailNotified
					EverNotified = SrcItem.EverNotified
				End If
			End If

		Catch e As Exception
			'Trace the error
			Result = False
			System.Diagnostics.Trace.WriteLine(e.ToString)
		End Try
		Return Result
	End Function

	'/// <summary>Initializes properties related to overall test results, notification and timing</summary>
	Public Overrides Sub InitRuntime(ByVal IsNewItem As Boolean)
		' LastChecked is reset to DateTime.MinValue, meaning the server has not been checked yet.
		' EverNotified is reset only for new items, so re-initialising an existing server keeps
		' that history.
		Try
			'Init base class properties
			MyBase.InitRuntime(IsNewItem)

			'Clear local test values 
			LastChecked = DateTime.MinValue
			LastWasManual = False
			FailCount = 0
			FailNotified = False

			'Clear vars used for new items
			If IsNewItem Then
				EverNotified = False
			End If

        Catch e As Exception
            'Trace this error
            System.Diagnostics.Trace.WriteLine(e.ToString)

        End Try
    End Sub

	'/// <summary>Returns flag indicating whether a copy of this result needs to be sent to the client</summary>
    '/// <remarks>Meant to handle cases where an immediate update is required, e.g. loss of heartbeat or Fire Panel alert</remarks>
	Public Function NeedsBaseTestResult(ByVal BaseResult As BaseTestResult) As Boolean
		' Only heartbeat and fire panel results can force an immediate update. A Nothing
		' BaseResult throws inside the Try, is traced, and the method returns False.
		Try
			'Check for immediate notify tests...
            Dim IsHBTest As Boolean = False
            Dim IsFirePanelTest As Boolean = False
			Select Case BaseResult.TestMethod
				Case Enums.TestMethods.HeartBeat : IsHBTest = Me.IsHeartbeatTest
                ' A fire panel result takes the heartbeat path only when this server itself runs
                ' the fire panel test.
                Case Enums.TestMethods.FirePanel : IsFirePanelTest = Me.IsFirePanelTest : IsHBTest = IsFirePanelTest
			End Select

			'Check for a test result change of note...
            If IsHBTest Then
                'Check for change in result
                If BaseResult.Result <> Me.Result Then
                    Return True
                ElseIf Me.FailNotified = False Then
                    'Check for unsent fail notification (from restart)
                    If BaseResult.Result = Enums.TestResults.Unilink_Fail Then
                        Return True
                    ElseIf (IsFirePanelTest) AndAlso (IsFirePanelResult(BaseResult.Result) = True) Then
                        Return True
                    End If
                End If

                'Check for fire panel device status update
                If IsFirePanelTest Then
                    ' Fire panel device status can change while the result code stays the same, so
                    ' the parameters are compared separately.
                    If Not Me.FirePanelParamsMatch(BaseResult.FirePanelParams) Then
                        Return True
                    End If
                End If
            End If

		Catch e As Exception
			'Trace the error
			System.Diagnostics.Trace.WriteLine(e.ToString)
		End Try

		'If here, then NO base test update is needed...
		Return False
	End Function

	'Returns flag indicating that this heartbeat test result MUST be sent on it's own
	''<remarks>Meant to handle cases where remote results need to be single-instance transmissions (Fire Panel)</remarks>
	Public Function NotifyMustSendAlone() As Boolean
        ' Fire panel results must be sent alone; every other method may be batched.
        If Me.TestMethod = Enums.TestMethods.FirePanel Then
            Return True
        Else
            Return False
        End If
    End Function

    '/// <summary>Returns flag indcating whether notification is required</summary>
	Public Function NotifyRequired() As Boolean
		' A disabled server never needs notification. For an enabled server, a HeartbeatFail
		' result requires it even when Status reports success.
		Dim NeedsNotify As Boolean = False
		Try
			'If server is disabled, then return False
			If Not Disabled Then

				'Make sure status is valid
				Select Case Status
					Case Enums.TestStates.MailFail 'Testing is enabled and test result has failed
						NeedsNotify = True
					Case Enums.TestStates.HWUnavail	'Test result failed, but hardware is present
						NeedsNotify = True
					Case Enums.TestStates.DisabledAlert	'Test result says that hardware is unavailable, but still enabled
						NeedsNotify = True
				End Select

				'Maybe status will say SUCCESS, but result will still require notification
				If Me.Result = Enums.TestResults.HeartbeatFail Then NeedsNotify = True

			End If
			Return NeedsNotify

		Catch e As Exception
			'Trace the error and exit
			System.Diagnostics.Trace.WriteLine(e.ToString)
			Return NeedsNotify
		End Try

	End Function

	'/// <summary>Sets last notification time to specified timestamp</summary>
	Public Sub SetLastNotified(ByVal TimeStamp As DateTime)
		'Store time stamp value
        NotifyStamp = String.Format("{0:MM\/dd\/yyyy HH\:mm\:ss}", TimeStamp)
    End Sub

	'/// <summary>Returns flag indicating that this server can retry before the standard delay [IP/Comport failure]</summary>
	Public Function SkipStandardDelay() As Boolean
		'Return value based on current result
		Select Case Result
			' Both cases allow an early retry: a server that has never been tested, or one whose
			' socket could not open while the hardware is up.
			Case Enums.TestResults.NoTestsRun	'Server has never run a Ping or Heartbeat test
				Return True
			Case Enums.TestResults.CantOpenSocket	'Hardware is present and up; Client process may be restarting
				Return True
			Case Else : Return False
		End Select
	End Function

	'/// <summary>Returns flag indicating ping fallback for heartbeat test is allowed for the specified server</summary>
	Public Function UseStandardTest(ByVal EnableHB As Boolean, ByVal PingFallback As Boolean) As Boolean
		' Returns True when the standard test should be used. Heartbeat servers use it only when
		' heartbeat is disabled and ping fallback is on. Fire panel servers never use it. Any
		' other method keeps True when the test is allowed.
		Dim Result As Boolean = True
		Try
			'If server is disabled, then return False
			If Not TestAllowed() Then
				Result = False
			Else
				'Handle test allowed case
                Select Case TestMethod
                    Case Enums.TestMethods.HeartBeat 'Server uses heartbeat test
                        If EnableHB = True Then
                            Result = False 'Heartbeat enabled, so use custom test
                        Else
                            Result = PingFallback 'Heartbeat disabled, so fallback option determines test
                        End If
                    Case Enums.TestMethods.FirePanel  'Server uses fire panel composite test
                        Result = False	'Fire panel test is always enabled

                End Select
			End If

		Catch e As Exception
			System.Diagnostics.Trace.WriteLine(e.ToString)
		End Try

		'Return result value
		Return Result
	End Function

#End Region

End Class
End Namespace
