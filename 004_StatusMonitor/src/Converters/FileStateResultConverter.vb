Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Nothing gives Nothing in both directions.
    ''' </summary>
    Public Class FileStateResultConverter
        Public Shared Function Convert(Item As Data.FileStateResult) As Contracts.FileStateResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' State is converted by ServerStateConverter, and FileResult goes over as the
                ' integer value of Enums.ReadResults. Result, RequestID and ItemsAdded are copied
                ' as they are.
                Return New Contracts.FileStateResult With {
                    .Result = Item.Result,
                    .RequestID = Item.RequestID,
                    .State = ServerStateConverter.Convert(Item.State),
                    .ItemsAdded = Item.ItemsAdded,
                    .FileResult = CType(Item.FileResult, Integer)
                }
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.FileStateResult) As Data.FileStateResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' FileResult is cast back to Enums.ReadResults with CType, so a number this side
                ' does not define still converts, to an unnamed value.
                Return New Data.FileStateResult With {
                    .Result = Item.Result,
                    .RequestID = Item.RequestID,
                    .State = ServerStateConverter.Convert(Item.State),
                    .ItemsAdded = Item.ItemsAdded,
                    .FileResult = CType(Item.FileResult, Enums.ReadResults)
                }
            End If
        End Function
    End Class
End Namespace
