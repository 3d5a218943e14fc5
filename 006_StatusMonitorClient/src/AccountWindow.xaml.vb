' A modal dialog that collects a domain, user name and password and hands them back through the
' Account property. A caller may preset Account so the fields are prefilled when the window loads.
' OK builds a new NetworkCredential only after VerifyData passes, while Cancel sets Account to
' Nothing. Both set DialogResult, which closes the window, so the caller should read Account after
' ShowDialog returns.
Partial Class AccountWindow

    Private _Account As Net.NetworkCredential = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Public Properties"

    Public Property Account As Net.NetworkCredential
        Get
            Return _Account
        End Get
        Set(ByVal value As Net.NetworkCredential)
            _Account = value
        End Set
    End Property

#End Region

#Region "Window Events"

    Private Sub AccountWindow_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            Me.Title = My.Application.Info.Title
            ' With a preset account, the password is selected and focused so that typing replaces
            ' it.
            If Account Is Nothing Then
                txtDomain.Focus()
            Else
                txtDomain.Text = Account.Domain
                txtUserName.Text = Account.UserName
                txtPassword.Password = Account.Password
                txtPassword.SelectAll()
                txtPassword.Focus()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdCancel.Click
        Try
            Account = Nothing                                           'signal to calling function that account not set
            DialogResult = False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdOK.Click
        Try
            ' If validation fails, DialogResult stays unset and the window stays open; VerifyData
            ' has already shown the reason.
            If VerifyData() Then
                Dim NewAcount As New Net.NetworkCredential(UserName:=txtUserName.Text, Password:=txtPassword.Password, Domain:=txtDomain.Text)
                Account = NewAcount                                     'signal to calling function that account has been set
                DialogResult = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

#End Region

#Region "Utility Functions"

    ''' <summary>
    ''' Validates controls and notifies user of invalid data.
    ''' </summary>
    ''' <returns>Boolean indicating if all data valid (true) or not (false)</returns>
    Private Function VerifyData() As Boolean

        ' Each check runs only while ErrMsg is still empty, so the first failure stops the rest
        ' and the user sees one message. The password is not checked, so an empty one is accepted.
        Dim ErrMsg As String = ""
        Dim Answer As String
        Dim Verified As Boolean = False

        Try

            'domain
            If ErrMsg.Length = 0 Then
                Answer = Trim(txtDomain.Text)
                If Answer.Length = 0 Then
                    ErrMsg = "A valid domain is required."
                Else
                    ' The trimmed value is written back so the credential built in cmdOK_Click has
                    ' no surrounding spaces; for example, " corp " becomes "corp".
                    txtDomain.Text = Answer
                End If
            End If

            'user name
            If ErrMsg.Length = 0 Then
                Answer = Trim(txtUserName.Text)
                If Answer.Length = 0 Then
                    ErrMsg = "A valid user name is required."
                Else
                    txtUserName.Text = Answer
                End If
            End If

            If ErrMsg.Length = 0 Then
                Verified = True
            End If

            Return Verified

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            Return False
        Finally
            ' Finally also runs after the Return, so any unverified outcome shows a message,
            ' including an exception. A generic text is used when no specific error was recorded.
            If Not Verified Then
                If ErrMsg.Length = 0 Then ErrMsg = "The settings for the Windows account could not be verified."
                MsgBox(ErrMsg, MsgBoxStyle.Exclamation, "Invalid Account")
            End If
        End Try

    End Function

#End Region

End Class
