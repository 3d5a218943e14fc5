' Holds one monitored endpoint's address, name, status and details as a plain record for JSON;
' details starts as Nothing.
Namespace JSON

    Friend Class EndPoint
        Public Sub New()
            ip = ""
            name = ""
            status = ""
        End Sub

        Public Property ip As String
        Public Property name As String
        Public Property status As String
        Public Property details As String
    End Class

End Namespace
