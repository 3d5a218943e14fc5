Imports System.Net.NetworkInformation
Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Nothing gives Nothing in both directions.
    ''' </summary>
    Public Class NetInterfaceConverter
        Public Shared Function Convert(Item As Settings.NetInterface) As Contracts.NetInterface
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' NetType and Status are the framework's NetworkInterfaceType and
                ' OperationalStatus values; they travel as integers, and the other members are
                ' copied unchanged.
                Return New Contracts.NetInterface With {
                    .ID = Item.ID,
                    .Description = Item.Description,
                    .IPAddr = Item.IPAddr,
                    .NetType = CType(Item.NetType, Integer),
                    .Status = CType(Item.Status, Integer),
                    .IsActive = Item.IsActive
                }
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.NetInterface) As Settings.NetInterface
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' The integers are cast back to the System.Net.NetworkInformation enums with
                ' CType, which does not check them, so both ends must use the same framework
                ' numbering.
                Return New Settings.NetInterface With {
                    .ID = Item.ID,
                    .Description = Item.Description,
                    .IPAddr = Item.IPAddr,
                    .NetType = CType(Item.NetType, NetworkInterfaceType),
                    .Status = CType(Item.Status, OperationalStatus),
                    .IsActive = Item.IsActive
                }
            End If
        End Function
    End Class
End Namespace
