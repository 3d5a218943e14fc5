' Converts the outcome of a mail send between the DataItems and contracts models, in both
' directions. MessageID, ErrorMsg, Result and IsTestMessage are assigned one to one. A Nothing
' input returns Nothing.
Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class SendMailResultConverter
        Public Shared Function Convert(Item As Data.SendMailResult) As Contracts.SendMailResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' Here the status field is called Result on both sides. The MQTT and VAlert result
                ' converters call it SendResult.
                Return New Contracts.SendMailResult With {.MessageID = Item.MessageID, .ErrorMsg = Item.ErrorMsg, .Result = Item.Result, .IsTestMessage = Item.IsTestMessage}
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.SendMailResult) As Data.SendMailResult
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Data.SendMailResult With {.MessageID = Item.MessageID, .ErrorMsg = Item.ErrorMsg, .Result = Item.Result, .IsTestMessage = Item.IsTestMessage}
            End If
        End Function
    End Class
End Namespace
