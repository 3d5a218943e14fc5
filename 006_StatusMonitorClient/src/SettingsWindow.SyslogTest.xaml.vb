' Sends a test syslog message from the settings window by validating the syslog inputs, building
' settings from them and passing those to the proxy asynchronously. The send repeats until the
' proxy's result handler reports the result handled. The shared m_Active flag blocks re-entry
' while a test runs, and the Finally block clears it and restores the cursor however the handler
' exits.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Input

Imports StatusMonitor
Imports System.Security.Cryptography.X509Certificates
Imports StatusMonitor.Client.Proxy


Partial Friend Class SettingsWindow
    Inherits Window

    Private Delegate Sub SendVAlertCompleteDelegate(args As DataItems.SendVAlertResult)
    Private Delegate Sub SendMailCompleteDelegate(args As DataItems.SendMailResult)
    Private Delegate Sub SendMQTTCompleteDelegate(args As DataItems.SendMQTTResult)

    Private Enum TestModes
        None
        Mail
        VAlert
        MQTT
    End Enum

    Private Enum TimePeriods
        AM
        PM
    End Enum

    ''' <summary>
    ''' Validate and send a test syslog message.
    ''' </summary>
    Private Async Sub cmdTestSyslogSend_Click(sender As Object, e As RoutedEventArgs) Handles cmdTestSyslogSend.Click
        ' Ignores the click while m_Active is already set.
        If m_Active Then Return
        Try
            m_Active = True

            Dim fOK As Boolean = False
            If Not VerifyData(False, False, True, False, False, False) Then Return

            Dim values As StatusMonitor.Settings.SyslogSettings = BuildSyslogValues()
            If values IsNot Nothing Then
                ' The test proceeds only when settings were built and at least one is active;
                ' Nothing counts as failure.
                If values.AnyActive Then fOK = True
            End If
            If Not fOK Then
                MsgBox("Errors occurred and the syslog settings could not be tested.", vbExclamation, "Syslog Error")
                Return
            End If
            Dim handled As Boolean
            ' Resends whenever HandleProxyResult returns False, with no retry limit.
            Do Until handled
                Cursor = Cursors.Wait
                Dim result As ProxyResult = Await Proxy.SendTestSyslogAsync(values)

                handled = Proxy.HandleProxyResult(Me, result)
            Loop
        Catch ex As Exception
            ' Exceptions are only traced, never shown to the user.
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Cursor = Cursors.Arrow
        End Try
    End Sub

End Class
