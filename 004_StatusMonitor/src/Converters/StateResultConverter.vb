' Converts a reply to a state query between the DataItems and contracts models, in both
' directions. Result and RequestID are assigned directly, and the enclosed server snapshot goes to
' ServerStateConverter. A Nothing reply converts to Nothing.
Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class StateResultConverter
        Public Shared Function Convert(Item As Data.StateResult) As Contracts.StateResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' A reply whose State is Nothing keeps a Nothing State, because
                ' ServerStateConverter returns Nothing for it.
                Return New Contracts.StateResult With {.Result = Item.Result, .RequestID = Item.RequestID, .State = ServerStateConverter.Convert(Item.State)}
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.StateResult) As Data.StateResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Data.StateResult With {.Result = Item.Result, .RequestID = Item.RequestID, .State = ServerStateConverter.Convert(Item.State)}
            End If
        End Function
    End Class
End Namespace
