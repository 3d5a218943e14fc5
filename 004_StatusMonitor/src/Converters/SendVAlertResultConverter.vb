' Converts the outcome of a VAlert send between the DataItems and contracts models, in both
' directions. MessageID, ErrorMsg, SendResult and IsTestMessage are assigned one to one. A Nothing
' input returns Nothing.
Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class SendVAlertResultConverter
        Public Shared Function Convert(Item As Data.SendVAlertResult) As Contracts.SendVAlertResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Contracts.SendVAlertResult With {.MessageID = Item.MessageID, .ErrorMsg = Item.ErrorMsg, .SendResult = Item.SendResult, .IsTestMessage = Item.IsTestMessage}
            End If
        End Function
        ''' <summary>
        ''' This mirrors the other direction field for field, so a round trip keeps all four values.
        ''' </summary>
        Public Shared Function Convert(Item As Contracts.SendVAlertResult) As Data.SendVAlertResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Data.SendVAlertResult With {.MessageID = Item.MessageID, .ErrorMsg = Item.ErrorMsg, .SendResult = Item.SendResult, .IsTestMessage = Item.IsTestMessage}
            End If
        End Function
    End Class
End Namespace
