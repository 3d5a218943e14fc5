Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Nothing gives Nothing in both directions.
    ''' </summary>
    Public Class DeviceTypeConverter
        Public Shared Function Convert(Item As Data.DeviceType) As Contracts.DeviceType
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' TestMethod becomes its enum's integer value for the wire, and TypeID and
                ' Description are copied unchanged.
                Return New Contracts.DeviceType With {.TypeID = Item.TypeID, .Description = Item.Description, .TestMethod = CType(Item.TestMethod, Integer)}
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.DeviceType) As Data.DeviceType
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' CType keeps an undefined number as an unnamed enum value instead of failing.
                Return New Data.DeviceType With {.TypeID = Item.TypeID, .Description = Item.Description, .TestMethod = CType(Item.TestMethod, Enums.TestMethods)}
            End If
        End Function
    End Class
End Namespace
