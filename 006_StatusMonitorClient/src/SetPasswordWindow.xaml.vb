' Shows a WPF dialog for editing the secure settings: the protect-local and allow-remote flags, a
' shared password and a remote port override. Loaded fills the controls from SecureVals, with
' m_IgnoreClicks set so the password boxes being filled in code do not count as user edits.
' Checkbox changes call SetupControls, which enables or disables the dependent fields. OK runs
' SaveChanges, which validates the input, asks for confirmation and sends the values through
' Proxy. m_Active blocks Cancel, OK and closing while a save is running.
Imports System.Windows
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Settings
Imports StatusMonitor.Support

Friend Class SetPasswordWindow

    ''' <summary>
    ''' Placeholder put in both password boxes when a current password already exists. It is never
    ''' saved, because an unedited box leaves m_PasswordChanged False and that path sends an empty
    ''' password with UseCurrent set.
    ''' </summary>
    Private USE_CURRENT_TAG As String = "[UseCurrent]"
    ''' <summary>
    ''' True only while SaveChanges runs; Closing, Cancel and OK all check it to prevent overlapping
    ''' saves or closing mid-save.
    ''' </summary>
    Private m_Active As Boolean
    ''' <summary>
    ''' Set during Loaded so the PasswordChanged events raised by SetupForm filling the boxes are
    ''' not treated as edits.
    ''' </summary>
    Private m_IgnoreClicks As Boolean
    ''' <summary>
    ''' Set by the first user edit to either password box; SaveChanges uses it to choose between
    ''' keeping the current password and validating a new one.
    ''' </summary>
    Private m_PasswordChanged As Boolean

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The caller must set Proxy and SecureVals before the window loads, or SetupForm disables OK;
    ''' Params falls back to defaults in Loaded.
    ''' </summary>
    Public Property Proxy As ClientProxy = Nothing
    Public Property Params As ServerParams = Nothing
    Public Property SecureVals As SecureSettings = Nothing

    Private Sub SetPasswordWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            m_IgnoreClicks = True
            If Params Is Nothing Then
                Params = New ServerParams
                Params.InitDefaults()
            End If
            SetupForm()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' Flags are reset in Finally so the dialog starts idle and unedited even if SetupForm
            ' threw.
            m_PasswordChanged = False
            m_IgnoreClicks = False
            m_Active = False
        End Try
    End Sub

    Private Sub SetPasswordWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' Cancels any close attempt while a save is running, including the title-bar close
            ' button.
            If m_Active Then e.Cancel = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Try
            If m_Active Then Exit Sub
            DialogResult = False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub CheckStateChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkProtectLocal.Checked, chkProtectLocal.Unchecked, chkAllowRemote.Checked, chkAllowRemote.Unchecked
        Try
            SetupControls()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub txtRemotePort_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtRemotePort.PreviewKeyDown
        Try
            ' Space is rejected at the key level so that, together with the digit filter below,
            ' the port box accepts only digits.
            If e.Key = Input.Key.Space Then e.Handled = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtRemotePort_PreviewTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles txtRemotePort.PreviewTextInput
        Try
            If Not Validation.IsDigitString(e.Text) Then e.Handled = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtPassword1_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtPassword1.GotFocus
        Try
            ' Selecting all lets typing replace the placeholder instead of appending to it.
            txtPassword1.SelectAll()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub txtPassword2_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtPassword2.GotFocus
        Try
            txtPassword2.SelectAll()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub txtPassword1_PasswordChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtPassword1.PasswordChanged
        Try
            ' The first real edit to either box clears the other one, so the placeholder can't be
            ' left in one box and compared against a new password. Clearing the other box raises
            ' its PasswordChanged, but m_PasswordChanged is already True, so that event does
            ' nothing.
            If Not m_IgnoreClicks AndAlso Not m_PasswordChanged Then
                m_PasswordChanged = True
                txtPassword2.Password = ""
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub txtPassword2_PasswordChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtPassword2.PasswordChanged
        Try
            If Not m_IgnoreClicks AndAlso Not m_PasswordChanged Then
                m_PasswordChanged = True
                txtPassword1.Password = ""
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SetupControls()
        Try
            Dim enabled As Boolean
            ' Passwords apply when either protection is on; the port field applies only when
            ' remote access is allowed.
            enabled = (chkProtectLocal.IsChecked OrElse chkAllowRemote.IsChecked)
            lblPassword1.IsEnabled = enabled
            lblPassword2.IsEnabled = enabled
            txtPassword1.IsEnabled = enabled
            txtPassword2.IsEnabled = enabled
            enabled = chkAllowRemote.IsChecked
            lblRemotePort.IsEnabled = enabled
            txtRemotePort.IsEnabled = enabled
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Function SetupForm() As Boolean
        Try
            Dim result As Boolean = True
            Dim maxLength As Integer

            ' MaxLength is the digit count of the largest port, e.g. a five-digit maximum gives 5.
            maxLength = CStr(PortRange.MAX_PORT).Length
            txtRemotePort.MaxLength = maxLength

            ' Without a proxy or settings there is nothing to save, so OK is disabled and the
            ' controls keep their defaults.
            If Proxy Is Nothing Or SecureVals Is Nothing Then
                result = False
                cmdOK.IsEnabled = False
            Else
                chkProtectLocal.IsChecked = SecureVals.ProtectLocal
                chkAllowRemote.IsChecked = SecureVals.AllowRemote
                If SecureVals.UseCurrent Then
                    txtPassword1.Password = USE_CURRENT_TAG
                    txtPassword2.Password = USE_CURRENT_TAG
                End If
                ' A positive override is shown in the box. If it differs from a known default,
                ' e.g. override 9000 with default 8000, the label adds "( default 8000 )".
                If SecureVals.RemotePortOverride > 0 Then
                    txtRemotePort.Text = SecureVals.RemotePortOverride
                    Dim defPort = SecureVals.RemotePortDefault
                    If defPort > 0 AndAlso SecureVals.RemotePortOverride <> defPort Then lblRemotePort.Content = "Remote Access Port:" & vbNewLine & "( default " & defPort & " )"
                Else
                    If SecureVals.RemotePortDefault > 0 Then
                        txtRemotePort.Text = SecureVals.RemotePortDefault
                    Else
                        txtRemotePort.Text = ""
                    End If
                End If
            End If
            Return result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            ' Runs even after an exception, so the enabled states always match the checkboxes.
            SetupControls()
        End Try
    End Function

    Private Async Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        Try
            If m_Active Then Exit Sub
            ' DialogResult is set only on success; setting it closes the window, and m_Active is
            ' already False by then, so Closing allows it.
            If Await SaveChanges() Then DialogResult = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Async Function SaveChanges() As Task(Of Boolean)
        Dim msg As String = ""
        Dim okToSave As Boolean
        Dim forceShutdown As Boolean
        Dim internalChange As Boolean
        Dim result As Boolean
        Dim saveResult As ProxyResult

        msg = ""
        Dim remotePortStr As String = ""
        Dim passwd1 As String = ""
        Dim passwd2 As String = ""
        If m_Active Then Exit Function

        Try
            m_Active = True

            Dim newVals As New SecureSettings()
            newVals.ProtectLocal = chkProtectLocal.IsChecked
            newVals.AllowRemote = chkAllowRemote.IsChecked
            newVals.RemotePortDefault = SecureVals.RemotePortDefault

            passwd1 = txtPassword1.Password
            passwd2 = txtPassword2.Password

            If newVals.ProtectLocal Or newVals.AllowRemote Then
                ' With the password untouched, the current one is kept. If there is none
                ' (UseCurrent False), the boxes were never filled, so an error is shown.
                If Not m_PasswordChanged Then
                    newVals.UseCurrent = True
                    newVals.Password = ""
                    If Not SecureVals.UseCurrent Then
                        If passwd1.Length = 0 Or passwd2.Length = 0 Then
                            msg = "A valid password must be entered."
                            MsgBox(msg, MsgBoxStyle.Exclamation, "Invalid Password")
                            txtPassword1.Focus()
                        End If
                    End If
                Else
                    ' A new password must be non-empty in both boxes, match exactly with a
                    ' case-sensitive comparison, and meet Secure_MinPasswdLen. For example, with a
                    ' minimum of 8, "abc12" is rejected. Any message set here stops every later
                    ' step.
                    newVals.UseCurrent = False
                    If passwd1.Length = 0 Or passwd2.Length = 0 Then
                        msg = "A valid password must be entered."
                        MsgBox(msg, MsgBoxStyle.Exclamation, "Invalid Password")
                        txtPassword1.Focus()
                    ElseIf StrComp(passwd1, passwd2, CompareMethod.Binary) <> 0 Then
                        msg = "The entered passwords do not match."
                        MsgBox(msg, MsgBoxStyle.Exclamation, "Invalid Password")
                        txtPassword1.Focus()
                    ElseIf passwd1.Length < Params.Secure_MinPasswdLen Then
                        msg = "A minimum password length of " & Params.Secure_MinPasswdLen & " is required."
                        MsgBox(msg, MsgBoxStyle.Exclamation, "Invalid Password")
                        txtPassword1.Focus()
                    Else
                        newVals.Password = passwd1
                    End If
                End If
            End If

            ' The remote port is parsed only if the password checks passed.
            If msg.Length = 0 Then
                remotePortStr = Trim(txtRemotePort.Text)
                If String.IsNullOrWhiteSpace(remotePortStr) Then
                    newVals.RemotePortOverride = 0
                Else
                    Dim validator As New PortRange(True)
                    If validator.ValidPortString(remotePortStr) Then
                        Dim rport = CInt(remotePortStr)
                        ' A port equal to the default is stored as 0 so that no override is
                        ' recorded. For example, with default 8000, entering 8000 saves 0 and
                        ' entering 9000 saves 9000.
                        If rport = SecureVals.RemotePortDefault Then
                            newVals.RemotePortOverride = 0
                        Else
                            newVals.RemotePortOverride = rport
                        End If
                    Else
                        ' An invalid port is an error only when remote access is on; otherwise the
                        ' previous override is kept unchanged.
                        If newVals.AllowRemote Then
                            msg = "A valid Remote Access Port must be entered."
                            MsgBox(msg, MsgBoxStyle.Exclamation, "Invalid Port")
                        Else
                            newVals.RemotePortOverride = SecureVals.RemotePortOverride
                        End If
                    End If
                End If
            End If

            If msg.Length = 0 Then
                okToSave = True
                ' Turning remote access off while connected remotely needs confirmation.
                ' forceShutdown is set whatever the answer, which also skips the second prompt
                ' below.
                If Not newVals.AllowRemote AndAlso Proxy.IsRemote Then
                    msg = "WARNING : Disabling remote connections will cause this tool to disconnect.  Do you want to continue?"
                    Dim btn = MsgBox(msg, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Exclamation, "Force Disconnect")
                    forceShutdown = True
                    If btn <> MsgBoxResult.Yes Then okToSave = False
                End If
            End If

            ' Other remote-access changes also need confirmation; only a remote connection leads
            ' to shutting the application down after saving.
            If okToSave AndAlso Not forceShutdown AndAlso Not newVals.RemoteEquals(SecureVals) Then
                If Proxy.IsRemote Then
                    msg = "WARNING : Changing remote access will cause this tool to disconnect.  Do you want to continue?"
                    forceShutdown = True
                Else
                    msg = "Changing remote access may cause this tool to disconnect while settings are applied.  Do you want to continue?"
                End If
                Dim btn = MsgBox(msg, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Exclamation, "Change Settings")
                If btn <> MsgBoxResult.Yes Then okToSave = False
            End If

            If okToSave Then
                ' Unchanged settings count as success without contacting the server.
                If newVals.Equals(SecureVals) Then
                    result = True
                Else
                    ' Sends the same values again until HandleProxyResult returns True. Success
                    ' needs both that result and saveResult.Success, and a forced shutdown happens
                    ' only after a successful save.
                    Do While Not internalChange
                        saveResult = Await Proxy.SetSecureSettingsAsync(newVals)
                        internalChange = Proxy.HandleProxyResult(Me, saveResult)
                        If internalChange And saveResult.Success Then
                            result = True
                            If forceShutdown Then Application.Current.Shutdown()
                        End If
                    Loop
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' Clears the busy flag and restores the cursor on every exit path.
            m_Active = False
            Cursor = Input.Cursors.Arrow
        End Try

        ' The result stays False after a validation error, a declined prompt, an unsuccessful save
        ' or an exception.
        Return result
    End Function

End Class
