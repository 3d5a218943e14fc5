' Runs test sends of the mail, MQTT and V-Alert settings through Proxy, and cancels them, from the
' settings window. Each send handler claims the shared m_Active flag, checks its section with
' VerifyData and builds a settings object. It then calls SetTestActive with a fresh test ID and
' resends until Proxy.HandleProxyResult reports the result as handled. A handled, successful send
' leaves the test running with only its cancel button enabled. That cancel handler then calls
' SetTestNotActive(False), and any other outcome calls SetTestNotActive(True) and clears m_Active.
Imports System.Windows
Imports System.Windows.Input
Imports StatusMonitor.Globals
Imports StatusMonitor.Settings

Partial Class SettingsWindow
    Inherits Window

#Region "Test Settings"

#Region "Canceling"

    ''' <summary>
    ''' If the cancel call throws, SetTestNotActive is skipped and the exception is only written to
    ''' the trace.
    ''' </summary>
    Private Async Sub cmdTestMailCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdTestMailCancel.Click

        Try
            Await Proxy.CancelTestEMailAsync
            SetTestNotActive(False)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Async Sub cmdTestMQTTCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdTestMQTTCancel.Click

        Try
            ' Unlike the mail and V-Alert cancels, this one passes the window's stored m_TestID to
            ' the proxy.
            Await Proxy.CancelTestMQTTAsync(m_TestID)
            Call SetTestNotActive(False)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Async Sub cmdTestVAlertCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdTestVAlertCancel.Click

        Try
            Await Proxy.CancelTestVAlertAsync
            SetTestNotActive(False)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region

#Region "Sending"

    Private Async Sub cmdTestMailSend_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdTestMailSend.Click

        Dim TestID As String
        Dim MailValues As MailSettings
        Dim Cancelled As Boolean
        Dim Success As Boolean

        ' Returns at once while a test is still being sent or is still running after a successful
        ' send.
        If m_Active Then
            Exit Sub
        End If

        Try

            m_Active = True
            ' Only the second check flag is set here; the V-Alert and MQTT handlers set the fifth
            ' and sixth. A failed check exits to the outer Finally with Success still False, so
            ' m_Active is cleared.
            If Not VerifyData(False, True, False, False, False, False) Then
                Exit Try
            End If

            ' The lowercase GUID names this run for SetTestActive and is sent unchanged with every
            ' retry in the loop.
            TestID = Guid.NewGuid.ToString.ToLower
            MailValues = BuildMailValues()
            If MailValues Is Nothing Then
                MsgBox("Errors occurred and the mail settings could not be tested.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Mail Error")
                Exit Try
            End If

            Try

                Call SetTestActive(TestID, TestModes.Mail)

                ' Resends the same ID and values while HandleProxyResult returns False. For
                ' example, a first result that returns False causes a resend. A second result that
                ' returns True with Result.Success set gives Success = True and ends the loop.
                Do While m_Active And Not Cancelled

                    Cursor = Cursors.Wait
                    Dim Result = Await Proxy.SendTestEMailAsync(TestID, MailValues)
                    Cancelled = Proxy.HandleProxyResult(Me, Result)
                    ' A handled result with Success False still ends the loop, but counts as a
                    ' failure below.
                    If Cancelled And Result.Success Then Success = True

                Loop

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' On success, the cancel button is enabled and the outer Finally keeps m_Active
                ' True and the wait cursor. On failure, SetTestNotActive(True) runs.
                If Success Then
                    cmdTestMailCancel.IsEnabled = True
                Else
                    SetTestNotActive(True)
                End If
            End Try

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' Only failed or aborted sends release m_Active and restore the cursor here.
            If Not Success Then
                m_Active = False
                Cursor = Cursors.Arrow
            End If
        End Try

    End Sub

    Private Async Sub cmdTestMQTTSend_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdTestMQTTSend.Click

        Dim TestID As String
        Dim MQTTValues As MQTTSettings
        Dim Cancelled As Boolean
        Dim Success As Boolean

        ' A second click while any test is active is ignored.
        If m_Active Then
            Exit Sub
        End If

        Try

            m_Active = True
            If Not VerifyData(False, False, False, False, False, True) Then
                Exit Try
            End If

            ' Goes with the MQTT run and is what the MQTT cancel later receives through m_TestID.
            TestID = Guid.NewGuid.ToString.ToLower
            MQTTValues = BuildMQTTValues()
            If MQTTValues Is Nothing Then
                MsgBox("Errors occurred and the MQTT settings could not be tested.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Test Error")
                Exit Try
            End If

            Try

                Call SetTestActive(TestID, TestModes.MQTT)

                ' Same retry rule as the mail loop, ended by a handled result or by m_Active being
                ' cleared.
                Do While m_Active And Not Cancelled

                    Cursor = Cursors.Wait
                    Dim Result = Await Proxy.SendTestMQTTAsync(TestID, MQTTValues)
                    Cancelled = Proxy.HandleProxyResult(Me, Result)
                    If Cancelled And Result.Success Then Success = True

                Loop

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' Leaves the MQTT test running for its cancel button; otherwise
                ' SetTestNotActive(True) undoes SetTestActive.
                If Success Then
                    cmdTestMQTTCancel.IsEnabled = True
                Else
                    SetTestNotActive(True)
                End If
            End Try

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If Not Success Then
                m_Active = False
                Cursor = Cursors.Arrow
            End If
        End Try

    End Sub

    Private Async Sub cmdTestVAlertSend_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdTestVAlertSend.Click

        Dim TestID As String
        Dim VAlertValues As VAlertSettings
        Dim Cancelled As Boolean
        Dim Success As Boolean

        ' Shares m_Active with the other handlers, so only one test of any kind runs at a time.
        If m_Active Then
            Exit Sub
        End If

        Try

            m_Active = True
            If Not VerifyData(False, False, False, False, True, False) Then
                Exit Try
            End If

            TestID = Guid.NewGuid.ToString.ToLower
            VAlertValues = BuildVAlertValues()
            If VAlertValues Is Nothing Then
                MsgBox(String.Format("Errors occurred and the {0} settings could not be tested.", "V-Alert"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Test Error")
                Exit Try
            End If

            Try

                Call SetTestActive(TestID, TestModes.VAlert)

                Do While m_Active And Not Cancelled

                    Cursor = Cursors.Wait
                    ' Every pass reuses the same TestID and VAlertValues.
                    Dim Result = Await Proxy.SendTestVAlertAsync(TestID, VAlertValues)
                    Cancelled = Proxy.HandleProxyResult(Me, Result)
                    If Cancelled And Result.Success Then Success = True

                Loop

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                If Success Then
                    cmdTestVAlertCancel.IsEnabled = True
                Else
                    ' Reached for a failed result or for an exception during sending.
                    SetTestNotActive(True)
                End If
            End Try

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' After success, m_Active stays True and the wait cursor stays until the test ends
            ' elsewhere.
            If Not Success Then
                m_Active = False
                Cursor = Cursors.Arrow
            End If
        End Try

    End Sub

#End Region

#End Region

End Class
