Option Explicit On
Option Infer On
Option Strict On

Imports StatusMonitor.Enums

Namespace Converters
    ''' <summary>
    ''' Turns the program's enum values for fire panel states, MQTT message formats, secure mail
    ''' types and test methods into display text. Each shared function starts from a fallback string
    ''' and overwrites it in a Select Case when the value matches a listed member, then returns it.
    ''' Unlisted values fall through to that fallback. No fields are kept between calls, so the
    ''' functions may be called in any order. Any exception is written to Trace and the current
    ''' string is returned instead of the error being thrown.
    ''' </summary>
    Public Class ValueConverters

        ''' <summary>
        ''' Uses the long form, for example "Communications Failure" rather than "Comm Failure".
        ''' </summary>
        Public Shared Function FirePanelStateDesc(ByVal PanelState As FirePanelStates) As String
            ' Delegates to the overload below, so both forms share one table of wordings and a new
            ' state only needs adding there.
            Return FirePanelStateDesc(PanelState, False)
        End Function

        ''' <summary>
        ''' SimpleDesc picks between the short and long label for each state; for example, Alarm
        ''' gives "Alarm" when True and "Alarm Signals Detected" when False.
        ''' </summary>
        Public Shared Function FirePanelStateDesc(ByVal PanelState As FirePanelStates, SimpleDesc As Boolean) As String
            ' Values not listed below keep this default, so any new panel state reads as unknown
            ' until a case is added for it.
            Dim rVal As String = If(SimpleDesc, "Unknown", "Status Unknown")
            Try
                Select Case PanelState
                    Case FirePanelStates.Normal
                        rVal = If(SimpleDesc, "Normal", "Normal Conditions")
                    Case FirePanelStates.CommFailure
                        rVal = If(SimpleDesc, "Comm Failure", "Communications Failure")
                    Case FirePanelStates.Trouble
                        rVal = If(SimpleDesc, "Trouble", "Troubles Detected")
                    Case FirePanelStates.Alarm
                        rVal = If(SimpleDesc, "Alarm", "Alarm Signals Detected")
                    Case FirePanelStates.Supv
                        rVal = If(SimpleDesc, "Supervisory", "Supervisory Signals Detected")
                    Case FirePanelStates.Alert
                        rVal = If(SimpleDesc, "Alert", "Alerts Detected")
                    Case FirePanelStates.COAlarm
                        rVal = If(SimpleDesc, "CO Alarm", "CO Alarm Signals Detected")
                    Case FirePanelStates.Disabled
                        rVal = If(SimpleDesc, "Disabled", "Disabled Signals Detected")
                    Case FirePanelStates.Missing
                        rVal = If(SimpleDesc, "Missing", "Panel Missing")
                    Case FirePanelStates.Acknowledged
                        rVal = If(SimpleDesc, "Acknowledged", "Panel Acknowledged")
                End Select
            Catch ex As Exception
                ' The error is only traced, so the caller still gets rVal, which at worst is the
                ' unknown default chosen before the Select Case.
                Trace.WriteLine(ex.ToString)
            End Try
            Return rVal
        End Function

        ''' <summary>
        ''' Has no short or long choice; the label depends only on the format value.
        ''' </summary>
        Public Shared Function MQTTFormatDesc(ByVal MsgFormat As MQTTFormats) As String
            Dim rVal As String = String.Empty
            Try
                Select Case MsgFormat
                    Case MQTTFormats.Basic
                        rVal = "Basic"
                    Case MQTTFormats.Summary
                        ' Summary is shown to users as "JSON". Any other format gives an empty
                        ' string.
                        rVal = "JSON"
                End Select
                ' Both the normal path and the catch block return rVal, so the caller receives a
                ' string either way.
                Return rVal
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return rVal
            End Try
        End Function

        ''' <summary>
        ''' Without multi-TLS, both STARTTLS types read "Start TLS", so the text alone cannot tell
        ''' them apart. Unlisted types give an empty string.
        ''' </summary>
        Public Shared Function SecureMailTypeDesc(ByVal SecureType As SecureMailTypes, ByVal HasMultiTLS As Boolean) As String
            Dim rVal As String = String.Empty
            Try
                Select Case SecureType
                    Case SecureMailTypes.None
                        rVal = "None"
                    Case SecureMailTypes.Auto
                        rVal = "Auto"
                    Case SecureMailTypes.SSLTls
                        rVal = "SSL / TLS"
                    Case SecureMailTypes.TlsStarttls
                        ' With HasMultiTLS True the two STARTTLS types differ only by suffix:
                        ' TlsStarttls gives "Start TLS - ( Required )" and
                        ' TlsStarttlsWhenAvailable gives "Start TLS - ( Preferred )".
                        rVal = If(HasMultiTLS, "Start TLS - ( Required )", "Start TLS")
                    Case SecureMailTypes.TlsStarttlsWhenAvailable
                        rVal = If(HasMultiTLS, "Start TLS - ( Preferred )", "Start TLS")
                End Select
            Catch ex As Exception
                ' Tracing here leaves rVal as it stood, usually the empty string, for the return
                ' below.
                Trace.WriteLine(ex.ToString)
            End Try
            Return rVal
        End Function

        ''' <summary>
        ''' Each listed method maps to a fixed label; for example, AssemHeatBt gives "Heartbeat
        ''' Request" and FirePanelSuper gives "Fire Panel Supervision".
        ''' </summary>
        Public Shared Function TestMethodDesc(ByVal TestMethod As TestMethods) As String
            ' TestMethods.None and any unlisted method both read "None".
            Dim rVal As String = "None"
            Try
                Select Case TestMethod
                    Case TestMethods.Ping
                        rVal = "Ping"
                    Case TestMethods.WebStatus
                        rVal = "Web Request"
                    Case TestMethods.MonitorStatus
                        rVal = "Status Monitor Request"
                    Case TestMethods.ExternalSuper
                        rVal = "External Supervision"
                    Case TestMethods.AssemHeatBt
                        rVal = "Heartbeat Request"
                    Case TestMethods.FirePanelSuper
                        rVal = "Fire Panel Supervision"
                End Select
                Return rVal
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                ' The catch returns the same rVal as the normal path, so an error yields the label
                ' already chosen or "None".
                Return rVal
            End Try

        End Function

    End Class
End Namespace
