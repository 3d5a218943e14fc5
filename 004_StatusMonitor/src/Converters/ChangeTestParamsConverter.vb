Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' The item IDs are copied into the new object's own list; a Nothing list leaves it empty.
    ''' </summary>
    Public Class ChangeTestParamsConverter
        ''' <summary>
        ''' Nothing in gives Nothing out, and TestMethod goes over as the integer value of its enum.
        ''' </summary>
        Public Shared Function Convert(Item As Data.ChangeTestParams) As Contracts.ChangeTestParams
            If (Item Is Nothing) Then Return Nothing
            Dim rVal As New Contracts.ChangeTestParams With {.TestMethod = CType(Item.TestMethod, Integer), .Port = Item.Port}
            ' AddRange would throw on a Nothing list, hence the check; the target list comes from
            ' the new object's own initializer.
            If (Item.Items IsNot Nothing) Then rVal.Items.AddRange(Item.Items)
            Return rVal
        End Function
        Public Shared Function Convert(Item As Contracts.ChangeTestParams) As Data.ChangeTestParams
            If (Item Is Nothing) Then Return Nothing
            ' CType does not check that the received integer is a defined Enums.TestMethods value;
            ' an unknown number becomes an unnamed one.
            Dim rVal As New Data.ChangeTestParams With {.TestMethod = CType(Item.TestMethod, Enums.TestMethods), .Port = Item.Port}
            If (Item.Items IsNot Nothing) Then rVal.Items.AddRange(Item.Items)
            Return rVal
        End Function
    End Class
End Namespace
