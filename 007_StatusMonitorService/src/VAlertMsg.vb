' Holds an alert message and optional channel list, serialized as JSON by JavaScriptSerializer.
Imports System.Web.Script.Serialization

Friend Class VAlertMsg
    Public Property message As String = ""
    Public Property channels As String() = Nothing

    Public Sub New()

    End Sub

    Public Sub New(MsgVal As String, ChanVals() As String)
        message = MsgVal
        ' An empty array is treated like Nothing, so channels stays Nothing.
        If Not ChanVals Is Nothing AndAlso ChanVals.Length > 0 Then channels = ChanVals
    End Sub

    Public Function ToJson() As String
        Dim j As New JavaScriptSerializer()
        Dim s As String

        Try
            s = j.Serialize(Me)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            s = String.Empty
        End Try

        Return s
    End Function
End Class
