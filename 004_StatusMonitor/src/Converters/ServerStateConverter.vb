' Converts the server status snapshot between the DataItems and contracts models, in both
' directions. The state and pause values, the per-state item counts, the fire test count, the file
' result, the UDP, heartbeat, relay and remote listener values are all assigned straight across.
' NetInfo is the only nested part and goes through NetInterfaceConverter. A Nothing snapshot
' converts to Nothing.
Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class ServerStateConverter
        Public Shared Function Convert(Item As Data.ServerState) As Contracts.ServerState
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' The counts are copied as separate values, not recomputed. TotalItems is never
                ' checked against the sum of the Unknown, Normal, Warning, Failure, Disabled and
                ' Alarm counts. For example, a TotalItems of 10 with counts adding up to 9 passes
                ' through unchanged.
                Return New Contracts.ServerState With {
                    .MainState = Item.MainState,
                    .Paused = Item.Paused,
                    .TotalItems = Item.TotalItems,
                    .UnknownCount = Item.UnknownCount,
                    .NormalCount = Item.NormalCount,
                    .WarningCount = Item.WarningCount,
                    .FailureCount = Item.FailureCount,
                    .DisabledCount = Item.DisabledCount,
                    .AlarmCount = Item.AlarmCount,
                    .NumFireTests = Item.NumFireTests,
                    .FileResult = Item.FileResult,
                    .UDPPort = Item.UDPPort,
                    .UDPState = Item.UDPState,
                    .HBPort = Item.HBPort,
                    .HBState = Item.HBState,
                    .RelayState = Item.RelayState,
                    .RelayManual = Item.RelayManual,
                    .RelayMustReset = Item.RelayMustReset,
                    .RemoteState = Item.RemoteState,
                    .RemotePort = Item.RemotePort,
                    .RemoteConnects = Item.RemoteConnects,
                    .NetInfo = NetInterfaceConverter.Convert(Item.NetInfo)
                }
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.ServerState) As Data.ServerState
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' This direction assigns the same fields in the same order as the other. A field
                ' added to only one initializer would be quietly lost when a snapshot is converted
                ' and converted back.
                Return New Data.ServerState With {
                    .MainState = Item.MainState,
                    .Paused = Item.Paused,
                    .TotalItems = Item.TotalItems,
                    .UnknownCount = Item.UnknownCount,
                    .NormalCount = Item.NormalCount,
                    .WarningCount = Item.WarningCount,
                    .FailureCount = Item.FailureCount,
                    .DisabledCount = Item.DisabledCount,
                    .AlarmCount = Item.AlarmCount,
                    .NumFireTests = Item.NumFireTests,
                    .FileResult = Item.FileResult,
                    .UDPPort = Item.UDPPort,
                    .UDPState = Item.UDPState,
                    .HBPort = Item.HBPort,
                    .HBState = Item.HBState,
                    .RelayState = Item.RelayState,
                    .RelayManual = Item.RelayManual,
                    .RelayMustReset = Item.RelayMustReset,
                    .RemoteState = Item.RemoteState,
                    .RemotePort = Item.RemotePort,
                    .RemoteConnects = Item.RemoteConnects,
                    .NetInfo = NetInterfaceConverter.Convert(Item.NetInfo)
                }
            End If
        End Function
    End Class
End Namespace
