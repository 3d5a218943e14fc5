' Holds the service's whole configuration as ten feature sections and treats them as one unit for
' copying, comparing and repairing. The constructor gives every section a fresh default instance.
' Clone builds a new object and replaces each section with that section's own Clone. Equals
' compares the sections one at a time and stops at the first difference. Validate puts a default
' instance in place of any missing section, then runs each section's own Validate, which reads
' fallback values from ServerParams. Inheriting EventArgs lets the whole set be passed as event
' data.
Imports MonitorGlobals

Namespace Settings
''' <summary>
''' The Main Settings Object governing Configuration of the DeviceMonitor Service
''' </summary>
Public Class ServerSettings
	Inherits EventArgs
	Implements ICloneable

	''' <summary>
	''' Each initializer sets Nothing, but the constructor replaces all ten. A section can only
	''' become Nothing later, through assignment or a section Clone that returns Nothing; Equals and
	''' Validate both handle that case.
	''' </summary>
	Public Property Ctrl() As ControlSettings = Nothing
	Public Property Heartbeat() As HeartbeatSettings = Nothing
	Public Property Mail() As MailSettings = Nothing
	Public Property Relay() As RelaySettings = Nothing
	Public Property Syslog() As SyslogSettings = Nothing
	Public Property Secure() As SecureSettings = Nothing
	Public Property Network() As NetworkSettings = Nothing
	Public Property VAlert() As VAlertSettings = Nothing
	Public Property MQTT() As MQTTSettings = Nothing
	Public Property FirePanel() As FirePanelSettings = Nothing

	Public Sub New()
		'Initialize all objects to valid sub collections
		Me.Ctrl = New ControlSettings
		Me.Heartbeat = New HeartbeatSettings
		Me.Mail = New MailSettings
		Me.Relay = New RelaySettings
		Me.Syslog = New SyslogSettings
		Me.Secure = New SecureSettings
		Me.Network = New NetworkSettings
		Me.VAlert = New VAlertSettings
		Me.MQTT = New MQTTSettings
		Me.FirePanel = New FirePanelSettings
	End Sub

	''' <summary>
	''' The interface member passes the call to the typed Clone, so callers using either ICloneable
	''' or ServerSettings get the same deep copy.
	''' </summary>
	Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
		Return Me.Clone()
	End Function

	''' <summary>
	''' The new object already holds constructor defaults. A section that is Nothing here therefore
	''' keeps its fresh default in the copy instead of being copied as Nothing, and such a copy will
	''' not compare Equal to the original.
	''' </summary>
	Public Function Clone() As ServerSettings
		Dim l_NewSettings As New ServerSettings
		'Apply Clone to each sub collection
		If (Me.Ctrl IsNot Nothing) Then l_NewSettings.Ctrl = Me.Ctrl.Clone
		If (Me.Heartbeat IsNot Nothing) Then l_NewSettings.Heartbeat = Me.Heartbeat.Clone
		If (Me.Mail IsNot Nothing) Then l_NewSettings.Mail = Me.Mail.Clone
		If (Me.Relay IsNot Nothing) Then l_NewSettings.Relay = Me.Relay.Clone
		If (Me.Syslog IsNot Nothing) Then l_NewSettings.Syslog = Me.Syslog.Clone
		If (Me.Secure IsNot Nothing) Then l_NewSettings.Secure = Me.Secure.Clone
		If (Me.Network IsNot Nothing) Then l_NewSettings.Network = Me.Network.Clone
		If (Me.VAlert IsNot Nothing) Then l_NewSettings.VAlert = Me.VAlert.Clone
		If (Me.MQTT IsNot Nothing) Then l_NewSettings.MQTT = Me.MQTT.Clone
		If (Me.FirePanel IsNot Nothing) Then l_NewSettings.FirePanel = Me.FirePanel.Clone
		Return l_NewSettings
	End Function

	''' <summary>
	''' Two sections match when both are Nothing or when this side's Equals accepts the other side.
	''' A Nothing on only one side counts as a difference. The result depends on how each section
	''' class defines Equals.
	''' </summary>
	Public Overrides Function Equals(obj As Object) As Boolean
		Try
			'Check equality based on the equality of each sub collection
			Dim result As Boolean = True
			Dim lSettings As ServerSettings = TryCast(obj, ServerSettings)

			If (lSettings Is Nothing) Then
				Return False
			Else
				' Every block is guarded by result, so once one section differs, no later
				' section's Equals is called.
				If (result) Then
					If (Me.Ctrl Is Nothing) Then
						If (lSettings.Ctrl IsNot Nothing) Then result = False
					Else
						If (Me.Ctrl.Equals(lSettings.Ctrl) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.Heartbeat Is Nothing) Then
						If (lSettings.Heartbeat IsNot Nothing) Then result = False
					Else
						If (Me.Heartbeat.Equals(lSettings.Heartbeat) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.Mail Is Nothing) Then
						If (lSettings.Mail IsNot Nothing) Then result = False
					Else
						If (Me.Mail.Equals(lSettings.Mail) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.Relay Is Nothing) Then
						If (lSettings.Relay IsNot Nothing) Then result = False
					Else
						If (Me.Relay.Equals(lSettings.Relay) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.Syslog Is Nothing) Then
						If (lSettings.Syslog IsNot Nothing) Then result = False
					Else
						If (Me.Syslog.Equals(lSettings.Syslog) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.Secure Is Nothing) Then
						If (lSettings.Secure IsNot Nothing) Then result = False
					Else
						If (Me.Secure.Equals(lSettings.Secure) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.Network Is Nothing) Then
						If (lSettings.Network IsNot Nothing) Then result = False
					Else
						If (Me.Network.Equals(lSettings.Network) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.VAlert Is Nothing) Then
						If (lSettings.VAlert IsNot Nothing) Then result = False
					Else
						If (Me.VAlert.Equals(lSettings.VAlert) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.MQTT Is Nothing) Then
						If (lSettings.MQTT IsNot Nothing) Then result = False
					Else
						If (Me.MQTT.Equals(lSettings.MQTT) = False) Then result = False
					End If
				End If

				If (result) Then
					If (Me.FirePanel Is Nothing) Then
						If (lSettings.FirePanel IsNot Nothing) Then result = False
					Else
						If (Me.FirePanel.Equals(lSettings.FirePanel) = False) Then result = False
					End If
				End If
			End If


			Return result
		Catch ex As Exception
			' Any exception thrown by a section's Equals is reported as "not equal" instead of
			' being passed to the caller.
			Return False
		End Try
	End Function

	''' <summary>
	''' The order only matters when something fails. If a section's Validate throws, the error is
	''' traced and the sections after it are neither created nor validated.
	''' </summary>
	Public Sub Validate(params As ServerParams)
		Try
			'Ensure that all sub collections exist before attempting validation
			If (Me.Ctrl Is Nothing) Then Me.Ctrl = New ControlSettings
			Me.Ctrl.Validate(params)

			If (Me.Heartbeat Is Nothing) Then Me.Heartbeat = New HeartbeatSettings
			Me.Heartbeat.Validate(params)

			If (Me.Mail Is Nothing) Then Me.Mail = New MailSettings
			Me.Mail.Validate(params)

			If (Me.Relay Is Nothing) Then Me.Relay = New RelaySettings
			Me.Relay.Validate(params)

			If (Me.Syslog Is Nothing) Then Me.Syslog = New SyslogSettings
			Me.Syslog.Validate(params)

			If (Me.Secure Is Nothing) Then Me.Secure = New SecureSettings
			' Secure and Network validate without ServerParams. Every other section takes params
			' for its fallback values.
			Me.Secure.Validate()

			If (Me.Network Is Nothing) Then Me.Network = New NetworkSettings
			Me.Network.Validate()

			If (Me.VAlert Is Nothing) Then Me.VAlert = New VAlertSettings
			Me.VAlert.Validate(params)

			If (Me.MQTT Is Nothing) Then Me.MQTT = New MQTTSettings
			Me.MQTT.Validate(params)

			If (Me.FirePanel Is Nothing) Then Me.FirePanel = New FirePanelSettings
			Me.FirePanel.Validate(params)
		Catch ex As Exception
			' Validation failures are only written to Trace, so the caller receives no signal that
			' validation stopped partway.
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub
End Class
End Namespace
