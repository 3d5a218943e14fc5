Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class CountStateResultConverter
        Public Shared Function Convert(Item As Data.CountStateResult) As Contracts.CountStateResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' State is converted by ServerStateConverter, while Result, RequestID and Count
                ' are copied unchanged.
                Return New Contracts.CountStateResult With {.Result = Item.Result, .RequestID = Item.RequestID, .State = ServerStateConverter.Convert(Item.State), .Count = Item.Count}
            End If
        End Function
        ''' <summary>
        ''' This is the reverse of the method above and is used on results read from the service;
        ''' each member maps to the member of the same name.
        ''' </summary>
        Public Shared Function Convert(Item As Contracts.CountStateResult) As Data.CountStateResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Data.CountStateResult With {.Result = Item.Result, .RequestID = Item.RequestID, .State = ServerStateConverter.Convert(Item.State), .Count = Item.Count}
            End If
        End Function
    End Class
End Namespace
