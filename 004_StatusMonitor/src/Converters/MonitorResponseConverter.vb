Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Carries the monitor's summary counts both ways; MainState is the only enum and travels as
    ''' the integer value of Enums.TestStates.
    ''' </summary>
    Public Class MonitorResponseConverter
        Public Shared Function Convert(Item As Data.MonitorResponse) As Contracts.MonitorResponse
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' The counts are copied as they are, and nothing here checks that the Unknown,
                ' Normal, Warning, Failure, Disabled and Alarm counts add up to TotalItems.
                Return New Contracts.MonitorResponse With {
                    .MainState = CType(Item.MainState, Integer),
                    .Paused = Item.Paused,
                    .TotalItems = Item.TotalItems,
                    .UnknownCount = Item.UnknownCount,
                    .NormalCount = Item.NormalCount,
                    .WarningCount = Item.WarningCount,
                    .FailureCount = Item.FailureCount,
                    .DisabledCount = Item.DisabledCount,
                    .AlarmCount = Item.AlarmCount,
                    .NumFireTests = Item.NumFireTests,
                    .ToolVersion = Item.ToolVersion
                }
            End If
        End Function
        ''' <summary>
        ''' Used on a response read from the service; a Nothing response gives Nothing.
        ''' </summary>
        Public Shared Function Convert(Item As Contracts.MonitorResponse) As Data.MonitorResponse
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' MainState is cast back with CType, so a state number this side does not define
                ' still converts, to an unnamed value.
                Return New Data.MonitorResponse With {
                    .MainState = CType(Item.MainState, Enums.TestStates),
                    .Paused = Item.Paused,
                    .TotalItems = Item.TotalItems,
                    .UnknownCount = Item.UnknownCount,
                    .NormalCount = Item.NormalCount,
                    .WarningCount = Item.WarningCount,
                    .FailureCount = Item.FailureCount,
                    .DisabledCount = Item.DisabledCount,
                    .AlarmCount = Item.AlarmCount,
                    .NumFireTests = Item.NumFireTests,
                    .ToolVersion = Item.ToolVersion
                }
            End If
        End Function
    End Class
End Namespace
