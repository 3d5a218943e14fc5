' Handles the main window's settings-area buttons: changing the password, resetting relays, saving
' the configuration to a file, opening the settings panel and opening the network adapter list.
' Every handler is an Async Sub guarded by the shared m_Active flag, so only one of these
' operations runs at a time. Each one calls the service through m_Proxy and passes every result to
' HandleProxyResult, repeating the call until that returns True. A usable result is handed to a
' modal dialog owned by this window. Finally blocks clear m_Active, and all but the relay reset
' also restore the arrow cursor, so the buttons unlock even after an exception has been traced.
Option Explicit On
Option Strict On

Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Client.Proxy.ProxySupport
Imports StatusMonitor.Contracts
Imports StatusMonitor.Settings

Partial Friend Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Requires a Valid password answer, then fetches the secure settings and passes them, with the
    ''' current server params and the proxy, to SetPasswordWindow.
    ''' </summary>
    Private Async Sub cmdPassword_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPassword.Click
        ' An Async Sub gives control back to the dispatcher at each Await, so without this check a
        ' second click could start a parallel run.
        If m_Active Then
            Return
        End If

        Try
            '-----
            'Signal user interface is in use and clear selected items
            '-----
            m_Active = True
            lstMain.SelectedItem = Nothing

            'Get the passwords
            Dim password = Await m_Proxy.CheckPasswordAsync(Me, True)
            ' Any answer other than Valid ends the handler here; the Finally block still runs, so
            ' m_Active is cleared.
            If password <> ProxySupport.PasswordResults.Valid Then
                Return
            End If

            Dim handled As Boolean
            ' HandleProxyResult returning False repeats the request; once it returns True, the
            ' loop ends whether or not a dialog was shown.
            Do Until handled
                'Get the secure settings
                Me.Cursor = Cursors.Wait
                Dim result = Await m_Proxy.GetSecureSettingsAsync()
                handled = m_Proxy.HandleProxyResult(Me, result)

                ' The dialog opens only when the result was handled, succeeded and carries data; a
                ' handled failure simply ends the loop.
                If handled And (result.Success) And (result.Item IsNot Nothing) Then
                    'Get the server params
                    Dim params As Settings.ServerParams = m_State.GetServerParams

                    'Validate new password
                    Dim newPassword As New SetPasswordWindow
                    newPassword.Owner = Me
                    newPassword.Proxy = m_Proxy
                    newPassword.SecureVals = result.Item
                    newPassword.Params = params
                    newPassword.ShowDialog()
                End If
            Loop

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the relay reset until HandleProxyResult accepts the result; the cursor is not
    ''' changed here, so Finally only clears m_Active.
    ''' </summary>
    Private Async Sub cmdResetRelays_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdResetRelays.Click
        If m_Active Then
            Return
        End If

        Try
            '-----
            'Signal user interface is in use
            '-----
            m_Active = True

            'Reset the relays
            Do
                Dim result = Await m_Proxy.ResetRelayAsync
                If m_Proxy.HandleProxyResult(Me, result) Then Exit Do
            Loop


        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user choose an .ini target, rejects files the service reports as reserved, then
    ''' asks the service to download its config to that path.
    ''' </summary>
    Private Async Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSave.Click
        If m_Active Then
            Return
        End If

        Try
            '-----
            'Signal user interface is in use
            '-----
            m_Active = True

            '-----
            'Ask the user to identify the target file, cancel when the dialog is dismissed
            '-----
            Dim fileName As String = ""
            Dim canceled As Boolean = False

            'Setup the file dialog
            Dim diag As New System.Windows.Forms.SaveFileDialog
            diag.Filter = "Status Monitor Files (.ini)|*.ini"
            diag.Title = "Save As"

            'Loop while things are invalid
            While (canceled = False) And (fileName.Length = 0)
                'Set base filename
                fileName = ""
                ' Clears the dialog so each retry after a rejected file opens with no preselected
                ' name.
                diag.FileName = ""

                'Ask user for filename
                If diag.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
                    ' Dismissing the dialog cancels the whole save; no download is requested.
                    canceled = True
                    Exit While
                End If

                'Save filename
                fileName = diag.FileName
                ' An empty name is treated as a cancel, which also guarantees that the outer While
                ' loop ends.
                If fileName.Length = 0 Then
                    canceled = True
                    Exit While
                End If

                'Check filename is valid
                Do
                    Me.Cursor = Cursors.Wait
                    ' Unhandled results repeat the check for the same file name without reopening
                    ' the dialog.
                    Dim result = Await m_Proxy.CheckReservedFileAsync(fileName)
                    If m_Proxy.HandleProxyResult(Me, result) = False Then Continue Do

                    ' A failed check aborts the save. A reserved file (Item True) clears fileName
                    ' with canceled still False, so the outer loop reopens the dialog. For
                    ' example, if the user picks a file the tool uses, the warning appears and the
                    ' Save As dialog is shown again.
                    If result.Success = False Then
                        fileName = ""
                        canceled = True

                    ElseIf result.Item = True Then
                        fileName = ""
                        MsgBox("The selected file is used by the tool and cannot be overwritten.", MsgBoxStyle.Exclamation, "Invalid File")
                    End If
                    ' Leaves after one handled check; the outer While then decides whether to ask
                    ' again.
                    Exit Do
                Loop
            End While

            'Download the config from the service
            If (canceled) OrElse (fileName.Length <= 0) Then Return
            Do
                Me.Cursor = Cursors.Wait
                ' A new token source is created for each attempt, and its token is passed with the
                ' file name to the download request.
                Dim pending As New System.Threading.CancellationTokenSource
                Dim result = Await m_Proxy.RequestConfigDownloadAsync(fileName, pending.Token)
                If m_Proxy.HandleProxyResult(Me, result) Then Exit Do
            Loop

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Shows the settings panel. A Valid password loads the server settings and allows global
    ''' edits; Ignore opens the panel with no settings and no global edits.
    ''' </summary>
    Private Async Sub cmdSettings_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSettings.Click
        Dim allSettings As Settings.ServerSettings = Nothing
        If m_Active Then
            Return
        End If

        Try
            '-----
            'Signal user interface is in use and clear selected items
            '-----
            m_Active = True
            Dim showPanel As Boolean = False
            Dim allowGlobal As Boolean = False
            lstMain.SelectedItem = Nothing

            'Get the password
            Dim response As ProxySupport.PasswordResults = Await m_Proxy.CheckPasswordAsync(Me, False, True)
            Select Case response
                Case PasswordResults.Valid, PasswordResults.Ignore
                    'Get the settings
                    If response = ProxySupport.PasswordResults.Ignore Then
                        ' On Ignore, the service is not queried and the panel gets Nothing for
                        ' AllSettings.
                        showPanel = True
                        allowGlobal = False
                        allSettings = Nothing
                    Else
                        Dim handled As Boolean
                        ' Retries until the result is handled; a handled but failed or empty
                        ' result leaves showPanel False.
                        Do Until handled
                            Me.Cursor = Cursors.Wait
                            Dim result = Await m_Proxy.GetServerSettingsAsync()
                            handled = m_Proxy.HandleProxyResult(Me, result)
                            If handled And (result.Success) And (result.Item IsNot Nothing) Then
                                showPanel = True
                                allowGlobal = True
                                allSettings = result.Item
                            End If
                        Loop
                    End If

                    If showPanel Then
                        'Get the server params
                        Dim params As Settings.ServerParams = m_State.GetServerParams

                        'Show the settings panel
                        Dim view As New SettingsWindow()
                        view.AllowGlobal = allowGlobal
                        view.AllSettings = allSettings
                        view.Params = params
                        view.Proxy = m_Proxy
                        view.StateManager = m_State
                        view.Owner = Me
                        view.ShowDialog()
                        ' After the modal panel closes, the button states are refreshed, unless
                        ' m_Closed was set while the panel was open.
                        If m_Closed = False Then SetAvailableButtons()
                    End If

            End Select

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub

    ''' <summary>
    ''' Behind a password check, fetches the network interface list and opens NetworkWindow with it
    ''' and the proxy.
    ''' </summary>
    Private Async Sub LinkAdapter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_Active Then
            Return
        End If

        Try
            '-----
            'Signal user interface is in use
            '-----
            m_Active = True

            'Get the password
            Dim response = Await m_Proxy.CheckPasswordAsync(Me)
            ' CheckPasswordAsync is called here without the extra flags passed by the other
            ' handlers; only Valid proceeds.
            If response = ProxySupport.PasswordResults.Valid Then
                Dim handled As Boolean
                Do Until handled
                    Me.Cursor = Cursors.Wait
                    Dim result = Await m_Proxy.GetNetInterfacesAsync
                    handled = m_Proxy.HandleProxyResult(Me, result)
                    ' As in the other handlers, the window opens only for a handled, successful,
                    ' non-empty result.
                    If handled And (result.Success) And (result.Item IsNot Nothing) Then
                        Dim view As New NetworkWindow
                        view.Owner = Me
                        view.Proxy = m_Proxy
                        view.NetList = result.Item
                        view.ShowDialog()
                    End If
                Loop
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

End Class
