' Converts the outcome of an MQTT send between the DataItems and contracts models, in both
' directions. MessageID, ErrorMsg, SendResult and IsTestMessage are assigned one to one. A Nothing
' input returns Nothing.
Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class SendMQTTResultConverter
        Public Shared Function Convert(Item As Data.SendMQTTResult) As Contracts.SendMQTTResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' IsTestMessage is carried along, so the other side can still tell a test send
                ' from a real one.
                Return New Contracts.SendMQTTResult With {.MessageID = Item.MessageID, .ErrorMsg = Item.ErrorMsg, .SendResult = Item.SendResult, .IsTestMessage = Item.IsTestMessage}
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.SendMQTTResult) As Data.SendMQTTResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Data.SendMQTTResult With {.MessageID = Item.MessageID, .ErrorMsg = Item.ErrorMsg, .SendResult = Item.SendResult, .IsTestMessage = Item.IsTestMessage}
            End If
        End Function
    End Class
End Namespace
