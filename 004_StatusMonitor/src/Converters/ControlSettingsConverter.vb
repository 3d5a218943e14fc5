Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Both directions copy the same five integers unchanged, and nothing is range-checked, so a 0
    ''' or negative port or timeout passes through as it is.
    ''' </summary>
    Public Class ControlSettingsConverter
        Public Shared Function Convert(Item As Settings.ControlSettings) As Contracts.ControlSettings
            ' A Nothing input gives Nothing rather than an object of zeros, so callers can tell a
            ' missing section from one set to defaults.
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Contracts.ControlSettings With {
                    .UDPPort = Item.UDPPort,
                    .TestDelay = Item.TestDelay,
                    .DeviceTimeout = Item.DeviceTimeout,
                    .DelayThreshold = Item.DelayThreshold,
                    .FailsBeforeNotify = Item.FailsBeforeNotify
                }
            End If
        End Function
        ''' <summary>
        ''' Used on settings that arrive from a client; the result is a new Settings object that
        ''' shares nothing with the contract.
        ''' </summary>
        Public Shared Function Convert(Item As Contracts.ControlSettings) As Settings.ControlSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Settings.ControlSettings With {
                    .UDPPort = Item.UDPPort,
                    .TestDelay = Item.TestDelay,
                    .DeviceTimeout = Item.DeviceTimeout,
                    .DelayThreshold = Item.DelayThreshold,
                    .FailsBeforeNotify = Item.FailsBeforeNotify
                }
            End If
        End Function
    End Class
End Namespace
