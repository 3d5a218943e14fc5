' Converts a single-test result wrapper between its generic DataItems form and the contract. Both
' ToContract overloads hand the contained test to TestConverter.ToContract, which accepts the
' shared TestBase. ToClient and ToServer go the other way and call the matching TestConverter
' method, so the wrapper's type argument matches the item it holds. Result, request ID and
' converted state are copied the same way in all four methods, and Nothing in gives Nothing out.
Option Infer On
Option Strict On

Namespace Converters
    Public Class TestStateResultConverter

        ''' <summary>
        ''' Two overloads are needed because the wrapper over TestClient and the wrapper over
        ''' TestServer are distinct generic types, and a parameter typed on one will not accept the
        ''' other.
        ''' </summary>
        Public Shared Function ToContract(Item As DataItems.TestStateResult(Of DataItems.TestClient)) As Contracts.TestStateResult
            If Item Is Nothing Then Return Nothing
            Dim ContractItem As New Contracts.TestStateResult With {
                .Result = Item.Result,
                .RequestID = Item.RequestID,
                .State = ServerStateConverter.Convert(Item.State),
                .Item = TestConverter.ToContract(Item.Item)
            }
            Return ContractItem
        End Function
        Public Shared Function ToContract(Item As DataItems.TestStateResult(Of DataItems.TestServer)) As Contracts.TestStateResult
            If Item Is Nothing Then Return Nothing
            Dim ContractItem As New Contracts.TestStateResult With {
                .Result = Item.Result,
                .RequestID = Item.RequestID,
                .State = ServerStateConverter.Convert(Item.State),
                .Item = TestConverter.ToContract(Item.Item)
            }
            Return ContractItem
        End Function
        ''' <summary>
        ''' When Item.Item is Nothing, TestConverter.ToClient returns Nothing, so the wrapper is
        ''' still built with its result and state filled and a Nothing Item.
        ''' </summary>
        Public Shared Function ToClient(Item As Contracts.TestStateResult) As DataItems.TestStateResult(Of DataItems.TestClient)
            If Item Is Nothing Then Return Nothing
            Dim ClientItem As New DataItems.TestStateResult(Of DataItems.TestClient) With {
                .Result = Item.Result,
                .RequestID = Item.RequestID,
                .State = ServerStateConverter.Convert(Item.State),
                .Item = TestConverter.ToClient(Item.Item)
            }
            Return ClientItem
        End Function
        Public Shared Function ToServer(Item As Contracts.TestStateResult) As DataItems.TestStateResult(Of DataItems.TestServer)
            If Item Is Nothing Then Return Nothing
            Dim ServerItem As New DataItems.TestStateResult(Of DataItems.TestServer) With {
                .Result = Item.Result,
                .RequestID = Item.RequestID,
                .State = ServerStateConverter.Convert(Item.State),
                .Item = TestConverter.ToServer(Item.Item)
            }
            Return ServerItem
        End Function

    End Class
End Namespace
