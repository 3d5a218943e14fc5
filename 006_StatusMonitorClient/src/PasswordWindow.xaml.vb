''' <summary>
''' A modal password prompt whose result the caller reads from EnteredPassword once the dialog
''' closes. DialogResult False means Cancel. DialogResult True with an empty EnteredPassword means
''' Ignore, and True with text means OK. AllowIgnore must be set before the window loads, because
''' the Loaded handler reads it to pick the message and to show or hide the Ignore button. The OK
''' button is enabled only while the password box holds text.
''' </summary>
Class PasswordWindow
    ''' <summary>
    ''' Stays empty unless OK accepts non-empty text, because load, Cancel and Ignore all reset it.
    ''' </summary>
    Private m_EnteredPassword As String = ""
    Public Property AllowIgnore As Boolean = False

    Private Sub PasswordWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If AllowIgnore Then
                txtMessage.Text = "Please enter the password to make changes or click 'Ignore' to continue with limited functionality."
                cmdIgnore.Visibility = Windows.Visibility.Visible
            Else
                txtMessage.Text = "Please enter the password to make changes."
                cmdIgnore.Visibility = Windows.Visibility.Collapsed
            End If

            ' With no owner the window centres on the screen; with an owner the startup location
            ' is left unchanged.
            If Me.Owner Is Nothing Then
                Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' Sits in Finally so the password is cleared even if the message or button setup
            ' throws.
            m_EnteredPassword = ""
        End Try

    End Sub

    Public ReadOnly Property EnteredPassword() As String
        Get
            Return m_EnteredPassword
        End Get
    End Property

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Try
            m_EnteredPassword = ""
            Me.DialogResult = False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdIgnore_Click(sender As Object, e As RoutedEventArgs) Handles cmdIgnore.Click
        Try
            m_EnteredPassword = ""
            ' Ignore still reports True, so callers can tell it from OK only by the empty
            ' EnteredPassword.
            Me.DialogResult = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Try
            Dim temp As String = txtPassword.Password

            ' Guards against an empty password even though PasswordChanged normally keeps OK
            ' disabled; the window stays open after the warning.
            If temp.Length = 0 Then
                MsgBox("A password is required.", MsgBoxStyle.Exclamation, "Invalid Password")
            Else
                m_EnteredPassword = temp
                Me.DialogResult = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles txtPassword.PasswordChanged
        Try
            cmdOK.IsEnabled = (txtPassword.Password.Length > 0)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

End Class
