' Supports the settings window by reading and setting combo boxes and text fields for mail
' schedules, MQTT format and mail security, and by managing the UI state around test sends.
' SetTestActive records the ID of the message being tested and locks the other tabs. The three
' Process...Complete callbacks match an incoming result against that ID, show its outcome and call
' SetTestNotActive to restore the controls. m_TestLock guards m_Active and m_TestID across these
' methods. The Syslog helpers walk m_LogCtrls, where each entry pairs a toggle with an address
' box.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings

Partial Class SettingsWindow
    Inherits Window

#Region " Variables "

#End Region
#Region " Support Functions "

    ''' <summary>
    ''' Returns the currently selected mail frequency option
    ''' </summary>
    ''' <returns></returns>
    Private Function GetSelectedMailMode() As Enums.MailModes

        Dim objMode As ItemForList

        ' Preset the result to the enum's zero value, which is returned when scheduling is not
        ' allowed, nothing is selected or the cast throws.
        GetSelectedMailMode = CType(0, Enums.MailModes)

        Try
            ' When mail scheduling is disallowed the combo is not read at all, so its selection is
            ' ignored.
            If m_AllowMailSchedule Then
                ' Each combo entry is an ItemForList whose ItemVal holds the numeric enum value.
                objMode = CType(cboMailMode.SelectedItem, ItemForList)
                If (objMode Is Nothing = False) Then
                    GetSelectedMailMode = CType(objMode.ItemVal, Enums.MailModes)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Removes the event handlers from the Syslog controls
    ''' </summary>
    Private Sub RemoveSyslogHandlers()

        Try
            ' m_LogCtrls may not be built yet, so a Nothing list is skipped rather than treated as
            ' an error.
            If m_LogCtrls Is Nothing = False Then
                For Each objC As LogControls In m_LogCtrls
                    ' Checked and Unchecked both route to SyslogCheckChanged, so both must be
                    ' detached to stop it from firing.
                    RemoveHandler objC.Toggle.Checked, AddressOf SyslogCheckChanged
                    RemoveHandler objC.Toggle.Unchecked, AddressOf SyslogCheckChanged
                    ' The address box carries three handlers: text change tracking plus key and
                    ' text input filtering.
                    RemoveHandler objC.EntryBox.TextChanged, AddressOf SyslogTextChanged
                    RemoveHandler objC.EntryBox.PreviewKeyDown, AddressOf IPAddress_PreviewKeyDown
                    RemoveHandler objC.EntryBox.PreviewTextInput, AddressOf IPAddress_PreviewTextInput
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Selects the default format for MQTT data
    ''' </summary>
    Private Sub SelectDefaultMQTTFormat()

        Try
            ' With no entries there is nothing to select, so the whole fallback chain is skipped.
            If cboMQTTMsgFormat.Items.Count > 0 Then
                ' Fallback order: first the configured default format value, then value 1, then
                ' whatever item is first in the list.
                If Not ComboCtrl.SelectComboByValue(cboMQTTMsgFormat, CInt(Params.MQTT_DefFormat)) Then
                    If Not ComboCtrl.SelectComboByValue(cboMQTTMsgFormat, 1) Then
                        cboMQTTMsgFormat.SelectedIndex = 0
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Selects the default secure mode for mail servers
    ''' </summary>
    Private Sub SelectDefaultMailSecureType()

        Try
            If cboMailSecureType.Items.Count > 0 Then
                ' Uses the same three-step fallback as the MQTT format: the configured default
                ' secure type, then value 1, then the first item.
                If Not ComboCtrl.SelectComboByValue(cboMailSecureType, CInt(Params.Mail_DefSecureType)) Then
                    If Not ComboCtrl.SelectComboByValue(cboMailSecureType, 1) Then
                        cboMailSecureType.SelectedIndex = 0
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Sets the time for daily mail in the UI
    ''' </summary>
    ''' <param name="TimeVal">Integer representing the minute of the day you want to set (0 - 1439)</param>
    ''' <returns></returns>
    Private Function SetDailyMailTime(TimeVal As Integer) As Boolean

        Dim intHrs As Integer
        Dim intMins As Integer
        Dim intPeriod As TimePeriods

        Try
            SetDailyMailTime = True

            ' Out-of-range times are rejected before any combo is touched, so the UI keeps its
            ' previous selection.
            If MailSettings.ValidMailTime(TimeVal) = False Then
                SetDailyMailTime = False
            Else
                ' Splits minutes of the day into a 24-hour hour and a minute. For example 810
                ' gives 13 hours and 30 minutes, which becomes 1:30 PM below.
                intHrs = TimeVal \ 60
                intMins = TimeVal Mod 60

                ' Converts to a 12-hour clock: hour 0 shows as 12 AM (0 gives 12:00 AM), hour 12
                ' stays 12 PM (720 gives 12:00 PM), and hours 13 to 23 drop by 12.
                If intHrs < 12 Then
                    intPeriod = TimePeriods.AM
                    If intHrs = 0 Then intHrs = 12
                Else
                    intPeriod = TimePeriods.PM
                    If intHrs > 12 Then intHrs = intHrs - 12
                End If

                ' Each combo is set independently, so one failed match marks the result False but
                ' does not stop the other two from being set.
                If ComboCtrl.SelectComboValue(cboMailHours, intHrs) = False Then SetDailyMailTime = False
                If ComboCtrl.SelectComboValue(cboMailMinutes, intMins) = False Then SetDailyMailTime = False
                If ComboCtrl.SelectComboByValue(cboMailPeriod, CInt(intPeriod)) = False Then SetDailyMailTime = False
            End If
        Catch ex As Exception
            SetDailyMailTime = False
            Trace.WriteLine(ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Sets up the interface and the tag attribute of the control that holds mail times for hourly frequency
    ''' </summary>
    ''' <param name="MailTimes">List of mail times in minutes of the day</param>
    ''' <returns></returns>
    Private Function SetHourlyMailTimes(MailTimes As List(Of Integer)) As Boolean

        Dim strNew As String
        Dim TimeVal As Integer
        Dim objBuilder As StringBuilder
        Dim MailList As List(Of Integer)

        Try
            SetHourlyMailTimes = True

            '1. Create a string for the control that represents the times
            objBuilder = New StringBuilder(300)
            '2. Create a structure that holds the valid mail times so we make sure we reject all invalid entries
            MailList = New List(Of Integer)

            ' A Nothing list produces an empty text box and an empty list in Tag.
            If MailTimes Is Nothing = False Then
                For Each TimeVal In MailTimes
                    ' Times whose formatted string is blank are dropped from both the displayed
                    ' text and the Tag list, which keeps the two in step. The function still
                    ' returns True when every time is dropped.
                    strNew = MailSettings.MailTimeToString(TimeVal, True)
                    If String.IsNullOrWhiteSpace(strNew) = False Then
                        ' Adds a comma separator before every entry except the first.
                        If objBuilder.Length > 0 Then
                            objBuilder.Append(", ")
                        End If
                        objBuilder.Append(strNew)

                        MailList.Add(TimeVal)
                    End If
                Next
            End If

            txtMultiMailTimes.Text = objBuilder.ToString()
            ' Tag keeps the accepted minute values as integers, so other code can read them
            ' without parsing the displayed text.
            txtMultiMailTimes.Tag = MailList
        Catch ex As Exception
            SetHourlyMailTimes = False
            Trace.WriteLine(ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Toggles Test SysLog controls
    ''' </summary>
    Private Sub SetSyslogTestAllowed()

        Dim blnAllowed As Boolean

        Try
            ' Testing is allowed only if at least one enabled Syslog entry has a non-blank
            ' address. The loop stops at the first such entry.
            blnAllowed = False

            If m_LogCtrls Is Nothing = False Then
                For Each objC As LogControls In m_LogCtrls
                    If objC.Toggle.IsChecked.GetValueOrDefault() Then
                        If Trim(objC.EntryBox.Text).Length > 0 Then
                            blnAllowed = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        Finally
            ' Runs in Finally so the button state is always updated. After an exception it
            ' reflects only the entries checked so far, and is otherwise disabled.
            cmdTestSyslogSend.IsEnabled = blnAllowed
        End Try

    End Sub

    ''' <summary>
    ''' Enables the test UI features based on the test type
    ''' </summary>
    ''' <param name="MessageID">ID for the message being sent</param>
    ''' <param name="TestMode">Test mode being performed</param>
    Private Sub SetTestActive(MessageID As String, TestMode As TestModes)

        Dim strTabName As String = ""

        Try
            ' A None mode leaves the UI and the test state untouched, so the later callbacks have
            ' no ID to match.
            If TestMode = TestModes.None Then Exit Sub

            ' m_TestLock is shared with SetTestNotActive and the completion callbacks, so the
            ' active flag and the ID are always updated together.
            SyncLock m_TestLock
                m_Active = True
                ' Completion callbacks compare their MessageID against this value to decide
                ' whether a result belongs to the current test.
                m_TestID = MessageID

                Me.Cursor = Cursors.Wait

                Select Case TestMode
                    Case TestModes.Mail
                        strTabName = TabMail.Name
                        ' The Cancel button replaces Send but starts disabled, so it is visible
                        ' yet cannot be clicked.
                        cmdTestMailCancel.IsEnabled = False
                        cmdTestMailSend.Visibility = Visibility.Collapsed
                        cmdTestMailCancel.Visibility = Visibility.Visible

                    Case TestModes.VAlert
                        strTabName = TabVAlert.Name
                        cmdTestVAlertCancel.IsEnabled = False
                        cmdTestVAlertSend.Visibility = Visibility.Collapsed
                        cmdTestVAlertCancel.Visibility = Visibility.Visible

                    Case TestModes.MQTT
                        strTabName = TabMQTT.Name
                        cmdTestMQTTCancel.IsEnabled = False
                        cmdTestMQTTSend.Visibility = Visibility.Collapsed
                        cmdTestMQTTCancel.Visibility = Visibility.Visible
                End Select

                ' Passes the tab being tested so SetupControlsForTest can treat that tab
                ' differently while the rest of the UI is locked. An unmatched mode passes an
                ' empty name.
                SetupControlsForTest(False, strTabName)
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Disables the test UI features that are active
    ''' </summary>
    Private Sub SetTestNotActive(ByVal ForceChange As Boolean)

        Try
            SyncLock m_TestLock
                ' ForceChange resets the test UI even when no test is recorded as active.
                If m_Active Or ForceChange Then
                    Try
                        ' All three tabs are reset regardless of which test ran, so the method
                        ' does not need to know the mode.
                        cmdTestMailSend.Visibility = Visibility.Visible
                        cmdTestMailCancel.Visibility = Visibility.Collapsed
                        cmdTestMailCancel.IsEnabled = False

                        cmdTestVAlertSend.Visibility = Visibility.Visible
                        cmdTestVAlertCancel.Visibility = Visibility.Collapsed
                        cmdTestVAlertCancel.IsEnabled = False

                        cmdTestMQTTSend.Visibility = Visibility.Visible
                        cmdTestMQTTCancel.Visibility = Visibility.Collapsed
                        cmdTestMQTTCancel.IsEnabled = False

                        'This will re-enable the tab controls since the test is complete
                        SetupControlsForTest(True, "")
                    Catch ex As Exception
                        Trace.WriteLine(ex.ToString())
                    Finally
                        ' Runs in Finally so the cursor, ID and active flag are cleared even if a
                        ' control update throws.
                        Me.Cursor = Cursors.Arrow

                        ' With the ID cleared, a result that arrives later for the same message no
                        ' longer matches and is ignored.
                        m_TestID = ""
                        m_Active = False
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

#End Region
#Region " Call Back Functions "

    ''' <summary>
    ''' Processes the result of sending mail
    ''' </summary>
    ''' <param name="args"></param>
    Private Sub ProcessSendMailComplete(args As SendMailResult)

        Dim strMsg As String = ""
        Dim strTitle As String = ""
        Dim intStyle As MsgBoxStyle

        Try
            SyncLock m_TestLock
                ' Results for any message other than the current test are dropped without a
                ' message box, because strMsg stays empty.
                If args.MessageID = m_TestID Then
                    If args.Result Then
                        strTitle = "Send Complete"
                        intStyle = MsgBoxStyle.Information
                        strMsg = "The test mail message was successfully sent."
                    Else
                        strTitle = "Send Error"
                        intStyle = MsgBoxStyle.Exclamation
                        strMsg = "The test mail message could not be sent."

                        'Append any error msg reported
                        If String.IsNullOrWhiteSpace(args.ErrorMsg) = False Then
                            ' The reported error text goes on a new line below the generic failure
                            ' sentence.
                            strMsg = strMsg & vbCrLf & args.ErrorMsg
                        End If
                    End If

                    'Re-enable the controls for user access since the test is complete
                    SetTestNotActive(False)
                End If
            End SyncLock

            ' The message box is shown after the lock is released, so the modal dialog does not
            ' hold m_TestLock while the user reads it. SetTestNotActive takes the same lock on the
            ' same thread, which SyncLock allows.
            If strMsg.Length > 0 Then
                MsgBox(strMsg, intStyle, strTitle)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Processes the result of sending MQTT data
    ''' </summary>
    ''' <param name="args"></param>
    Private Sub ProcessSendMQTTComplete(args As SendMQTTResult)

        Dim strMsg As String = ""
        Dim strTitle As String = ""
        Dim intStyle As MsgBoxStyle

        Try
            SyncLock m_TestLock
                ' Same flow as the mail callback, but the success flag is read from SendResult
                ' instead of Result.
                If args.MessageID = m_TestID Then
                    If args.SendResult Then
                        strTitle = "Send Complete"
                        intStyle = MsgBoxStyle.Information
                        strMsg = "The test message was successfully sent."
                    Else
                        strTitle = "Send Error"
                        intStyle = MsgBoxStyle.Exclamation
                        strMsg = "The test message could not be sent."

                        'Append any error msg reported
                        If String.IsNullOrWhiteSpace(args.ErrorMsg) = False Then
                            strMsg = strMsg & vbCrLf & args.ErrorMsg
                        End If
                    End If

                    'Re-enable the controls for user access since the test is complete
                    SetTestNotActive(False)
                End If
            End SyncLock

            ' strMsg is set only when the ID matched, so no dialog appears for an unrelated
            ' result.
            If strMsg.Length > 0 Then
                MsgBox(strMsg, intStyle, strTitle)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Processes the results of sending alert data
    ''' </summary>
    ''' <param name="args"></param>
    Private Sub ProcessSendVAlertComplete(args As SendVAlertResult)

        Dim strMsg As String = ""
        Dim strTitle As String = ""
        Dim intStyle As MsgBoxStyle

        Try
            SyncLock m_TestLock
                ' Matches against the current test ID exactly as the mail and MQTT callbacks do,
                ' then resets the test UI under the lock.
                If args.MessageID = m_TestID Then
                    If args.SendResult Then
                        strTitle = "Send Complete"
                        intStyle = MsgBoxStyle.Information
                        strMsg = "The test alert was successfully sent."
                    Else
                        strTitle = "Send Error"
                        intStyle = MsgBoxStyle.Exclamation
                        strMsg = "The test alert could not be sent."

                        'Append any error msg reported
                        If String.IsNullOrWhiteSpace(args.ErrorMsg) = False Then
                            strMsg = strMsg & vbCrLf & args.ErrorMsg
                        End If
                    End If

                    'Re-enable the controls for user access since the test is complete
                    SetTestNotActive(False)
                End If
            End SyncLock

            ' The dialog shows after the lock is released, as in the other two callbacks.
            If strMsg.Length > 0 Then
                MsgBox(strMsg, intStyle, strTitle)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try

    End Sub

#End Region

End Class
