' Converts the whole server configuration between the settings and contracts models, in both
' directions. Each of its ten sections is handed to that section's own converter. Beyond the
' Nothing check this class adds no logic. A change to a section's shape belongs in that section's
' converter, and a new section needs a line in both functions.
Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class ServerSettingsConverter
        Public Shared Function Convert(Item As Settings.ServerSettings) As Contracts.ServerSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' Each section is converted on its own. RelaySettingsConverter and
                ' SecureSettingsConverter both return Nothing for a Nothing section. A missing
                ' relay or secure section therefore stays missing and is not filled with defaults.
                Return New Contracts.ServerSettings With {
                    .Ctrl = ControlSettingsConverter.Convert(Item.Ctrl),
                    .Heartbeat = HeartbeatSettingsConverter.Convert(Item.Heartbeat),
                    .Mail = MailSettingsConverter.Convert(Item.Mail),
                    .Relay = RelaySettingsConverter.Convert(Item.Relay),
                    .Syslog = SyslogSettingsConverter.Convert(Item.Syslog),
                    .Secure = SecureSettingsConverter.Convert(Item.Secure),
                    .Network = NetworkSettingsConverter.Convert(Item.Network),
                    .VAlert = VAlertSettingsConverter.Convert(Item.VAlert),
                    .MQTT = MQTTSettingsConverter.Convert(Item.MQTT),
                    .FirePanel = FirePanelSettingsConverter.Convert(Item.FirePanel)
                    }
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.ServerSettings) As Settings.ServerSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' This list must name the same sections as the other direction. A section left out
                ' of either one silently drops that part of the configuration on a round trip.
                Return New Settings.ServerSettings With {
                    .Ctrl = ControlSettingsConverter.Convert(Item.Ctrl),
                    .Heartbeat = HeartbeatSettingsConverter.Convert(Item.Heartbeat),
                    .Mail = MailSettingsConverter.Convert(Item.Mail),
                    .Relay = RelaySettingsConverter.Convert(Item.Relay),
                    .Syslog = SyslogSettingsConverter.Convert(Item.Syslog),
                    .Secure = SecureSettingsConverter.Convert(Item.Secure),
                    .Network = NetworkSettingsConverter.Convert(Item.Network),
                    .VAlert = VAlertSettingsConverter.Convert(Item.VAlert),
                    .MQTT = MQTTSettingsConverter.Convert(Item.MQTT),
                    .FirePanel = FirePanelSettingsConverter.Convert(Item.FirePanel)
                    }
            End If
        End Function
    End Class
End Namespace
