Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Only InterfaceID is carried, and Nothing gives Nothing in both directions.
    ''' </summary>
    Public Class NetworkSettingsConverter
        Public Shared Function Convert(Item As Settings.NetworkSettings) As Contracts.NetworkSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' The ID is copied unchanged; whether it matches an existing interface is not
                ' checked here.
                Return New Contracts.NetworkSettings With {.InterfaceID = Item.InterfaceID}
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.NetworkSettings) As Settings.NetworkSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' A new Settings object is built that shares nothing with the contract.
                Return New Settings.NetworkSettings With {.InterfaceID = Item.InterfaceID}
            End If
        End Function
    End Class
End Namespace
