' Converts a result record between the DataItems and contracts models, in both directions. ItemID,
' Result and NotifyStamp are assigned directly. The three nested parameter blocks each go through
' their own converter: MonitorResponseConverter, ExtSuperResponseConverter and
' FirePanelDataConverter. A Nothing record converts to Nothing.
Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class ResultParamsConverter
        Public Shared Function Convert(Item As Data.ResultParams) As Contracts.ResultParams
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' The nested blocks are not checked here before they are passed on. How a missing
                ' monitor, ExtSuper or fire panel block shows up in the result therefore depends
                ' on each of those converters.
                Return New Contracts.ResultParams With {
                    .ItemID = Item.ItemID,
                    .Result = Item.Result,
                    .NotifyStamp = Item.NotifyStamp,
                    .MonitorParams = MonitorResponseConverter.Convert(Item.MonitorParams),
                    .ExtSuperParams = ExtSuperResponseConverter.Convert(Item.ExtSuperParams),
                    .FirePanelParams = FirePanelDataConverter.Convert(Item.FirePanelParams)
                }
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.ResultParams) As Data.ResultParams
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Data.ResultParams With {
                    .ItemID = Item.ItemID,
                    .Result = Item.Result,
                    .NotifyStamp = Item.NotifyStamp,
                    .MonitorParams = MonitorResponseConverter.Convert(Item.MonitorParams),
                    .ExtSuperParams = ExtSuperResponseConverter.Convert(Item.ExtSuperParams),
                    .FirePanelParams = FirePanelDataConverter.Convert(Item.FirePanelParams)
                }
            End If
        End Function
    End Class
End Namespace
