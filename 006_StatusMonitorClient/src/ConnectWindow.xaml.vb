' A connection dialog that checks the host, port and password the user enters, remembers host and
' port in the registry, and runs the connection attempt on a background thread so the window stays
' responsive. The background attempt calls the proxy's StartSession in a loop. When Windows denies
' access, it asks the user for a Windows account through the UI dispatcher and tries again. The
' result comes back through ConnectComplete to ConnectFinalize, which switches to the UI thread
' and either closes the dialog or reports the failure. The caller must assign Proxy before the
' user clicks Connect. m_Connecting and m_Account are the state shared between the UI thread and
' the background attempt.
Imports System.Net
Imports System.ComponentModel
Imports StatusMonitor.Support
Imports StatusMonitor.Contracts
Imports StatusMonitor.Client.Proxy

Friend Class ConnectWindow

#Region " Private Members "

    ''' <summary>
    ''' True from SetActive until SetNotActive; while set, closing, cancelling and further Connect
    ''' clicks are ignored.
    ''' </summary>
    Private m_Connecting As Boolean = False
    ''' <summary>
    ''' Once set, it is never cleared, so the registry fallback account is only tried on the first
    ''' Windows denial in the life of this window.
    ''' </summary>
    Private m_AskedAccount As Boolean = False

    ''' <summary>
    ''' Checked by VerifyData; a Nothing proxy fails verification before any connection is tried.
    ''' </summary>
    Private m_Proxy As ClientProxy = Nothing
    ''' <summary>
    ''' Written on the UI thread and read on the background thread. It survives between attempts,
    ''' and AddressChanged and several failure codes in ConnectFinalize clear it.
    ''' </summary>
    Private m_Account As NetworkCredential = Nothing

#End Region

#Region " Constructors "

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region " Event Handlers "

    Private Sub ConnectWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try

            ' Restores the host and port that cmdConnect_Click saved. The port falls back to the
            ' endpoint's default, or to an empty box when that default is not positive, e.g. 0
            ' gives "".
            Me.txtHost.Text = RegSettings.GetStringFromReg("LastRemoteHost", "")
            Dim DefPort As Integer = SessionInfo.GetDefaultRemotePort("MonitorTcpEndpoint")
            Dim DefPortStr As String = If((DefPort > 0), CStr(DefPort), "")
            Me.txtPort.Text = RegSettings.GetStringFromReg("LastRemotePort", DefPortStr)

            ' Set focus to the first individual element missing correct data
            If Me.txtHost.Text.Length = 0 Then
                Me.txtHost.Focus()
            ElseIf Me.txtPort.Text.Length = 0 Then
                Me.txtPort.Focus()
            ElseIf Me.txtPassword.Password.Length = 0 Then
                Me.txtPassword.Focus()
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Sub ConnectWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Try

            ' Keeps the window open until ConnectFinalize has run SetNotActive, so the pending
            ' result always finds the window still open.
            If m_Connecting Then
                e.Cancel = True
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Must be assigned before the dialog is shown. After a successful connect the caller reads the
    ''' same proxy instance back.
    ''' </summary>
    Public Property Proxy() As ClientProxy
        Get
            Return (m_Proxy)
        End Get
        Set(value As ClientProxy)
            m_Proxy = value
        End Set
    End Property

#End Region

#Region " GUI Event Handlers "

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click

        Try

            ' Don't allow cancel while connection is in progress
            If Not m_Connecting Then
                ' Setting DialogResult closes a window shown with ShowDialog, returning False to
                ' the caller.
                DialogResult = False
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Private Sub cmdConnect_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdConnect.Click

        Dim RemoteHost As String, RemotePort As String, Password As String, AR As IAsyncResult = Nothing
        Dim si As SessionInfo

        Try

            ' Only allow one connection attempt at a time
            If m_Connecting Then Return

            ' Verify the host, port, and password are valid
            If VerifyData() = False Then Return

            ' Save the network information entered into the form
            RemoteHost = txtHost.Text
            RemotePort = txtPort.Text
            Password = txtPassword.Password

            ' Verify the connection settings contain enough information to attempt a connection
            si = New SessionInfo()
            ' CInt cannot fail here because VerifyData has already rewritten the port box as a
            ' plain integer. If SetRemoteEndpoint rejects the values, nothing is saved to the
            ' registry.
            If si.SetRemoteEndpoint("MonitorTcpEndpoint", RemoteHost, CInt(RemotePort)) = False Then
                MsgBox("System Error : Invalid Remote Connection settings", MsgBoxStyle.Exclamation, "Error")
                Return
            End If
            ' Saved before the attempt starts, so host and port are remembered even when the
            ' connection later fails.
            RegSettings.SaveStringToReg("LastRemoteHost", RemoteHost)
            RegSettings.SaveStringToReg("LastRemotePort", RemotePort)

            Try
                ' Spin out to a background thread to connect to the remote system
                SetActive()
                ' SetActive runs first so m_Connecting is already True before the background call
                ' can finish. ConnectComplete is called on a pool thread when ConnectClient
                ' returns.
                AR = (New ConnectClientDelegate(AddressOf ConnectClient)).BeginInvoke(si, Password, AddressOf ConnectComplete, Nothing)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' AR is still Nothing only if BeginInvoke threw, so the UI must be re-enabled here
                ' because ConnectComplete will never run.
                If AR Is Nothing Then
                    ' If the connection was not initiated, make sure that notifications are enabled.
                    SetNotActive()
                    MsgBox("System Error : Connection could not be initialized.", MsgBoxStyle.Exclamation, "Error")
                End If
            End Try

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region

#Region " GUI Updates "

    ''' <summary>
    ''' Any edit to host or port drops the remembered account. This also fires when VerifyData's
    ''' trimming changes the text, e.g. " server" becoming "server".
    ''' </summary>
    Private Sub AddressChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtHost.TextChanged, txtPort.TextChanged

        Try

            ' Forget the most recent account information if the server changes
            m_Account = Nothing

        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region " Client Connection "

    ''' <summary>
    ''' Signature used with BeginInvoke/EndInvoke to run ConnectClient off the UI thread.
    ''' </summary>
    Private Delegate Function ConnectClientDelegate(si As SessionInfo, Password As String) As ProxyResult(Of ConnectParams)

    ''' <summary>
    ''' Runs on the background thread. It repeats StartSession for as long as Windows denies access
    ''' and the user keeps supplying an account, then returns the last session result.
    ''' </summary>
    Private Function ConnectClient(si As SessionInfo, Password As String) As ProxyResult(Of ConnectParams)

        Dim lMainSuccess As Boolean, Result As New ProxyResult(Of ConnectParams)

        Try

            lMainSuccess = False
            Do Until lMainSuccess
                ' Specify account information if specified
                If m_Account Is Nothing Then
                    si.WinAccount = Nothing
                Else
                    ' A fresh credential is built from m_Account on each pass, so the session
                    ' never holds the field's own object.
                    si.WinAccount = New NetworkCredential(m_Account.UserName, m_Account.Password, m_Account.Domain)
                End If

                ' Specify the account and/or the password and start the session
                Dim SessionResult As ProxyResult(Of ConnectParams) = m_Proxy.StartSession(si, Password)
                Select Case SessionResult.Code
                    Case ProxySupport.ProxyCodes.Success
                        lMainSuccess = True
                        Result = SessionResult
                        ' Host, domain and user name are stored for the registry fallback used on
                        ' a later Windows denial. The Windows password is not stored.
                        RegSettings.SaveStringToReg("LastConnectHost", si.RemoteHost)
                        If si.WinAccount Is Nothing Then
                            RegSettings.SaveStringToReg("LastConnectDomain", "")
                            RegSettings.SaveStringToReg("LastConnectUser", "")
                        Else
                            RegSettings.SaveStringToReg("LastConnectDomain", si.WinAccount.Domain)
                            RegSettings.SaveStringToReg("LastConnectUser", si.WinAccount.UserName)
                        End If
                    Case ProxySupport.ProxyCodes.WindowsDenied
                        ' Access denied while connecting to the remote system.  Allow the user to re-enter account information.

                        ' Delay briefly before re-attempting.  Taking the service a little longer to initialize Windows security may cause
                        ' access to be denied by the service.
                        Threading.Thread.Sleep(800)

                        ' If no account information was entered last time, see if the last account used from the REGISTRY.  Use this if possible.
                        If m_Account Is Nothing And m_AskedAccount = False Then
                            ' Only the first denial with no account looks here. The fallback is
                            ' used only when the saved host matches case-insensitively and both
                            ' domain and user are present. It has a blank password, so it only
                            ' pre-fills the prompt.
                            Dim MostRecentHost As String = RegSettings.GetStringFromReg("LastConnectHost", "")
                            If String.IsNullOrWhiteSpace(MostRecentHost) = False Then
                                If StrComp(si.RemoteHost, MostRecentHost, CompareMethod.Text) = 0 Then
                                    Dim DomainV As String, UserV As String
                                    DomainV = RegSettings.GetStringFromReg("LastConnectDomain", "")
                                    UserV = RegSettings.GetStringFromReg("LastConnectUser", "")
                                    If String.IsNullOrWhiteSpace(DomainV) = False And String.IsNullOrWhiteSpace(UserV) = False Then
                                        m_Account = New NetworkCredential(UserV, "", DomainV)
                                    End If
                                End If
                            End If
                        End If

                        ' Display a window to get window login information
                        m_AskedAccount = True
                        ' Dispatcher.Invoke blocks this thread until the prompt closes on the UI
                        ' thread. A cancelled prompt yields Nothing, which ends the loop below
                        ' with the WindowsDenied result.
                        m_Account = CType(System.Windows.Application.Current.Dispatcher.Invoke((New PromptForWindowsLoginDelegate(AddressOf PromptForWindowsLogin)), Windows.Threading.DispatcherPriority.Normal, m_Account), NetworkCredential)
                        If m_Account Is Nothing Then
                            lMainSuccess = True
                            Result = SessionResult
                        End If
                    ' Any code other than Success or WindowsDenied ends the loop and returns that
                    ' result unchanged.
                    Case Else
                        ' Any other error is fatal.
                        lMainSuccess = True
                        Result = SessionResult
                End Select
            Loop

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        ' If an exception escaped the loop, this is the default ProxyResult created at the top.
        Return (Result)

    End Function

    ''' <summary>
    ''' The cast to AsyncResult recovers the delegate that BeginInvoke was called on, so EndInvoke
    ''' can collect its return value. The Finally block makes sure ConnectFinalize runs even when
    ''' Result stays Nothing.
    ''' </summary>
    Private Sub ConnectComplete(ar As IAsyncResult)

        Dim Result As ProxyResult(Of ConnectParams) = Nothing

        Try

            ' Complete the command and dispose of the completion object
            If ar IsNot Nothing Then
                Result = CType(CType(ar, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, ConnectClientDelegate).EndInvoke(ar)
                ' EndInvoke has already completed the call, so the wait handle is no longer
                ' needed.
                ar.AsyncWaitHandle.Close()
                ar.AsyncWaitHandle.Dispose()
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ConnectFinalize(Result)
        End Try

    End Sub

    Private Delegate Sub ConnectFinalizeDelegate(Result As ProxyResult(Of ConnectParams))
    ''' <summary>
    ''' Called first on the pool thread from ConnectComplete, it re-queues itself to the UI thread
    ''' before touching any controls.
    ''' </summary>
    Private Sub ConnectFinalize(Result As ProxyResult(Of ConnectParams))

        Dim lMsg As String

        Try

            ' Verify that the shutdown call is occurring on the same thread as when invoked
            If Dispatcher.CheckAccess() = False Then
                Dispatcher.BeginInvoke(New ConnectFinalizeDelegate(AddressOf ConnectFinalize), Windows.Threading.DispatcherPriority.Normal, Result)
                Return
            End If

            ' Clean up the connection state
            SetNotActive()
            ' A missing result is replaced with a default one, so the Select below still picks a
            ' case from its Code.
            If Result Is Nothing Then Result = New ProxyResult(Of ConnectParams)

            Select Case Result.Code

                Case ProxySupport.ProxyCodes.Success
                    ' Closes the dialog with True; the connected session is reached through Proxy.
                    DialogResult = True
                    Return

                ' Reaching here means the user cancelled the account prompt. The account is
                ' dropped and no message is shown.
                Case ProxySupport.ProxyCodes.WindowsDenied
                    m_Account = Nothing
                    Return

                ' The account is kept, so only the service password needs re-entering before the
                ' next attempt.
                Case ProxySupport.ProxyCodes.ServiceDenied
                    lMsg = "Invalid password.  The connection has been rejected."
                    MsgBox(lMsg, vbExclamation, "Access Denied")
                    txtPassword.SelectAll()
                    txtPassword.Focus()
                    Return

                ' m_Account is left unchanged for this code.
                Case ProxySupport.ProxyCodes.RemoteDenied
                    lMsg = "The requested host does not allow remote connections."
                    MsgBox(lMsg, vbExclamation, "Access Denied")
                    Return

                ' Clears the account so the next attempt starts again without Windows credentials.
                Case ProxySupport.ProxyCodes.NotFound
                    m_Account = Nothing
                    lMsg = "The connection could not be completed.  Please ensure that the monitor service is running on the requested host and port and that remote sessions are allowed."
                    MsgBox(lMsg, vbExclamation, "Service Not Found")

                ' The host's reported version is added only when the result carries one.
                Case ProxySupport.ProxyCodes.BadVersion
                    lMsg = "A newer version of the client is required to access this host."
                    If ((Result.Item IsNot Nothing) AndAlso (String.IsNullOrWhiteSpace(Result.Item.ServiceVersion) = False)) Then
                        lMsg &= vbCrLf & "(Detected Host Version=" & Result.Item.ServiceVersion & ")"
                    End If
                    MsgBox(lMsg, vbExclamation, "Invalid Version")

                Case ProxySupport.ProxyCodes.BadConfig
                    m_Account = Nothing
                    lMsg = "The connection could not be completed.  An invalid service configuration was detected."
                    MsgBox(lMsg, vbExclamation, "Invalid Configuration")

                Case Else
                    m_Account = Nothing
                    lMsg = "The connection could not be completed at this time"
                    MsgBox(lMsg, vbExclamation, "Connection Failed")

            End Select

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Displays a dialog box to request a Windows user account to use when connecting to a remote service.
    ''' </summary>
    Private Delegate Function PromptForWindowsLoginDelegate(CurrAccount As NetworkCredential) As NetworkCredential
    ''' <summary>
    ''' Runs on the UI thread through the dispatcher call in ConnectClient. It returns the dialog's
    ''' Account only when the dialog closed with True, and Nothing on cancel or error.
    ''' </summary>
    Private Function PromptForWindowsLogin(CurrAccount As NetworkCredential) As NetworkCredential

        Dim WinLoginW As AccountWindow

        Try

            ' Default sets the new account information blank
            PromptForWindowsLogin = Nothing

            ' Display the dialog to request account information
            WinLoginW = New AccountWindow()
            WinLoginW.Owner = Me
            ' Pre-fills the dialog with the account from the previous try or from the registry
            ' fallback.
            If CurrAccount IsNot Nothing Then WinLoginW.Account = CurrAccount
            WinLoginW.ShowDialog()
            If WinLoginW.DialogResult.HasValue Then
                If WinLoginW.DialogResult.GetValueOrDefault = True Then
                    PromptForWindowsLogin = WinLoginW.Account
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return (Nothing)
        End Try

    End Function

