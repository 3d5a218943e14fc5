Imports Data = StatusMonitor.DataItems
Imports Contracts = StatusMonitor.Contracts

Namespace Converters
    ''' <summary>
    ''' Items are converted in order; a Nothing entry stays Nothing so positions still line up. A
    ''' contract read without Items gives an empty list.
    ''' </summary>
    Public Class ExtSuperResponseConverter
        Public Shared Function Convert(Item As Data.ExtSuperResponse) As Contracts.ExtSuperResponse
            If (Item Is Nothing) Then Return Nothing
            ' The loop adds to the list that the new object already holds rather than replacing
            ' that list.
            Dim rVal As New Contracts.ExtSuperResponse
            If (Item.Items IsNot Nothing) Then
                For Each S As Data.ExtSuperItem In Item.Items
                    ' Keeping Nothing entries preserves indexes: a list of A, Nothing, B converts
                    ' to A', Nothing, B', so index 2 still refers to B. InputFlag goes over as its
                    ' integer value.
                    rVal.Items.Add(If(S Is Nothing, Nothing, New Contracts.ExtSuperItem With {
                        .DisplayID = S.DisplayID,
                        .InputFlag = CType(S.InputFlag, Integer),
                        .FailCount = S.FailCount,
                        .SyslogMsg = S.SyslogMsg
                    }))
                Next
            End If
            Return rVal
        End Function
        ''' <summary>
        ''' Used on responses read from the service; InputFlag is cast back to
        ''' Data.ExtSuperItem.Flags with CType, which does not check the value.
        ''' </summary>
        Public Shared Function Convert(Item As Contracts.ExtSuperResponse) As Data.ExtSuperResponse
            If (Item Is Nothing) Then Return Nothing
            Dim rVal As New Data.ExtSuperResponse
            ' Items is Nothing when the message lacked the member, because the serializer skips
            ' the contract's initializer.
            If (Item.Items IsNot Nothing) Then
                For Each S As Contracts.ExtSuperItem In Item.Items
                    rVal.Items.Add(If(S Is Nothing, Nothing, New Data.ExtSuperItem With {
                        .DisplayID = S.DisplayID,
                        .InputFlag = CType(S.InputFlag, Data.ExtSuperItem.Flags),
                        .FailCount = S.FailCount,
                        .SyslogMsg = S.SyslogMsg
                    }))
                Next
            End If
            Return rVal
        End Function
    End Class
End Namespace
