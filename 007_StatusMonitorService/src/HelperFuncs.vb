''' <summary>
''' Turns a message body into one log line by putting a label chosen from the log style in front of
''' it, giving the form "Label : text". Blank content gives an empty string instead, and a style
''' with no label gives the content unchanged.
''' </summary>
Friend Module HelperFuncs
    Public Function BuildLogMessage(ByVal LogStyle As Enums.LogStyles, ByVal Content As String) As String
        Dim StringBuilder As String
        Dim ReturnVal As String

        ' Content that is empty, Nothing or only whitespace returns String.Empty without any
        ' label, so callers can test for an empty result.
        If (String.IsNullOrWhiteSpace(Content)) Then
            ReturnVal = String.Empty
        Else
            Select Case LogStyle
                Case Enums.LogStyles.Startup
                    StringBuilder = "Service Startup"
                Case Enums.LogStyles.Shutdown
                    StringBuilder = "Service Shutdown"
                Case Enums.LogStyles.Errors
                    StringBuilder = "Service Error"
                Case Enums.LogStyles.ServiceControl
                    StringBuilder = "Service Control"
                Case Enums.LogStyles.InitError
                    StringBuilder = "Initialization Error"
                Case Enums.LogStyles.MailSend
                    StringBuilder = "Mail Failure"
                Case Enums.LogStyles.vAlertSend
                    StringBuilder = String.Format("{0} Failure", "V-Alert")
                Case Enums.LogStyles.MQTTSend
                    StringBuilder = "MQTT Failure"
                Case Else
                    StringBuilder = String.Empty
            End Select

            ' Only the Case Else branch leaves this empty, and then the content passes through
            ' unchanged; for example, MQTTSend with "timeout" gives "MQTT Failure : timeout".
            If (String.IsNullOrWhiteSpace(StringBuilder)) Then
                ReturnVal = Content
            Else
                ReturnVal = StringBuilder & " : " & Content
            End If
        End If

        Return (ReturnVal)
    End Function

End Module
