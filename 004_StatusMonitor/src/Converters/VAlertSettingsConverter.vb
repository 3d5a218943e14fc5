' Copies alert settings between the Settings and Contracts types in both directions. The enabled
' flag, initial message, server name, token, timeouts and buffer limit are assigned directly. The
' channel collection is copied into a new list with ToList. Nothing in gives Nothing out.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Linq

Namespace Converters
    Public Class VAlertSettingsConverter

        Public Shared Function Convert(ByVal Item As Settings.VAlertSettings) As Contracts.VAlertSettings
            If Item Is Nothing Then Return Nothing
            Dim NewCopy As New Contracts.VAlertSettings With {
                    .Enabled = Item.Enabled,
                    .InitMsg = Item.InitMsg,
                    .ServerName = Item.ServerName,
                    .Token = Item.Token,
                    .SendTimeout = Item.SendTimeout,
                    .BufferTimeout = Item.BufferTimeout,
                    .BufferLimit = Item.BufferLimit
                }
            ' ToList builds a new list, so adding or removing channels on one side leaves the
            ' other side's list unchanged, though the elements are the same references. When
            ' Channels is Nothing, the new object keeps its default Channels value.
            If Item.Channels IsNot Nothing Then
                NewCopy.Channels = Item.Channels.ToList()
            End If
            Return NewCopy
        End Function

        Public Shared Function Convert(ByVal Item As Contracts.VAlertSettings) As Settings.VAlertSettings
            If Item Is Nothing Then Return Nothing
            Dim NewCopy As New Settings.VAlertSettings With {
                    .Enabled = Item.Enabled,
                    .InitMsg = Item.InitMsg,
                    .ServerName = Item.ServerName,
                    .Token = Item.Token,
                    .SendTimeout = Item.SendTimeout,
                    .BufferTimeout = Item.BufferTimeout,
                    .BufferLimit = Item.BufferLimit
                }
            If Item.Channels IsNot Nothing Then
                NewCopy.Channels = Item.Channels.ToList()
            End If
            Return NewCopy
        End Function

    End Class
End Namespace
