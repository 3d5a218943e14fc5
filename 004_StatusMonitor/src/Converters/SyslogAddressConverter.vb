' Converts one syslog target between the settings and contracts models, in both directions. The
' Enabled flag and Address are assigned as they are. A Nothing input returns Nothing.
Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class SyslogAddressConverter
        Public Shared Function Convert(Item As Settings.SyslogAddress) As Contracts.SyslogAddress
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' Address is passed on as given, with no parsing or checking in either direction.
                Return New Contracts.SyslogAddress With {.Enabled = Item.Enabled, .Address = Item.Address}
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.SyslogAddress) As Settings.SyslogAddress
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Return New Settings.SyslogAddress With {.Enabled = Item.Enabled, .Address = Item.Address}
            End If
        End Function
    End Class
End Namespace
