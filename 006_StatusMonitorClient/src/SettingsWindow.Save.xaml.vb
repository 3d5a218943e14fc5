' Saves the settings window's values and closes the window when the save succeeds. The OK handler
' verifies the entered data, then awaits SaveSettings. SaveSettings sends changed server settings
' through the proxy and writes the local notification options to the registry. Only a True result
' sets DialogResult. The shared m_Active flag blocks a second save while one is running, and the
' cursor shows the wait state until it finishes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MonitorGlobals
Imports Nortavio.LogWriters
Imports StatusMonitor.Settings
Imports StatusMonitor.Client.Proxy

Partial Friend Class SettingsWindow
    Inherits Window

    ''' ********************************************************************************************
    ''' <summary>
    ''' Data structure used to transfer data about each log entry between functions
    ''' </summary>
    ''' ********************************************************************************************
    Private Class LogControls
        Property Index As Integer = 0
        Property Desc As Label = Nothing
        Property Toggle As CheckBox = Nothing
        Property EntryBox As TextBox = Nothing
    End Class

    ''' ********************************************************************************************
    ''' <summary>
    ''' Save general settings data
    ''' </summary>
    ''' <returns>True on success</returns>
    ''' ********************************************************************************************
    Private Async Function SaveSettings() As Task(Of Boolean)

        Dim NewSettings As ServerSettings = Nothing
        Dim Handled As Boolean
        Dim Status As Boolean = False
        Dim SaveError As Boolean = False

        ' A save already in progress makes this call return False at once, so repeated clicks
        ' cannot start overlapping proxy calls.
        If (m_Active) Then Return False

        Try

            m_Active = True
            Status = True
            SaveError = False
            Cursor = Cursors.Wait

            If AllowGlobal Then

                ' Build the settings object
                NewSettings = BuildAllValues()
                ' Invalid input gives Nothing, which clears Status, so neither the server update
                ' nor the registry writes run.
                If NewSettings Is Nothing Then
                    ' Settings are not valid
                    Status = False
                    SaveError = True
                ElseIf Not NewSettings.Equals(AllSettings) Then

                    ' Handled starts False, so the proxy call runs at least once and repeats until
                    ' HandleProxyResult reports the result handled.
                    Do Until Handled

                        Cursor = Cursors.Wait

                        ' Settings on server have changed so save them
                        Dim Result As ProxyResult = Await Proxy.SetServerSettingsAsync(NewSettings)
                        Handled = Proxy.HandleProxyResult(Me, Result)
                        If Handled Then
                            ' A denied save clears Status but leaves SaveError False, so the
                            ' registry is skipped and no error box appears.
                            If Not Result.Success Then
                                ' Settings were denied
                                Status = False
                            End If
                        End If

                    Loop

                End If

            End If

            ' Registry values are written only when the server step succeeded or was skipped
            ' because global settings are not allowed or did not change.
            If Status Then

                ' Now do the local registry settings
                If Not RegSettings.SaveBoolToReg("AlarmNotifications", chkAlarmNotify.IsChecked.Value) Then
                    Status = False
                End If

                If Not RegSettings.SaveBoolToReg("TrayNotifications", chkTrayNotify.IsChecked.Value) Then
                    Status = False
                End If

                If Not RegSettings.SaveBoolToReg("ShowWindowOnFail", chkShowWindowFail.IsChecked.Value) Then
                    Status = False
                End If

                ' AutoStart is left untouched unless auto-start is permitted.
                If m_AllowAutoStart Then
                    If Not RegSettings.SaveBoolToReg("AutoStart", chkAutoStart.IsChecked.Value) Then
                        Status = False
                    End If
                End If

                If Not Status Then SaveError = True

            End If

        Catch ex As Exception

            Status = False
            SaveError = True
            Trace.WriteLine(ex.ToString)

        Finally

            ' Running in Finally clears the flag and restores the cursor even after an exception,
            ' so later saves are not blocked.
            m_Active = False
            Cursor = Cursors.Arrow

            If SaveError Then
                MsgBox("Errors occurred and all settings could not be saved.", vbOKOnly Or vbExclamation, "Error")
            End If

        End Try

        Return Status

    End Function

    ''' ********************************************************************************************
    ''' <summary>
    ''' Save settings and close window
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' ********************************************************************************************
    Private Async Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click

        Try

            If Not m_Active Then

                ' A failed verification or save leaves DialogResult unset, so the window stays
                ' open.
                If VerifyData(True, True, True, True, m_AllowVAlert, m_AllowMQTT) Then

                    If Await SaveSettings() Then

                        DialogResult = True

                    End If

                End If

            End If

        Catch ex As Exception

            ' An Async Sub has no caller to receive exceptions, so they are only traced here.
            Trace.WriteLine(ex.ToString)

        End Try

    End Sub

End Class
