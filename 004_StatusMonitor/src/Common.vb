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

End Module
