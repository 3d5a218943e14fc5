' Converts the security options between the settings and contracts models, in both directions.
' Password, UseCurrent, ProtectLocal, AllowRemote and both remote port fields are assigned one to
' one. A Nothing input converts to Nothing.
Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class SecureSettingsConverter
        Public Shared Function Convert(Item As Settings.SecureSettings) As Contracts.SecureSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' Both RemotePortDefault and RemotePortOverride are carried over, and neither is
                ' chosen here. Deciding which port applies is left to whoever reads the result.
                ' Password is passed through unchanged.
                Return New Contracts.SecureSettings With {
                    .Password = Item.Password,
                    .UseCurrent = Item.UseCurrent,
                    .ProtectLocal = Item.ProtectLocal,
                    .AllowRemote = Item.AllowRemote,
                    .RemotePortDefault = Item.RemotePortDefault,
                    .RemotePortOverride = Item.RemotePortOverride
                }
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.SecureSettings) As Settings.SecureSettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                ' The fields match the other direction one to one. A field added to one
                ' initializer must also go into the other, or it is lost on a round trip.
                Return New Settings.SecureSettings With {
                    .Password = Item.Password,
                    .UseCurrent = Item.UseCurrent,
                    .ProtectLocal = Item.ProtectLocal,
                    .AllowRemote = Item.AllowRemote,
                    .RemotePortDefault = Item.RemotePortDefault,
                    .RemotePortOverride = Item.RemotePortOverride
                }
            End If
        End Function
    End Class
End Namespace
