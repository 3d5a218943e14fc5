Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Copies the two switches and the three integers one to one in both directions, with no range
    ''' check.
    ''' </summary>
    Public Class HeartbeatSettingsConverter
        Public Shared Function Convert(Item As Settings.HeartbeatSettings) As Contracts.HeartbeatSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' A member left out of this block would arrive at False or 0 instead of its
                ' settings value.
                Return New Contracts.HeartbeatSettings With {
                    .EnableHB = Item.EnableHB,
                    .PingFallback = Item.PingFallback,
                    .ControlPort = Item.ControlPort,
                    .SendInterval = Item.SendInterval,
                    .FailThreshold = Item.FailThreshold
                }
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.HeartbeatSettings) As Settings.HeartbeatSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' Used when settings come back from a client; EnableHB and PingFallback are taken
                ' as sent, whatever the integers hold.
                Return New Settings.HeartbeatSettings With {
                    .EnableHB = Item.EnableHB,
                    .PingFallback = Item.PingFallback,
                    .ControlPort = Item.ControlPort,
                    .SendInterval = Item.SendInterval,
                    .FailThreshold = Item.FailThreshold
                }
            End If
        End Function
    End Class
End Namespace
