Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Nothing gives Nothing in both directions.
    ''' </summary>
    Public Class FirePanelSettingsConverter
        Public Shared Function Convert(Item As Settings.FirePanelSettings) As Contracts.FirePanelSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' SendInterval and DeviceTimeout are copied unchanged, with no range check.
                Return New Contracts.FirePanelSettings With {.SendInterval = Item.SendInterval, .DeviceTimeout = Item.DeviceTimeout}
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.FirePanelSettings) As Settings.FirePanelSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' The reverse direction builds a new Settings object, so later edits to the
                ' contract do not reach it.
                Return New Settings.FirePanelSettings With {.SendInterval = Item.SendInterval, .DeviceTimeout = Item.DeviceTimeout}
            End If
        End Function
    End Class
End Namespace
