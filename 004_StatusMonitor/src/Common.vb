Imports MonitorGlobals
Imports Enums

Public Module Common

    ''' <summary>
    '''     Raised when a problem occurs which must be displayed to user and recorded in log file
    ''' </summary>
    ''' <remarks>This event should be ignored if our process is considered a Service,  since we have
    ''' no way to display the messages.</remarks>
    Public Event LogEvent(sender As Object, e As LogEventArgs)

    ''' <summary>
    ''' Handler exceptions are swallowed so logging never fails the caller; a throwing handler still
    ''' stops later handlers.
    ''' </summary>
    Public Sub RaiseLog(ByVal sender As Object, ByVal e As LogEventArgs)
        Try
            RaiseEvent LogEvent(sender, e)

        Catch ex As Exception
            'Intentional no Action
        End Try
    End Sub

    ''' <summary>
    ''' Reads one of the custom headers (Support.CustomHeaders) of the current service request;
    ''' empty when the request does not carry it.
    ''' </summary>
    Public Function GetClientHeader(ByVal Name As String) As String
        Try
            Dim Headers = System.ServiceModel.OperationContext.Current.IncomingMessageHeaders
            Dim Index As Integer = Headers.FindHeader(Name, Support.CustomHeaders.NAME_SPACE)
            If Index >= 0 Then Return Headers.GetHeader(Of String)(Index)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Local clients come over named pipes; any other scheme is a remote connection.
    ''' </summary>
    Public Function IsRemote(ByVal Scheme As String) As Boolean
        Return Not String.Equals(Scheme, Uri.UriSchemeNetPipe, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsLocalRequest() As Boolean
        Try
            Return Not IsRemote(System.ServiceModel.OperationContext.Current.Channel.LocalAddress.Uri.Scheme)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

End Module
