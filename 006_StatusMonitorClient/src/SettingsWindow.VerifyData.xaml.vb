' Checks and tidies the settings window's input before it is accepted, returning True only when
' every requested section passes. VerifyData walks the Control, Mail, Syslog, Relays, V-Alert and
' MQTT sections in that fixed order, each chosen by one of its six flags. A single error string
' acts as a gate: once it holds a message, every later check is skipped. While validating, it
' writes trimmed and normalized values back into the text boxes, and for disabled features it
' replaces bad entries with defaults from Params. On failure the Finally block brings the failing
' tab forward, if visible, and shows the message in a dialog.
Imports System.ServiceProcess
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MonitorContracts
Imports Nortavio.LogWriters
Imports StatusMonitor.Support
Imports Validation = StatusMonitor.Support.Validation

Partial Class SettingsWindow
    Inherits System.Windows.Window

#Region "Private Methods"

    ''' <summary>
    ''' Each flag enables one section, and the V-Alert and MQTT sections also need m_AllowVAlert and
    ''' m_AllowMQTT. Nothing at all is checked unless AllowGlobal is set; without it the result is
    ''' True and no dialog appears. The user-facing message is shown by this function itself, so
    ''' callers only get the Boolean. Text boxes are edited as checks pass, so fields checked before
    ''' a failure stay normalized after a failed call.
    ''' </summary>
    Private Function VerifyData(ByVal CheckControl As Boolean, ByVal CheckMail As Boolean, ByVal CheckSyslog As Boolean,
                                ByVal CheckRelays As Boolean, ByVal CheckVAlert As Boolean, ByVal CheckMQTT As Boolean) As Boolean
        ' IsGood stays False until the very end, and the Finally block relies on it to decide
        ' whether to report an error, so it must only be set after all checks pass.
        Dim IsGood As Boolean
        ' An empty ErrStr means no failure yet. Every check block tests its length first, so the
        ' first message found is the only one reported.
        Dim ErrStr As String = ""
        Dim TempStr, TempStr2 As String
        ' TestDelay, DelayThreshold, UDPPort and ServerPort are kept beyond their own checks
        ' because later cross-checks compare them. They start at zero and are only read after the
        ' checks that set them have passed.
        Dim K, UDPPort, ServerPort, TestDelay, DelayThreshold As Integer
        Dim LogToggle, IsValid As Boolean
        Dim MailEnabled, VAlertEnabled, MQTTEnabled As Boolean
        Dim MailDomain As String = ""
        ' Filled in by ValidNetAddress to tell whether a server entry is an IP address or a host
        ' name, so only IP entries get rewritten by FixIP.
        Dim NetType As Validation.IPHOST_TYPE
        ' Set at the start of each section, so when a check fails it points at the tab that owns
        ' the bad field; Finally uses it to bring that tab forward.
        Dim FailTab As TabItem = Nothing
        Try
            IsGood = False
            ' Reset to the arrow in Finally whatever the outcome, including exceptions.
            Cursor = Cursors.Wait

            '  Prepare the port range checkers
            Dim UDPRange As New PortRange(True, False)
            ' The two checkers differ only in their second constructor argument. UDPRange is used
            ' for the monitor, heartbeat control and relay ports, and TCPRange for the SMTP and
            ' MQTT ports; both supply MinPort and MaxPort for the messages.
            Dim TCPRange As New PortRange(True, True)

            ' With AllowGlobal off, ErrStr stays empty and the function returns True without
            ' looking at any field.
            If AllowGlobal Then

                '  Check the Control section
                If CheckControl And ErrStr.Length = 0 Then
                    FailTab = TabTestControl

                    '  Check the device timeout
                    If ErrStr.Length = 0 Then
                        IsValid = False
                        ' The numeric checks below share one pattern: trim, require digits only so
                        ' CInt cannot fail on letters or signs, then ask Params whether the value
                        ' is in range. CInt still throws on a digit string too large for an
                        ' Integer; such an exception lands in the Catch and produces the generic
                        ' message.
                        TempStr = Trim(txtDeviceTimeout.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidCtrlDeviceTimeout(K) Then
                                IsValid = True
                                ' Assigning the Integer back writes its canonical form, so an
                                ' entry of "007" is shown as "7".
                                txtDeviceTimeout.Text = K
                            End If
                        End If
                        If Not IsValid Then
                            ErrStr = "The 'Device Timeout' is not valid."
                        End If
                    End If

                    '  Check the delay between tests
                    If ErrStr.Length = 0 Then
                        IsValid = False
                        TempStr = Trim(txtTestDelay.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidCtrlTestDelay(K) Then
                                IsValid = True
                                ' Kept for the comparison with the delay threshold below.
                                TestDelay = K
                                txtTestDelay.Text = K
                            End If
                        End If
                        If Not IsValid Then
                            ErrStr = "The 'Delay Between Tests' is not valid."
                        End If
                    End If

                    '  Check the delay threshold
                    If ErrStr.Length = 0 Then
                        IsValid = False
                        TempStr = Trim(txtDelayThreshold.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidCtrlDelayThreshold(K) Then
                                IsValid = True
                                DelayThreshold = K
                                txtDelayThreshold.Text = K
                            End If
                        End If
                        If Not IsValid Then
                            ErrStr = "The 'Ignore Delay Threshold' is not valid."
                        End If
                    End If

                    '  The threshold must be above the delay between tests
                    If ErrStr.Length = 0 AndAlso TestDelay >= DelayThreshold Then
                        ErrStr = "The Delay Threshold must be greater than the Delay Between Tests."
                    End If

                    ' A SelectedIndex of -1 means nothing is selected in the drop-down.
                    If ErrStr.Length = 0 AndAlso cboFailsBeforeNotify.SelectedIndex < 0 Then
                        ErrStr = "Please select a valid setting for the 'Failures Before Notification' option."
                    End If

                    '  Check the local monitor port
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtUDPPort.Text)
                        If UDPRange.ValidPortString(TempStr) Then
                            txtUDPPort.Text = CInt(TempStr)
                            ' Saved so it can be compared with the heartbeat control port, which
                            ' is checked against the same UDP range.
                            UDPPort = CInt(TempStr)
                        Else
                            ' The allowed range in the message is read from UDPRange's MinPort and
                            ' MaxPort rather than being written into the text.
                            ErrStr = "A 'Local Monitor Port' between " & UDPRange.MinPort & " and " & UDPRange.MaxPort & " is required."
                        End If
                    End If

                    '  Check the fire panel interval
                    If ErrStr.Length = 0 And m_AllowFirePanel Then
                        ' Only checked when the fire panel feature is allowed; otherwise whatever
                        ' is in the box is left untouched.
                        IsValid = False
                        TempStr = Trim(txtFireInterval.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidFirePanelInterval(K) Then
                                IsValid = True
                                txtFireInterval.Text = K
                            End If
                        End If
                        If Not IsValid Then
                            ErrStr = "The 'Fire Panel Interval' is not valid."
                        End If
                    End If

                    '  Check the heartbeat send interval
                    If ErrStr.Length = 0 Then
                        IsValid = False
                        TempStr = Trim(txtSendInterval.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidHBSendInterval(K) Then
                                IsValid = True
                                txtSendInterval.Text = K
                            End If
                        End If
                        If Not IsValid Then
                            ErrStr = "The 'Heartbeat Send Interval' is not valid."
                        End If
                    End If

                    If ErrStr.Length = 0 AndAlso cboFailThreshold.SelectedIndex < 0 Then
                        ErrStr = "Please select a valid setting for the 'Heartbeat Failure Threshold'."
                    End If

                    '  Check the heartbeat control port
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtControlPort.Text)
                        If UDPRange.ValidPortString(TempStr) Then
                            txtControlPort.Text = CInt(TempStr)
                            ServerPort = CInt(TempStr)
                        Else
                            ErrStr = "A 'Heartbeat Control Port' between " & UDPRange.MinPort & " and " & UDPRange.MaxPort & " is required."
                        End If
                    End If

                    '  The two ports must differ
                    If ErrStr.Length = 0 AndAlso UDPPort = ServerPort Then
                        ErrStr = "The 'Heartbeat Control Port' and 'Local Monitor Port' cannot match."
                    End If
                End If

                If CheckMail And ErrStr.Length = 0 Then
                    FailTab = TabMail
                    ' MailEnabled decides whether blank or bad mail fields are errors. When mail
                    ' is off, most fields are only validated if something was typed, and some are
                    ' reset to defaults instead.
                    MailEnabled = chkMailEnabled.IsChecked

                    '  Check the SMTP Domain
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtMailDomain.Text)
                        ' Writing the trimmed text back means the box holds the cleaned value even
                        ' if validation fails later.
                        txtMailDomain.Text = TempStr
                        If TempStr.Length > 0 Then
                            ' The domain is checked label by label, so "mail.example.org" gives
                            ' three labels. An empty label from a doubled dot, as in "a..b", is
                            ' passed on to ValidHostNameSection like any other.
                            Dim StrParts() As String = Split(TempStr, ".")
                            If StrParts.Length > 0 Then
                                For K = 0 To StrParts.Length - 1
                                    ' ValidHostNameSection may fill ErrStr with its own message;
                                    ' the fallback below is used only when it returned False
                                    ' without one. The loop stops at the first failing label.
                                    If Not Validation.ValidHostNameSection("'SMTP Domain'", StrParts(K),
                                                                           True, ErrStr) Then
                                        If ErrStr.Length = 0 Then
                                            ErrStr = "The 'SMTP Domain' is not valid."
                                        End If
                                    End If
                                    If ErrStr.Length > 0 Then
                                        Exit For
                                    End If
                                Next

                                '  If we are OK then define the mail domain to validate emails
                                If ErrStr.Length = 0 Then
                                    ' A blank domain leaves MailDomain empty. Either way it is
                                    ' handed to BuildMailAddressString for the From and To
                                    ' addresses below.
                                    MailDomain = TempStr
                                End If
                            End If
                        End If
                    End If

                    '  Check the 'from' address
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtMailFrom.Text)
                        txtMailFrom.Text = TempStr
                        ' Checked when mail is on, or when an address was typed while mail is off.
                        If MailEnabled Or Not String.IsNullOrWhiteSpace(TempStr) Then
                            TempStr2 = TempStr
                            ' Only the result of BuildMailAddressString is validated; the box
                            ' keeps the address as entered.
                            TempStr2 = Validation.BuildMailAddressString(TempStr2, MailDomain)
                            If Not Validation.ValidMailAddress(TempStr2) Then
                                ErrStr = "The address to 'Send Mail From' is not valid."
                            End If
                        End If
                    End If

                    '  Check the 'to' list
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtMailTo.Text)
                        txtMailTo.Text = TempStr
                        If MailEnabled Or Not String.IsNullOrWhiteSpace(TempStr) Then
                            Dim ToList() As String = Split(TempStr, ",")
                            ' With mail disabled, the outer test already requires non-blank text,
                            ' so an empty-list error here only comes from a blank box while mail
                            ' is enabled.
                            If TempStr.Length = 0 Or ToList.Count = 0 Then
                                ErrStr = "A valid list of addresses to 'Send Mail To' is required."
                            Else
                                ' validate each address and rebuild the list
                                ' in case there are errors in format for acceptable addresses
                                ' such as white space surrounding the commas which will hurt logging and saving settings
                                TempStr = ""
                                For K = 0 To ToList.Count - 1
                                    TempStr2 = Trim(ToList(K))
                                    If TempStr.Length > 0 Then
                                        TempStr = TempStr & ","
                                    End If
                                    TempStr = TempStr & TempStr2
                                    TempStr2 = Validation.BuildMailAddressString(TempStr2, MailDomain)
                                    If Not Validation.ValidMailAddress(TempStr2) Then
                                        ErrStr = "The 'Send Mail To' list contains addresses that are not valid."
                                        Exit For
                                    End If
                                Next
                                If ErrStr.Length = 0 Then
                                    txtMailTo.Text = TempStr
                                End If
                            End If
                        End If
                    End If

                    '  When mail is disabled the remaining items are only checked if something was entered,
                    '  otherwise the defaults are put back in the panel.

                    '  Check the host address
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtMailHost.Text)
                        txtMailHost.Text = TempStr
                        If MailEnabled Or TempStr.Length > 0 Then
                            ' ValidNetAddress accepts either form and reports which one through
                            ' NetType. Only an IP address is rewritten with FixIP; a host name
                            ' stays as trimmed.
                            If Validation.ValidNetAddress(TempStr, NetType) Then
                                If NetType = Validation.IPHOST_TYPE.IPAddr Then
                                    txtMailHost.Text = Validation.FixIP(TempStr)
                                End If
                            Else
                                ErrStr = "The 'SMTP Host' is not valid."
                            End If
                        End If
                    End If

                    '  Check the port number
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtMailPort.Text)
                        ' A bad port is an error only with mail enabled; with mail off it is
                        ' replaced by Params.Mail_DefPort.
                        If TCPRange.ValidPortString(TempStr) Then
                            txtMailPort.Text = CInt(TempStr)
                        ElseIf MailEnabled Then
                            ErrStr = "The 'SMTP Port' is not valid."
                        Else
                            '  Use the default port
                            txtMailPort.Text = CStr(Params.Mail_DefPort)
                        End If
                    End If

                    '  Check the timeout
                    If ErrStr.Length = 0 Then
                        IsValid = False
                        TempStr = Trim(txtMailServerTimeout.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidMailServerTimeout(K) Then
                                IsValid = True
                                txtMailServerTimeout.Text = K
                            End If
                        End If
                        If Not IsValid Then
                            ' Same rule as the port: an error with mail on, and the default from
                            ' Params.Mail_DefServerTimeout with mail off.
                            If MailEnabled Then
                                ErrStr = "The 'Mail Server Timeout' is not valid."
                            Else
                                '  Update to the default value
                                txtMailServerTimeout.Text = CStr(Params.Mail_DefServerTimeout)
                            End If
                        End If
                    End If

                    '  Handle the authentication
                    If ErrStr.Length = 0 Then
                        ' The username is required whenever authentication is ticked, even with
                        ' mail disabled.
                        If chkMailAuthRequired.IsChecked Then

                            '  Make sure we have a username for the server
                            TempStr = Trim(txtMailUserName.Text)
                            If TempStr.Length = 0 Then
                                ErrStr = "A valid 'SMTP Username' is required for authentication."
                            Else
                                txtMailUserName.Text = TempStr
                            End If
                        End If
                    End If

                    '  Handle the password
                    If ErrStr.Length = 0 Then
                        If chkMailAuthRequired.IsChecked Then

                            ' Make sure we have a password
                            TempStr = ""
                            ' Only the presence of a password is checked here, and TempStr is not
                            ' stored anywhere. If the password box was not edited, the check
                            ' passes only when AllSettings.Mail.UseCurrentPasswd is set, which
                            ' supplies USE_CURRENT_TAG; otherwise TempStr stays empty and an error
                            ' is raised.
                            If m_MailPasswdChanged Then
                                '  We expose the new password
                                TempStr = txtMailPasswd.Password
                            Else
                                If AllSettings.Mail.UseCurrentPasswd Then
                                    TempStr = USE_CURRENT_TAG
                                End If
                            End If
                            If TempStr.Length = 0 Then
                                ErrStr = "A valid 'SMTP Password' is required for authentication."
                            End If
                        End If
                    End If

                    '   Check the mail notification mode
                    If ErrStr.Length = 0 Then
                        ' The buffer timeout only matters in Timeout mode; in other modes its box
                        ' is left as it is.
                        If GetSelectedMailMode() = Enums.MailModes.Timeout Then

                            '  Check the buffer timeout
                            IsValid = False
                            TempStr = Trim(txtMailBufferTimeout.Text)
                            ' A blank box is filled with the default first, so it then goes
                            ' through the normal digit and range check.
                            If String.IsNullOrWhiteSpace(TempStr) Then
                                '  Ensure that it says the default value
                                TempStr = CStr(Params.Mail_DefBufferTimeout)
                                txtMailBufferTimeout.Text = TempStr
                            End If
                            If Validation.IsDigitString(TempStr) Then
                                K = CInt(TempStr)
                                If Params.ValidMailBufferTimeout(K) Then
                                    IsValid = True
                                    txtMailBufferTimeout.Text = K
                                End If
                            End If
                            If Not IsValid Then
                                ' A bad value is only an error when multiple buffering is ticked
                                ' and mail is enabled; in every other case the default is put
                                ' back.
                                If chkMailBufferMultiple.IsChecked And MailEnabled Then
                                    ErrStr = "The 'Mail Buffer Timeout' is not valid."
                                Else
                                    txtMailBufferTimeout.Text = CStr(Params.Mail_DefBufferTimeout)
                                End If
                            End If
                        End If
                    End If
                End If

                If CheckSyslog And ErrStr.Length = 0 Then
                    FailTab = TabSyslog

                    If ErrStr.Length = 0 Then
                        ' The status interval is only checked when syslog operations are allowed
                        ' and status reporting is ticked.
                        If m_AllowSyslogOps Then
                            If chkSyslogStatus.IsChecked Then

                                '  At least a valid status time is required
                                IsValid = False
                                TempStr = Trim(txtSyslogTime.Text)
                                If Validation.IsDigitString(TempStr) Then
                                    K = CInt(TempStr)
                                    ' Zero is rejected before ValidSyslogStatusTime is asked, so
                                    ' the interval must be at least 1 even if Params allows a
                                    ' smaller minimum.
                                    If K > 0 Then
                                        If Params.ValidSyslogStatusTime(K) Then
                                            IsValid = True
                                            txtSyslogTime.Text = K
                                        End If
                                    End If
                                End If
                                If Not IsValid Then
                                    ' The message clamps the reported minimum to 1 to match the K
                                    ' > 0 rule. For example, a Syslog_MinStatusTime of 0 with a
                                    ' maximum of 60 gives "between 1 and 60".
                                    Dim MinTime As Integer = Params.Syslog_MinStatusTime
                                    If MinTime <= 0 Then
                                        MinTime = 1
                                    End If
                                    ErrStr = "The 'Syslog Status Interval' must be a number between " _
                                      & CStr(MinTime) & " and " _
                                      & CStr(Params.Syslog_MaxStatusTime) & "."
                                End If
                            End If
                        End If
                    End If

                    '  Check the syslog server ip addresses
                    If ErrStr.Length = 0 And Not m_LogCtrls Is Nothing Then
                        ' we now protect against duplicate addresses
                        '  this is significant because it can cause a crash
                        '  that is difficult to fix or identify if encountered while
                        '  the software is running unattended
                        Dim NoDups As Boolean = True
                        ' Holds the normalized addresses already seen, in list order, so the first
                        ' row with a given address claims it and later rows with the same address
                        ' are the duplicates.
                        Dim SyslogIPs As New HashSet(Of String)
                        ' The loop does not stop on an error; it keeps tidying the remaining rows,
                        ' and a later invalid enabled row just sets the same message again.
                        For Each SyslogItem In m_LogCtrls
                            LogToggle = SyslogItem.Toggle.IsChecked
                            TempStr = Trim(SyslogItem.EntryBox.Text)

                            '  We allow a blank entry for disabled syslog servers for an overall switch
                            If Validation.ValidIP(TempStr) Then
                                ' The FixIP output is both written back and used as the HashSet
                                ' key, so rows that normalize to the same text count as
                                ' duplicates.
                                TempStr = Validation.FixIP(TempStr)
                                SyslogItem.EntryBox.Text = TempStr
                                ' HashSet.Add returns False when the address is already present.
                                If Not SyslogIPs.Add(TempStr) Then
                                    If LogToggle Then
                                        '  We only raise the error if it is from an enabled server
                                        '  otherwise if it is blanked out then it is still unique
                                        '  if not blanked out then it would have already been caught here
                                        NoDups = False
                                    Else
                                        '  Blank out the duplicate address of a disabled server
                                        SyslogItem.EntryBox.Text = ""
                                    End If
                                End If
                            ElseIf LogToggle Then
                                '  Not a valid address but the syslog is enabled, so we have a problem
                                If TempStr.Length > 0 Then
                                    ' Set without leaving the loop. This message wins over a
                                    ' duplicate found in the same pass, because the duplicate
                                    ' message is only set while ErrStr is still empty.
                                    ErrStr = "A valid IP address is required for each enabled syslog server."
                                Else
                                    '  Just disable a syslog toggle that has no value
                                    SyslogItem.Toggle.IsChecked = False
                                End If
                            Else
                                '  Not a valid address but the syslog is disabled,
                                '  for cleanliness we will blank out a wildly wrong value
                                SyslogItem.EntryBox.Text = ""
                            End If
                        Next
                        ' NoDups is gathered across the whole loop and reported once, after the
                        ' invalid-address check.
                        If ErrStr.Length = 0 AndAlso Not NoDups Then
                            '  We found a duplicate entry that was enabled
                            ErrStr = "A unique IP address is required for each enabled syslog server."
                        End If
                    End If
                End If

                If CheckRelays And ErrStr.Length = 0 Then
                    FailTab = TabRelays

                    '  Check for remote control of relays
                    '  IP will be blank if relay control disabled
                    TempStr = Trim(txtRelayIP.Text)
                    ' Relay control is optional: a blank IP skips the port and relay number checks
                    ' entirely and leaves their boxes unchanged.
                    If TempStr.Length > 0 Then

                        '  We have a relay server on a separate box to control, so
                        '  validate the settings

                        '  Check the External Control Settings
                        If ErrStr.Length = 0 Then
                            If Validation.ValidIP(TempStr) Then
                                TempStr = Validation.FixIP(TempStr)
                                '  The IP entry needs to be formatted.
                                txtRelayIP.Text = TempStr
                            Else
                                ErrStr = "The IP address for Relay Control must be valid or left blank."
                            End If
                        End If

                        '  Relay Port
                        If ErrStr.Length = 0 Then
                            TempStr = Trim(txtRelayPort.Text)
                            ' Uses the same UDP range as the monitor and heartbeat ports.
                            If UDPRange.ValidPortString(TempStr) Then
                                txtRelayPort.Text = CInt(TempStr)
                            Else
                                ErrStr = "A Relay Control Port between " & UDPRange.MinPort & " and " & UDPRange.MaxPort & " is required."
                            End If
                        End If

                        '  Relay Number
                        If ErrStr.Length = 0 Then
                            IsValid = False
                            TempStr = Trim(txtRelayNum.Text)
                            If Validation.IsDigitString(TempStr) Then
                                K = CInt(TempStr)
                                ' The box holds a one-based relay number while ValidRelayNum is
                                ' given K - 1, so entering 1 checks index 0 and entering 0 checks
                                ' -1. The box keeps the one-based value.
                                If Params.ValidRelayNum(K - 1) Then
                                    IsValid = True
                                    txtRelayNum.Text = K
                                End If
                            End If
                            If Not IsValid Then
                                ErrStr = "A valid Relay Number is required when using Relay Control."
                            End If
                        End If

                    End If

                End If

                ' Runs only when the V-Alert feature is allowed in this window; otherwise its
                ' fields are not checked at all.
                If CheckVAlert And ErrStr.Length = 0 And m_AllowVAlert Then
                    FailTab = TabVAlert
                    VAlertEnabled = chkVAlertEnabled.IsChecked

                    '  Check the Server Name using the same rules as an IP address or hostname of a server
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtVAlertServerName.Text)
                        txtVAlertServerName.Text = TempStr
                        ' Like the SMTP host, the server entry is checked whenever V-Alert is on
                        ' or something was typed, and IP addresses are rewritten with FixIP.
                        If VAlertEnabled Or TempStr.Length > 0 Then
                            If Validation.ValidNetAddress(TempStr, NetType) Then
                                If NetType = Validation.IPHOST_TYPE.IPAddr Then
                                    txtVAlertServerName.Text = Validation.FixIP(TempStr)
                                End If
                            Else
                                ErrStr = String.Format("A valid IP Address or Host Name is required for the {0} Server.", "V-Alert")
                            End If
                        End If
                    End If

                    If ErrStr.Length = 0 Then
                        IsValid = False
                        TempStr = Trim(txtVAlertToken.Text)
                        txtVAlertToken.Text = TempStr
                        If TempStr.Length > 0 Then
                            If Validation.HasHexCharsOnly(TempStr) Then
                                IsValid = True
                            End If
                        End If
                        ' A typed token with any non-hex character fails even when V-Alert is off,
                        ' while a blank token fails only when V-Alert is on.
                        If Not IsValid AndAlso (VAlertEnabled Or TempStr.Length > 0) Then
                            ErrStr = String.Format("A valid hexidecimal Token is required for the {0} Server.", "V-Alert")
                        End If
                    End If

                    If ErrStr.Length = 0 Then
                        IsValid = False
                        TempStr = Trim(txtVAlertSendTimeout.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidVAlertSendTimeout(K) Then
                                IsValid = True
                                txtVAlertSendTimeout.Text = K
                            End If
                        End If
                        ' The send timeout, buffer timeout and buffer limit follow the mail rule:
                        ' an error when V-Alert is enabled, otherwise the Params default replaces
                        ' the bad entry.
                        If Not IsValid Then
                            If VAlertEnabled Then
                                ErrStr = String.Format("The '{0} Server Timeout' is not valid.", "V-Alert")
                            Else
                                txtVAlertSendTimeout.Text = CStr(Params.VAlert_DefSendTimeout)
                            End If
                        End If
                    End If

                    If ErrStr.Length = 0 Then
                        IsValid = False
                        TempStr = Trim(txtVAlertBufferTimeout.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidVAlertBufferTimeout(K) Then
                                IsValid = True
                                txtVAlertBufferTimeout.Text = K
                            End If
                        End If
                        If Not IsValid Then
                            If VAlertEnabled Then
                                ErrStr = String.Format("The '{0} Buffer Timeout' is not valid.", "V-Alert")
                            Else
                                txtVAlertBufferTimeout.Text = CStr(Params.VAlert_DefBufferTimeout)
                            End If
                        End If
                    End If

                    '   Check the VAlert buffer limit
                    If ErrStr.Length = 0 Then
                        IsValid = False
                        TempStr = Trim(txtVAlertBufferLimit.Text)
                        If Validation.IsDigitString(TempStr) Then
                            K = CInt(TempStr)
                            If Params.ValidVAlertBufferLimit(K) Then
                                IsValid = True
                                txtVAlertBufferLimit.Text = K
                            End If
                        End If
                        If Not IsValid Then
                            If VAlertEnabled Then
                                ErrStr = String.Format("The '{0} Buffer Limit' is not valid.", "V-Alert")
                            Else
                                txtVAlertBufferLimit.Text = CStr(Params.VAlert_DefBufferLimit)
                            End If
                        End If
                    End If

                    '  At least 1 channel is required for the VAlert server to be useful
                    If ErrStr.Length = 0 Then
                        ' Only the number of entries in the channel list is checked, not their
                        ' contents.
                        If VAlertEnabled AndAlso lstVAlertChannels.Items.Count = 0 Then
                            ErrStr = String.Format("At least 1 channel is required when using the {0} Server.", "V-Alert")
                        End If
                    End If

                End If

                ' Runs only when MQTT is allowed, under the same enabled-or-typed rules as the
                ' V-Alert section.
                If CheckMQTT And ErrStr.Length = 0 And m_AllowMQTT Then
                    FailTab = TabMQTT
                    MQTTEnabled = chkMQTTEnabled.IsChecked

                    '  Check the Server Address (also allow IP address or hostname of a server)
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtMQTTServerName.Text)
                        txtMQTTServerName.Text = TempStr
                        If MQTTEnabled Or TempStr.Length > 0 Then
                            If Validation.ValidNetAddress(TempStr, NetType) Then
                                If NetType = Validation.IPHOST_TYPE.IPAddr Then
                                    txtMQTTServerName.Text = Validation.FixIP(TempStr)
                                End If
                            Else
                                ErrStr = "The 'MQTT Server Address' is not valid."
                            End If
                        End If
                    End If

                    '  Check the Server Port
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtMQTTServerPort.Text)
                        If TCPRange.ValidPortString(TempStr) Then
                            txtMQTTServerPort.Text = CInt(TempStr)
                        ElseIf MQTTEnabled Then
                            ErrStr = "The 'MQTT Server Port' is not valid."
                        Else
                            ' With MQTT disabled, a bad port is replaced by a default chosen from
                            ' the secure checkbox. The secure default is used only when
                            ' Params.MQTT_AllowSecure also permits it.
                            If chkMQTTUseSecure.IsChecked And Params.MQTT_AllowSecure Then
                                '  Use the default port
                                txtMQTTServerPort.Text = CStr(Params.MQTT_DefSecurePort)
                            Else
                                '  Use the default port
                                txtMQTTServerPort.Text = CStr(Params.MQTT_DefNormalPort)
                            End If
                        End If
                    End If

                    '  Check the Topic
                    If ErrStr.Length = 0 Then
                        TempStr = Trim(txtMQTTTopic.Text)
                        txtMQTTTopic.Text = TempStr
                        ' The topic is required when MQTT is on; a typed topic is still checked
                        ' for allowed characters when MQTT is off.
                        If MQTTEnabled Or TempStr.Length > 0 Then
                            If String.IsNullOrWhiteSpace(TempStr) Then
                                ErrStr = "A valid 'MQTT Topic' is required for publishing messages."
                            ElseIf Not Validation.HasMQTTTopicCharsOnly(TempStr) Then
                                ErrStr = "The 'MQTT Topic' contains characters that are not allowed."
                            End If
                        End If
                    End If

                    '  Check the credentials
                    If ErrStr.Length = 0 Then
                        If chkMQTTAuthRequired.IsChecked Then

                            '  Make sure we have a username for the server
                            TempStr = Trim(txtMQTTUserName.Text)
                            If TempStr.Length = 0 Then
                                ErrStr = "A valid 'MQTT Username' is required for authentication."
                            ElseIf StrComp(TempStr, txtMQTTUserName.Text) Then
                                txtMQTTUserName.Text = TempStr
                            End If
                        End If
                    End If

                    If ErrStr.Length = 0 Then
                        If chkMQTTAuthRequired.IsChecked Then
                            ' Make sure we have a password
                            TempStr = ""
                            ' Same rule as the SMTP password: either an edited password box or the
                            ' stored UseCurrentPasswd flag, which supplies USE_CURRENT_TAG,
                            ' satisfies the check, and the value itself is not kept.
                            If m_MQTTPasswdChanged Then
                                '  We expose the password
                                TempStr = txtMQTTPasswd.Password
                            Else
                                If AllSettings.MQTT.UseCurrentPasswd Then
                                    TempStr = USE_CURRENT_TAG
                                End If
                            End If
                            If TempStr.Length = 0 Then
                                ErrStr = "A valid 'MQTT Password' is required for authentication."
                            End If
                        End If
                    End If

                    ' Check the Area ID
                    If ErrStr.Length = 0 Then
                        ' The Area ID is optional and only checked when the feature is allowed. A
                        ' blank entry passes, and a typed one must pass HasToolCharsOnly.
                        If m_AllowAreaID Then
                            TempStr = Trim(txtMQTTAreaID.Text)
                            txtMQTTAreaID.Text = TempStr
                            If Not String.IsNullOrWhiteSpace(TempStr) Then
                                If Not Validation.HasToolCharsOnly(TempStr) Then
                                    ErrStr = "The 'MQTT Area ID' contains characters that are not allowed."
                                End If
                            End If
                        End If
                    End If

                End If

            End If

            '  See if everything checks out
            If ErrStr.Length = 0 Then
                ' Reached only when every requested section passed, or when AllowGlobal was off.
                IsGood = True
            End If

            ' Finally still runs after this Return; with IsGood True it only restores the cursor.
            Return IsGood

        Catch ex As Exception
            ' Any unexpected exception is written to the trace output and turned into a False
            ' result. The Finally block then shows the generic message, unless a check had already
            ' set ErrStr.
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            Cursor = Cursors.Arrow
            If Not IsGood Then
                If ErrStr.Length = 0 Then
                    ' Only reached after an exception, since every failed check leaves a specific
                    ' message in ErrStr.
                    ErrStr = "The settings that were entered could not be verified."
                Else
                    If FailTab IsNot Nothing Then
                        ' The failing tab is only selected when it is visible, so a hidden tab is
                        ' never forced into view.
                        If FailTab.Visibility = Visibility.Visible Then
                            FailTab.IsSelected = True
                        End If
                    End If
                End If
                ' The dialog is modal, so it appears after the tab switch and the function returns
                ' only once the user dismisses it.
                MsgBox(ErrStr, MsgBoxStyle.Exclamation, "Invalid Settings")
            End If
        End Try
    End Function

#End Region

End Class
