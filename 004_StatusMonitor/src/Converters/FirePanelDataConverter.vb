Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Units are converted in order; a Nothing unit or flag list stays Nothing. State flags travel
    ''' as integers. A contract read without Units gives an empty list.
    ''' </summary>
    Public Class FirePanelDataConverter
        Public Shared Function Convert(Item As Data.FirePanelData) As Contracts.FirePanelData
            If (Item Is Nothing) Then Return Nothing
            Dim rVal As New Contracts.FirePanelData
            If (Item.Units IsNot Nothing) Then
                For Each U As Data.FirePanelUnit In Item.Units
                    ' Select and ToList build a new integer list for each unit, so the result
                    ' shares no list with the source. A unit with flags A and B gives their two
                    ' integer values in the same order.
                    rVal.Units.Add(If(U Is Nothing, Nothing, New Contracts.FirePanelUnit With {
                        .UnitID = U.UnitID,
                        .StateFlags = If(U.StateFlags Is Nothing, Nothing, U.StateFlags.Select(Function(F) CType(F, Integer)).ToList())
                    }))
                Next
            End If
            Return rVal
        End Function
        Public Shared Function Convert(Item As Contracts.FirePanelData) As Data.FirePanelData
            If (Item Is Nothing) Then Return Nothing
            Dim rVal As New Data.FirePanelData
            ' Units is Nothing when a received message lacked the member, since deserialization
            ' skips the contract's initializer.
            If (Item.Units IsNot Nothing) Then
                For Each U As Contracts.FirePanelUnit In Item.Units
                    ' Each integer is cast to Enums.FirePanelStates without a check that it names
                    ' a defined state.
                    rVal.Units.Add(If(U Is Nothing, Nothing, New Data.FirePanelUnit With {
                        .UnitID = U.UnitID,
                        .StateFlags = If(U.StateFlags Is Nothing, Nothing, U.StateFlags.Select(Function(F) CType(F, Enums.FirePanelStates)).ToList())
                    }))
                Next
            End If
            Return rVal
        End Function
    End Class
End Namespace