#End Region

#Region " State Management "

    ''' <summary>
    ''' SetActive and SetNotActive are always used as a pair around a connection attempt. They
    ''' toggle m_Connecting, the wait cursor and the control grid together.
    ''' </summary>
    Private Sub SetActive()
        Try
            m_Connecting = True
            Cursor = System.Windows.Input.Cursors.Wait
            grdControls.IsEnabled = False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SetNotActive()
        Try
            m_Connecting = False
            Cursor = System.Windows.Input.Cursors.Arrow
            grdControls.IsEnabled = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

#Region " Input Verification "

    ''' <summary>
    ''' Checks proxy, host, port and password in that order, and each check runs only if the earlier
    ''' ones passed, so only the first failure is reported. It also rewrites host and port into
    ''' their normalized form. The message is shown in the Finally block.
    ''' </summary>
    Private Function VerifyData() As Boolean

        Dim lMsg As String = "", lStrVal As String
        Dim lAllOK As Boolean = False, lErrFld As System.Windows.Controls.Control = Nothing

        Try

            ' Verify proxy object has been set.
            If m_Proxy Is Nothing Then
                lMsg = "Program Error.  A remote session cannot be started."
            End If

            ' Verify host is somewhat valid
            If lMsg.Length = 0 Then
                lStrVal = Trim(txtHost.Text)
                If lStrVal.Length = 0 Then
                    lMsg = "A valid host is required for the remote session."
                    lErrFld = txtHost
                Else
                    txtHost.Text = lStrVal
                End If
            End If

            ' Verify port is somewhat valid
            If lMsg.Length = 0 Then
                ' Whether a port string is accepted is decided entirely by
                ' PortRange.ValidPortString.
                Dim tmpRange As New PortRange(True)

                lStrVal = Trim(Me.txtPort.Text)
                If tmpRange.ValidPortString(lStrVal) = False Then
                    lMsg = "A valid port is required for the remote session."
                    lErrFld = txtPort
                Else
                    ' Normalizes the port text, e.g. " 080" becomes "80", which the CInt in
                    ' cmdConnect_Click then relies on.
                    txtPort.Text = CStr(CInt(lStrVal))
                End If
            End If

            ' Any required password must be entered
            If lMsg.Length = 0 Then
                ' The password is not trimmed; only an empty password is rejected.
                lStrVal = txtPassword.Password
                If lStrVal.Length = 0 Then
                    lMsg = "A password is required for the remote session."
                    lErrFld = txtPassword
                End If
            End If

            ' Do not validate other settings, since something has already failed verification.
            If lMsg.Length = 0 Then lAllOK = True

            Return (lAllOK)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return (False)
        Finally
            ' Runs on every failure path, including exceptions. An exception before any check
            ' failed leaves lMsg empty, so the generic message is used instead.
            If lAllOK = False Then
                If lMsg.Length = 0 Then lMsg = "The settings for the remote session could not be verified."
                MsgBox(lMsg, MsgBoxStyle.Exclamation, "Invalid Settings")
                Try
                    ' Moves focus to the field that failed. A failure to set focus is ignored so
                    ' it cannot hide the message already shown.
                    If lErrFld IsNot Nothing Then lErrFld.Focus()
                Catch
                End Try
            End If
        End Try

    End Function

#End Region

End Class
