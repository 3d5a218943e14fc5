' Builds a versioned "status" message made of one reporter and a growing array of endpoints, then
' turns it into JSON with Newtonsoft.Json. Endpoints are added one at a time through AddEndpoint.
' ToJson leaves out null members, so a packet that has no endpoints has no endpoints field.
Imports Newtonsoft.Json

Namespace JSON

    Friend Class StatusPacket
        Public Property type As String
        Public Property version As Integer
        Public Property reporter As Reporter
        Public Property endpoints As EndPoint()

        Public Sub New()
            type = "status"
            version = 1
            reporter = Nothing
            endpoints = Nothing
            reporter = New Reporter()
        End Sub
        ''' <summary>
        ''' A Nothing argument falls back to a fresh default Reporter, so reporter is never Nothing
        ''' after construction. A given object is stored by reference.
        ''' </summary>
        Public Sub New(ReportObj As Reporter)
            type = "status"
            version = 1
            reporter = Nothing
            endpoints = Nothing

            If (ReportObj Is Nothing) Then
                reporter = New Reporter
            Else
                reporter = ReportObj
            End If
        End Sub

        Public Sub AddEndpoint(ep As EndPoint)
            Dim cnt As Integer

            ' A Nothing endpoint is ignored and the array is left as it was.
            If (ep IsNot Nothing) Then
                If (endpoints Is Nothing) Then
                    cnt = 0
                Else
                    cnt = endpoints.Length
                End If

                ' ReDim Preserve to the old length grows the array by one slot. For example, two
                ' endpoints use indices 0 and 1, and the new one goes into index 2; each add
                ' copies the array.
                ReDim Preserve endpoints(cnt)
                endpoints(cnt) = ep
            End If
        End Sub

        Public Function ToJson() As String
            Dim jsonStr As String = String.Empty

            Try
                Dim jsonSetting As New JsonSerializerSettings

                jsonSetting.NullValueHandling = NullValueHandling.Ignore
                ' Any serialisation error is written to Trace, and the method returns an empty
                ' string.
                jsonStr = JsonConvert.SerializeObject(Me, jsonSetting)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return jsonStr
        End Function

    End Class

End Namespace
