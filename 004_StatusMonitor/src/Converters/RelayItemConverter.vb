' Converts one relay entry between the settings model and the contracts model, in both directions.
' Each call builds a new target object and assigns IPAddr, Port and RelayNum one to one. A Nothing
' input gives back Nothing, not an empty entry.
Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class RelayItemConverter
        Public Shared Function Convert(Item As Settings.RelayItem) As Contracts.RelayItem
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Contracts.RelayItem With {.IPAddr = Item.IPAddr, .Port = Item.Port, .RelayNum = Item.RelayNum}
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.RelayItem) As Settings.RelayItem
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Settings.RelayItem With {.IPAddr = Item.IPAddr, .Port = Item.Port, .RelayNum = Item.RelayNum}
            End If
        End Function
    End Class
End Namespace
