#Region "Imports"

Imports System.Threading
Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Globals
Imports StatusMonitor.Settings
Imports StatusMonitor.Trackers

#End Region

Partial Public Class ServerStateManager
	Implements IDisposable

	'Fields

	'Sub lists - should not have any overlap

	'Events

#Region "Public Methods"

	''' <summary>
	''' Files are written before memory changes: the backup, then the working file from a copy, and
	''' only then the item is dropped from m_Items and the sublists. If any write fails, the
	''' in-memory lists stay as they were and Result.Result stays False. Nothing runs while the
	''' server is in a file error state.
	''' </summary>
	Public Function RemoveTestItem(ItemID As String) As TestStateResult(Of TestServer)

		Dim testresult As TestStates
		Dim args As StateResult
		Dim Result As New TestStateResult(Of TestServer)
		Dim deadItems As Dictionary(Of String, TestServer) = Nothing

		Try
			If (String.IsNullOrWhiteSpace(ItemID) = False) Then
				SyncLock m_Lock
					If (m_ServerState.IsFileErrorState = False) Then
						Try
							If (m_Items.ContainsKey(ItemID) = True) Then
								'-----
								'Hold onto the current state so we can set the initial result only if the
								'attempt fails. On success the new result will come from PerformStateChange.
								'-----
								testresult = m_Items(ItemID).Status
								Result.Item = m_Items(CStr(ItemID.Clone()))
								' With a single item left, a new session is started instead of
								' saving an empty item file, so the caller gets back an empty
								' list.
								If (m_Items.Count = 1) Then
									'-----
									'Start a new list if last item is deleted, we will return a
									'list with no items.
									'-----
									args = PerformNewSession(True)
									Result.Result = args.Result
								ElseIf (CloneItems(deadItems) = True) Then
									If (deadItems.Remove(ItemID) = True) Then
										'-----
										'Write out the new test item collection
										'-----
										If (CreateBackupConfigFile(BackupTypes.Edit) = True) Then
											If (SaveItemsToWorkingFile(deadItems) = True) Then
												'-----
												'Now we remove the dead item from the public list
												'-----
												If (m_Items.Remove(ItemID) = True) Then
													'-----
													'A good idea to remove the dead item state tracker, we
													'will create a new one if the item is restored
													'-----
													m_StateTracker.RemoveTestItem(ItemID)
													'-----
													'We already have the info we need for the item that is
													'being removed, remove it from the dictionaries
													'-----
													m_WorkList.Remove(ItemID)
													' A new list ID is made only when the item really
													' was in that sublist, so clients holding the old ID
													' know to reload.
													If (m_HBItems.Remove(ItemID) = True) Then SetNewHeartbeatID()
													If (m_FireItems.Remove(ItemID) = True) Then SetNewFirePanelID()
													'-----
													'Adjust any fire test items and reset the fire test
													'-----
													AdjustFireTest(ItemID, False)
													'-----
													'Update the state object
													'-----
													m_ServerState.FileResult = ReadResults.Success
													m_ServerState.TotalItems = m_Items.Count
													' Moves one count from the item's last status to
													' Removed, so the per-state totals still add up
													' after TotalItems drops.
													m_ServerState.ChangeStateCount(testresult, TestStates.Removed)
													SetMainState()
													'-----
													'Build a state hash for the change
													'-----
													m_StateTracker.BuildStateHash(m_ServerState)
													Result.Result = True
												End If
											End If
										End If
									End If
								End If
							Else
								' An unknown ID counts as already removed, as when two clients
								' delete the same item. If that leaves no items at all, a new
								' session is started.
								If (m_Items.Count > 0) Then
									Result.Result = True
								Else
									args = PerformNewSession(True)
									Result.Result = args.Result
								End If
							End If
						Catch ex As Exception
							Trace.WriteLine(ex.ToString)
						Finally
							' Runs on the exception path too, so the caller always gets the
							' current state unless the file error check stopped the call.
							Result.State = m_ServerState.Clone
						End Try
					End If
				End SyncLock
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	Public Function RunTestNow(ItemID As String) As TestStateResult(Of TestServer)

		Dim item As TestServer
		Dim newResult As TestStates
		Dim oldResult As TestStates
		Dim args As TestResultSingleArgs
		Dim Result As New TestStateResult(Of TestServer)

		Try
			If (String.IsNullOrWhiteSpace(ItemID) = False) Then
				SyncLock m_Lock
					If (m_Items.ContainsKey(ItemID) = True) Then
						item = m_Items(ItemID)
						'-----
						'Establish an original state
						'-----
						oldResult = item.Status
						' Clearing the notify and monitor fields makes the item show Unknown, or
						' Disabled, until the new test reports back. The tracker is updated in
						' Finally so it matches even if the reset throws partway.
						Try
							item.NotifyStamp = ""
							item.FailNotified = False
							item.MonitorParams = Nothing
							item.ExtSuperParams = Nothing
							item.FirePanelParams = Nothing
							If (item.Disabled = True) Then
								item.Result = TestResults.Disabled
							Else
								item.Result = TestResults.Unknown
							End If
						Catch ex As Exception
							Trace.WriteLine(ex.ToString)
						Finally
							m_StateTracker.UpdateTestItemState(item)
						End Try
						' The result and the event carry a copy, so no handler or caller holds the
						' live item from m_Items.
						item = CType(item.Clone, TestServer)
						newResult = item.Status
						'-----
						'If state changed, update server state data and fire state changed event
						'-----
						If (oldResult <> newResult) Then
							m_ServerState.ChangeStateCount(oldResult, newResult)
							SetMainState()
							m_StateTracker.BuildStateHash(m_ServerState)
							args = New TestResultSingleArgs
							args.RequestID = ""
							args.Item = item
							args.State = m_ServerState.Clone
							args.OldState = oldResult
							args.LiveTestResult = False
							args.NotifyFailure = False
							RaiseEvent TestResultSingleChanged(Me, args)
						End If
						Result.Result = True
						Result.Item = item
						Result.State = m_ServerState.Clone
						'-----
						'Need to adjust heartbeat item?
						'-----
						If (AdjustHBItem(item) = False) Then
							'-----
							'No heartbeat adjust so fire changed event if item is an heartbeat item
							'-----
							If (item.IsHeartbeatTest = True) Then
								RaiseEvent HeartbeatItemsChanged(Me, New ItemsChangedEventArgs(m_HeartbeatID))
							End If
						End If
						'-----
						'Need to adjust fire panel item?
						'-----
						If (AdjustFirePanelItem(item) = False) Then
							'-----
							'No fire panel adjust so fire changed event if item is an fire panel item
							'-----
							If (item.IsFirePanelTest = True) Then
								RaiseEvent FirePanelItemsChanged(Me, New ItemsChangedEventArgs(m_FirePanelID))
							End If
						End If
						'-----
						'We need to move item higher in the sort order
						'-----
						PromoteInWorkList(item)
						'-----
						'Fire event to request an immediate test of the item
						'-----
						RaiseEvent TestItemNowRequested(Me, New TestItemEventArgs(item.ItemID))
					End If
				End SyncLock
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	Public Function SetHeartbeatEnabled(Enabled As Boolean) As Boolean

		Dim FileName As String
		Dim Result As Boolean = False
		Dim NewSettings As ServerSettings = Nothing
		Dim SettingsArgs As HeartbeatSettings = Nothing

		Try
			SyncLock m_Lock
				' The change is written from a copy. m_Settings is updated only after the file
				' write succeeds, so a failed write leaves memory and file the same.
				NewSettings = m_Settings.Clone
				'-----
				'Is this a change?
				'-----
				If (NewSettings.Heartbeat.EnableHB = Enabled) Then
					Result = True
				Else
					'-----
					'Changing value, save the setting
					'-----
					NewSettings.Heartbeat.EnableHB = Enabled
					With New FileManager
						FileName = FileManager.GetFileName(FileManager.DataFiles.Settings)
						FileName = IO.Path.Combine(DataPath, FileName)
						If (.WriteSettingsFile(FileName,
							m_ServerParams,
							CryptoPhrase,
							NewSettings) = True) Then

							m_Settings.Heartbeat.EnableHB = Enabled
							SettingsArgs = m_Settings.Heartbeat.Clone
							ValidateLists()
							Result = True
						End If
					End With
				End If
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		Finally
			' Raised in Finally, outside m_Lock, and only when the setting changed. A call that
			' changes nothing returns True with no event.
			If ((Result = True) AndAlso (SettingsArgs IsNot Nothing)) Then
				RaiseEvent HeartbeatSettingsChanged(Me, SettingsArgs)
			End If
		End Try
		Return Result

	End Function

	Public Function SetHeartbeatState(args As PortStateEventArgs) As StateResult

		Dim StateChg As Boolean
		Dim item As ServerState
		Dim Result As New StateResult

		Try
			SyncLock m_Lock
				' Port and state changes share one hash and one event. If args is Nothing, the
				' exception is caught and Result.Result stays False.
				If (m_ServerState.HBPort <> args.Port) Then
					StateChg = True
					m_ServerState.HBPort = args.Port
				End If
				If (m_ServerState.HBState <> args.State) Then
					StateChg = True
					m_ServerState.HBState = args.State
				End If
				If (StateChg = True) Then
					'-----
					'Build a state hash for the change
					'-----
					m_StateTracker.BuildStateHash(m_ServerState)
				End If
				item = m_ServerState.Clone()
				Result.Result = True
				Result.State = item
				If (StateChg = True) Then
					RaiseEvent ServerStateRefreshed(Me, item)
				End If
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	Public Function SetItemDisabled(ItemID As String, Disabled As Boolean) As TestStateResult(Of TestServer)

		Dim item As TestServer
		Dim Result As New TestStateResult(Of TestServer)

		Try
			If (String.IsNullOrWhiteSpace(ItemID) = False) Then
				SyncLock m_Lock
					If (m_ServerState.IsFileErrorState = False) Then
						If (m_Items.ContainsKey(ItemID) = True) Then
							' Works on a copy and clears its runtime state with
							' InitRuntime(False), so EditTestItem gets the whole change at once.
							' An unknown ID returns Result False with no State.
							item = CType(m_Items(ItemID).Clone, TestServer)
							If (item.Disabled = Disabled) Then
								'-----
								'Value not changing, this is not an error for a web client
								'and can happen when previous web client set state has not
								'been received by the calling web client...and both push the
								'change (or double-click). So we'll pass back a value but no
								'error and no state change.
								'-----
								Result.Result = True
								Result.Item = item
								Result.State = m_ServerState.Clone
							Else
								'-----
								'Change of state, update item and state files
								'-----
								item.InitRuntime(False)
								item.Disabled = Disabled
								Result = EditTestItem(item)
							End If
						End If
					End If
				End SyncLock
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	Public Function SetNetInterface(InterfaceID As String) As StateResult

		Dim Pass As Boolean
		Dim args As StateResult
		Dim FileName As String
		Dim NewSettings As ServerSettings = Nothing

		args = New StateResult
		Try
			SyncLock m_Lock
				'-----
				'NOTE: InterfaceID strings are case-sensitive...
				'-----
				NewSettings = m_Settings.Clone
				If (StrComp(NewSettings.Network.InterfaceID, InterfaceID, CompareMethod.Binary) = 0) Then
					args.Result = True
				Else
					'-----
					'Does the new interface ID checkout?
					'-----
					If (String.IsNullOrWhiteSpace(InterfaceID) = True) Then
						Pass = True
					ElseIf (NetworkInfo.IsValidInterface(InterfaceID) = True) Then
						Pass = True
					End If
					If (Pass = True) Then
						NewSettings.Network.InterfaceID = InterfaceID
						With New FileManager
							FileName = FileManager.GetFileName(FileManager.DataFiles.Settings)
							FileName = IO.Path.Combine(DataPath, FileName)
							If (.WriteSettingsFile(FileName,
								m_ServerParams,
								CryptoPhrase,
								NewSettings) = True) Then
								m_Settings.Network.InterfaceID = InterfaceID
								RefreshNetworkInfo(False, True)
								args.Result = True
							End If
						End With
					End If
				End If
				' State is returned only on success.
				If (args.Result = True) Then
					args.State = m_ServerState.Clone
				End If
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return args

	End Function

	Public Function SetPausedState(PausedVal As Boolean) As StateResult

		Dim args As New StateResult

		Try
			SyncLock m_Lock
				If (m_ServerState.Paused <> PausedVal) Then
					'-----
					'Change state
					'-----
					m_ServerState.Paused = PausedVal
					RefreshRelayState()
					'-----
					'Build a state hash for the change
					'-----
					m_StateTracker.BuildStateHash(m_ServerState)
					' Reset makes threads waiting on m_ProcessSignal block until it is Set again.
					' Set releases every waiter at once.
					If (PausedVal = True) Then
						m_ProcessSignal.Reset()
						RaiseLog(Me, New LogEventArgs(LogLevels.Information, LogStyles.Environ, "Monitor paused"))
					Else
						m_ProcessSignal.Set()
						RaiseLog(Me, New LogEventArgs(LogLevels.Verbose, LogStyles.Environ, "Monitor resumed"))
					End If
					RaiseEvent PausedStateChanged(Me, New PausedEventArgs(PausedVal))
				End If
				args.Result = True
				args.State = m_ServerState.Clone
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return args

	End Function

	Public Function SetRemotePortDefault(Port As Integer) As Boolean

		Dim Result As Boolean

		Try
			' Zero and negative ports are refused with False. The value is kept only in
			' m_Settings: it is not written to file here and raises no event.
			If (Port > 0) Then
				SyncLock m_Lock
					If (m_Settings IsNot Nothing) Then
						If (m_Settings.Secure IsNot Nothing) Then
							m_Settings.Secure.RemotePortDefault = Port
							Result = True
						End If
					End If
				End SyncLock
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	Public Function SetRemoteConnects(RemoteConnects As Integer) As Boolean

		Dim Result As Boolean
		Dim item As ServerState

		Try
			SyncLock m_Lock
				' Setting the same count returns True with no new hash and no event.
				If (m_ServerState.RemoteConnects = RemoteConnects) Then
					Result = True
				Else
					m_ServerState.RemoteConnects = RemoteConnects
					'-----
					'Build a state hash for the change
					'-----
					m_StateTracker.BuildStateHash(m_ServerState)
					item = m_ServerState.Clone()
					RaiseEvent ServerStateRefreshed(Me, item)
					Result = True
				End If
			End SyncLock

		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	Public Function SetRemoteStateArgs(RemoteState As PortStates,
												  RemotePort As Integer,
												  RemoteConnects As Integer) As StateResult

		Dim StateChg As Boolean
		Dim item As ServerState
		Dim Result As New StateResult

		Try
			SyncLock m_Lock
				' Any mix of changed fields gives one hash and one ServerStateRefreshed. The state
				' is returned even when nothing changed.
				If (m_ServerState.RemoteState <> RemoteState) Then
					StateChg = True
					m_ServerState.RemoteState = RemoteState
				End If
				If (m_ServerState.RemotePort <> RemotePort) Then
					StateChg = True
					m_ServerState.RemotePort = RemotePort
				End If
				If (m_ServerState.RemoteConnects <> RemoteConnects) Then
					StateChg = True
					m_ServerState.RemoteConnects = RemoteConnects
				End If
				If (StateChg = True) Then
					'-----
					'Build a state hash for the change
					'-----
					m_StateTracker.BuildStateHash(m_ServerState)
				End If
				item = m_ServerState.Clone()
				Result.Result = True
				Result.State = item
				If (StateChg = True) Then
					RaiseEvent ServerStateRefreshed(Me, item)
				End If
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	Public Function SetSecureSettings(SecureVals As SecureSettings, ByRef RemoteChanged As Boolean) As Boolean

		Dim Result As Boolean
		Dim FirePassed As Boolean
		Dim ChangeToken As Boolean
		Dim TestToken As String
		Dim item As AccessInfo
		Dim RemoteArgs As RemoteEventArgs
		Dim CurrSettings As SecureSettings

		Try
			Result = False
			' Cleared first, so the caller never sees a value left over from an earlier call, even
			' on failure.
			RemoteChanged = False
			If (SecureVals IsNot Nothing) Then
				SyncLock m_Lock
					FirePassed = True
					'-----
					'Get a copy and reset the remote port default. It is not
					'set by the web client - not a valid part of incomming state
					'-----
					CurrSettings = m_Settings.Secure.Clone
					' The incoming RemotePortDefault is overwritten by the stored one. That keeps
					' Equals and RemoteEquals from seeing a change the web client never made.
					SecureVals.RemotePortDefault = CurrSettings.RemotePortDefault
					'-----
					'Any password settings on?
					'-----
					If ((SecureVals.ProtectLocal = False) And
						(SecureVals.AllowRemote = False)) Then
						'-----
						'We don't turn off password protection if settings are saving...we
						'clear the password which will be regenerated on next session start
						'and will need user to be logged in to reactivate.
						'-----
						SecureVals.Password = ""
						SecureVals.UseCurrent = False
					Else
						'-----
						'Need to correct for a minimum password length and "UseCurrent" feature. This
						'"half-dead" control feature is concerned that some clients are not ignoring
						'the password text box if the setting is blank, "Use the current password."
						'On a change to password enable we clear the text since it will be requried to
						'be re-entered. The feature make some sense as it gives the user status as to
						'if a password is in affect without exposing the actual password in the UI. But
						'it proably needs to be rethought and maybe adjusted and/or removed.
						'-----
						If (SecureVals.UseCurrent = True) Then
							SecureVals.Password = CurrSettings.Password
							SecureVals.UseCurrent = CurrSettings.UseCurrent
						End If
						' With either protection on, the password must be non-empty and at least
						' Secure_MinPasswdLen long. Otherwise nothing is saved and the call
						' returns False. A Nothing password throws here, and the call also returns
						' False.
						If ((SecureVals.Password.Length = 0) Or
							 (SecureVals.Password.Length < m_ServerParams.Secure_MinPasswdLen)) Then
							FirePassed = False
						End If
					End If

					If (FirePassed = True) Then
						If (SecureVals.Equals(CurrSettings) = True) Then
							'-----
							'No change, we don't write the file nor do we
							'throw a change event.
							'-----
							Result = True
						Else
							' Only a change to the remote settings sets RemoteChanged. That
							' controls whether RemoteSettingsChanged is raised.
							If (SecureVals.RemoteEquals(CurrSettings) = False) Then
								'-----
								'Moving from relay to service only is true,
								'on save the relay will shut down.
								'-----
								ChangeToken = True
							End If
							'-----
							'We generate a new access token which, depending on the values of
							'ProtectLocal and AllowRemote, will invalidate existing access tokens.
							'-----
							TestToken = GenerateAccessToken()

							' The checks run left to right and stop at the first failure. The new
							' token must be non-blank and differ from the current one before
							' anything is saved, and m_AccessToken changes only after both the
							' save and the copy succeed.
							If ((String.IsNullOrWhiteSpace(TestToken) = False) AndAlso
								 (StrComp(m_AccessToken, TestToken, CompareMethod.Binary) <> 0) AndAlso
								 (SaveSecureSettings(SecureVals) = True) AndAlso
								 (m_Settings.Secure.CopyProperties(SecureVals) = True)) Then

								'-----
								'Success...Flag the UseCurrent false and make the token change
								'-----
								m_Settings.Secure.UseCurrent = False
								m_AccessToken = TestToken

								RemoteChanged = ChangeToken

								Result = True
								'-----
								'Fire off an access info changed event
								'-----
								item = GetAccessInfo()
								RaiseEvent AccessInfoChanged(Me, item)
								RaiseLog(Me, New LogEventArgs(LogLevels.Critical, LogStyles.Environ, "Security settings have been changed"))
							End If
						End If
					End If
				End SyncLock
				' Raised after m_Lock is released.
				If (Result = True) And (RemoteChanged = True) Then
					RemoteArgs = SecureVals.GetRemoteEventArgs
					RaiseEvent RemoteSettingsChanged(Me, RemoteArgs)
				End If
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	Public Function SetServerSettings(SettingVals As ServerSettings) As StateResult

		Dim MergeFailed As Boolean
		Dim FileName As String
		Dim Result As New StateResult
		Dim args As ServerSettings = Nothing
		Dim Changed As ServerSettings = Nothing

		Try
			If (SettingVals IsNot Nothing) Then
				SyncLock m_Lock
					args = m_Settings.Clone

					If ((MergeFailed = False) AndAlso
						 (SettingVals.Mail.CheckForMergePassword(args.Mail) = False)) Then
						MergeFailed = True
					End If
					If ((MergeFailed = False) AndAlso
						 (SettingVals.MQTT.CheckForMergePassword(args.MQTT) = False)) Then
						MergeFailed = True
					End If

					If (MergeFailed = False) Then
						SettingVals.Validate(m_ServerParams)
						'-----
						'Copy secured values to settings copy
						'-----
						SettingVals.Secure = args.Secure
						SettingVals.Network = args.Network
						'-----
						'Save to file
						'-----
						With New FileManager
							FileName = FileManager.GetFileName(FileManager.DataFiles.Settings)
							FileName = IO.Path.Combine(DataPath, FileName)
							' Changed is copied before the write. SettingVals itself becomes
							' m_Settings, so the event carries a separate copy, and any later
							' change the caller makes to SettingVals reaches the live settings.
							Changed = SettingVals.Clone
							If (.WriteSettingsFile(FileName,
								m_ServerParams,
								CryptoPhrase,
								SettingVals) = True) Then

								m_Settings = SettingVals
								'-----
								'Health check, remote settings may have changed
								'-----
								UpdateRelayStateForSettings()
								'-----
								'Validate sort order if control settings change
								'-----
								If (m_Settings.Heartbeat.CtrlEquals(args.Heartbeat) = False) Then
									ValidateLists()
								End If
								Result.Result = True
								Result.State = m_ServerState.Clone
							End If
						End With
					End If
				End SyncLock
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		Finally
			' Raised in Finally, outside m_Lock, and only after a successful save.
			If ((Result.Result = True) AndAlso
				 (Changed IsNot Nothing)) Then
				RaiseEvent ServerSettingsChanged(Me, Changed)
			End If
		End Try
		Return Result

	End Function

	Public Function SetUDPState(args As PortStateEventArgs) As StateResult

		Dim StateChg As Boolean
		Dim item As ServerState
		Dim Result As New StateResult

		Try
			SyncLock m_Lock
				' Port and state changes share one hash and one event. If args is Nothing, the
				' exception is caught and Result.Result stays False.
				If (m_ServerState.UDPPort <> args.Port) Then
					StateChg = True
					m_ServerState.UDPPort = args.Port
				End If
				If (m_ServerState.UDPState <> args.State) Then
					StateChg = True
					m_ServerState.UDPState = args.State
				End If
				If (StateChg = True) Then
					'-----
					'Build a state hash for the change
					'-----
					m_StateTracker.BuildStateHash(m_ServerState)
				End If
				item = m_ServerState.Clone()
				Result.Result = True
				Result.State = item
				If (StateChg = True) Then RaiseEvent ServerStateRefreshed(Me, item)
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

	''' <summary>
	''' Takes no lock of its own. SetHeartbeatEnabled and SetServerSettings call it while holding
	''' m_Lock.
	''' </summary>
	Public Function ValidateLists() As Boolean

		Dim Result As Boolean
		Dim args As Boolean = Nothing
		Dim which As TrackParams = Nothing


		Try
			'-----
			'Raise change events only if parameters change
			'(there is argument for doing it anyway, perhaps compare before/after to see
			'if there is a difference.
			'-----
			Result = ValidateState(True, Nothing, Nothing, args, which)
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return Result

	End Function

#End Region

End Class
