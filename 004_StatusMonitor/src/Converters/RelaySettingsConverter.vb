' Converts relay settings between the settings and contracts models, in both directions. Each
' direction carries ManualReset across. It then rebuilds the target's Items list one entry at a
' time through RelayItemConverter, rather than assigning the source list itself.
Imports Settings = StatusMonitor.Settings
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    Public Class RelaySettingsConverter
        Public Shared Function Convert(Item As Settings.RelaySettings) As Contracts.RelaySettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Dim ListResult As New Contracts.RelaySettings
                Dim NewItem As Contracts.RelayItem

                ListResult.ManualReset = Item.ManualReset
                ' A Nothing source list is skipped, so the target keeps whatever Items the new
                ' object starts with. Add is called on the target's Items directly, so that
                ' collection must already exist.
                If (Item.Items IsNot Nothing) Then
                    For Each S As Settings.RelayItem In Item.Items
                        NewItem = RelayItemConverter.Convert(S)
                        ' Nothing entries stay in the list. RelayItemConverter maps Nothing to
                        ' Nothing, so a source of three entries with one of them Nothing gives a
                        ' target of three entries with one Nothing, in the same order.
                        ListResult.Items.Add(NewItem)
                    Next
                End If

                Return ListResult
            End If
        End Function
        Public Shared Function Convert(Item As Contracts.RelaySettings) As Settings.RelaySettings
            If (Item Is Nothing) Then
                Return Nothing
            Else
                Dim ListResult As New Settings.RelaySettings
                Dim NewItem As Settings.RelayItem

                ListResult.ManualReset = Item.ManualReset
                If (Item.Items IsNot Nothing) Then
                    For Each S As Contracts.RelayItem In Item.Items
                        NewItem = RelayItemConverter.Convert(S)
                        ListResult.Items.Add(NewItem)
                    Next
                End If

                Return ListResult
            End If
        End Function
    End Class
End Namespace
