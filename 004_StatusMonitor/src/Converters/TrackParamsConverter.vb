' Copies tracker parameters field for field between Trackers.TrackParams and the contract type, in
' both directions, without converting any value. The version, system ID, item count and the four
' hash values pass through unchanged, and a Nothing input returns Nothing.
Option Explicit On
Option Infer On
Option Strict On

Namespace Converters
    Public Class TrackParamsConverter

        Public Shared Function Convert(ByVal Item As Trackers.TrackParams) As Contracts.TrackParams
            If Item Is Nothing Then Return Nothing
            Dim rVal As New Contracts.TrackParams With {
                .Version = Item.Version,
                .SystemID = Item.SystemID,
                .TotalItems = Item.TotalItems,
                .DeviceHash = Item.DeviceHash,
                .ParamsHash = Item.ParamsHash,
                .StateHash = Item.StateHash,
                .TestHash = Item.TestHash
            }
            Return rVal
        End Function
        ''' <summary>
        ''' A field added to either TrackParams type must be added to both Convert overloads, or it
        ''' is lost on that leg of the round trip.
        ''' </summary>
        Public Shared Function Convert(ByVal Item As Contracts.TrackParams) As Trackers.TrackParams
            If Item Is Nothing Then Return Nothing
            Dim rVal As New Trackers.TrackParams With {
                .Version = Item.Version,
                .SystemID = Item.SystemID,
                .TotalItems = Item.TotalItems,
                .DeviceHash = Item.DeviceHash,
                .ParamsHash = Item.ParamsHash,
                .StateHash = Item.StateHash,
                .TestHash = Item.TestHash
            }
            Return rVal
        End Function

    End Class
End Namespace
