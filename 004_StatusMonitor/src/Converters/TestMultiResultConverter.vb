' Converts a batch result between its DataItems and Contracts forms, with the same shape in both
' directions. The result, request ID and server state are copied, with the state going through
' ServerStateConverter. Each ResultParams entry is then converted and appended in source order. A
' Nothing input gives Nothing.
Option Explicit On
Option Infer On
Option Strict On


Namespace Converters
    Public Class TestMultiResultConverter

        Public Shared Function Convert(ByVal Item As DataItems.TestMultiResult) As Contracts.TestMultiResult
            If Item Is Nothing Then Return Nothing
            Dim rVal As New Contracts.TestMultiResult With {
                .Result = Item.Result,
                .RequestID = Item.RequestID,
                .State = ServerStateConverter.Convert(Item.State)
            }
            ' The target's Items list is not created here, so the Add calls rely on the target
            ' type supplying it. A Nothing source list leaves the target list as it was
            ' constructed.
            If Item.Items IsNot Nothing Then
                For Each Params As DataItems.ResultParams In Item.Items
                    Dim param As Contracts.ResultParams = ResultParamsConverter.Convert(Params)
                    rVal.Items.Add(param)
                Next
            End If
            Return rVal
        End Function

        Public Shared Function Convert(ByVal Item As Contracts.TestMultiResult) As DataItems.TestMultiResult
            If Item Is Nothing Then Return Nothing
            Dim rVal As New DataItems.TestMultiResult With {
                .Result = Item.Result,
                .RequestID = Item.RequestID,
                .State = ServerStateConverter.Convert(Item.State)
            }
            If Item.Items IsNot Nothing Then
                For Each Params As Contracts.ResultParams In Item.Items
                    Dim param As DataItems.ResultParams = ResultParamsConverter.Convert(Params)
                    rVal.Items.Add(param)
                Next
            End If
            Return rVal
        End Function

    End Class
End Namespace
