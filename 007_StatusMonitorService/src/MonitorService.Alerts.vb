Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings

''' <summary>
''' The alerts of the service: a test result that must be notified becomes one message per channel
''' (mail, V-Alert, MQTT, syslog): a failure when the state manager flags it (NotifyFailure), a
''' return to normal when the item had been notified (mail only with send on normal; syslog as its
''' level allows). In mail schedule mode the notices wait for the next mail time. The initial
''' message goes once, when the first tests are complete.
''' </summary>
Partial Public Class MonitorService

    ' Indexed by TestStates: Unknown, Normal, Warning, Failure, Disabled, Alarm
    Private Shared ReadOnly STATE_NAMES() As String = {"Unknown", "Normal", "Warning", "Failure", "Disabled", "Alarm"}
    Private Shared ReadOnly JSON_STATES() As String = {JSON.STATUS_WARN, JSON.STATUS_UP, JSON.STATUS_WARN, JSON.STATUS_DOWN, JSON.STATUS_DISABLED, JSON.STATUS_ALARM}
    Private Shared ReadOnly MAIL_SUBJECTS() As MailManager.SUBJECTS = {MailManager.SUBJECTS.Warning, MailManager.SUBJECTS.Normal, MailManager.SUBJECTS.Warning, MailManager.SUBJECTS.Failure, MailManager.SUBJECTS.Warning, MailManager.SUBJECTS.Alarm}

    Private m_MailHeld As New List(Of MailManager.BaseMailMsg)
    Private m_MailMinute As Integer = -1
    Private m_InitSent As Integer

    Private Sub SendAlerts(ByVal e As TestResultEventArgs)
        Try
            SendAlertsOf(e)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SendAlertsOf(ByVal e As TestResultEventArgs)
        Dim Item As TestServer = e.Item
        Dim Failure As Boolean = e.NotifyFailure AndAlso Item.NotifyRequired()
        If Not Failure AndAlso Not (Item.EverNotified AndAlso Item.Status = TestStates.Normal AndAlso e.OldState <> TestStates.Normal) Then Return
        Dim Text As String = String.Format("{0} ({1}): {2} - {3} (was {4})", Item.Title, Item.DisplayIP, STATE_NAMES(Item.Status), Item.ResultMsg, STATE_NAMES(e.OldState))
        Dim Mail As MailSettings = m_Mail.MailValues
        Dim MailMsg As New MailManager.BaseMailMsg With {.Body = Now & " - " & Text, .SubjectType = MAIL_SUBJECTS(Item.Status), .SendAlone = Item.NotifyMustSendAlone()}
        If Mail.MailMode = MailModes.Schedule Then
            If Mail.Enabled AndAlso (Failure OrElse Mail.SendNormal) Then SyncLock m_MailHeld : m_MailHeld.Add(MailMsg) : End SyncLock
        ElseIf Failure OrElse Mail.AllowSendItemNormal Then
            m_Mail.AddMsgToSend(MailMsg)
        End If
        m_VAlert.AddMsgToSend(New VAlertManager.BaseAlertMsg With {.Body = Text, .SendAlone = Item.NotifyMustSendAlone()})
        m_MQTT.AddMsgToSend(New MQTTManager.BaseMQTTMsg With {.Payload = MQTTPayload(m_MQTT.SettingValues, JSON.STATUS_UP, Text, {Item})})
        m_Syslog.SendMessage(TestBase.GetLogLevelFromResult(Item.Result), LogStyles.None, Text)
    End Sub

    Private Sub HandleInitialTestsComplete(ByVal sender As Object, ByVal e As EventArgs)
        If Threading.Interlocked.Exchange(m_InitSent, 1) = 1 Then Return
        Dim Values As ServerSettings = m_State.GetServerSettings()
        Dim Text As String = Summary()
        If Values.Mail.AllowSendInitMsg Then m_Mail.AddMsgToSend(New MailManager.BaseMailMsg With {.Body = Text, .SubjectType = MailManager.SUBJECTS.Normal})
        If Values.VAlert.InitMsg Then m_VAlert.AddMsgToSend(New VAlertManager.BaseAlertMsg With {.Body = Text})
        If Values.MQTT.InitMsg Then m_MQTT.AddMsgToSend(New MQTTManager.BaseMQTTMsg With {.Payload = MQTTPayload(Values.MQTT, JSON.STATUS_UP, Text, m_State.GetAllItems())})
        If Values.Syslog.InitMsg Then m_Syslog.SendMessage(LogLevels.Notice, LogStyles.None, Text)
    End Sub

    ''' <summary> At a mail time of schedule mode: one mail with the state and the notices held since the last. </summary>
    Private Sub SendScheduledMail()
        Dim Mail As MailSettings = m_Mail.MailValues
        Dim Minute As Integer = Now.Hour * 60 + Now.Minute
        If Minute = m_MailMinute Then Return
        m_MailMinute = Minute
        If Not (Mail.Enabled AndAlso Mail.MailMode = MailModes.Schedule AndAlso Mail.GetMailTimes().Contains(Minute)) Then Return
        SyncLock m_MailHeld
            m_Mail.AddMsgToSend(New MailManager.BaseMailMsg With {.Body = String.Join(vbCrLf & vbCrLf, {Summary()}.Concat(m_MailHeld.Select(Function(m) m.Body))),
                .SubjectType = m_MailHeld.Select(Function(m) m.SubjectType).DefaultIfEmpty(MailManager.SUBJECTS.Normal).Max()})
            m_MailHeld.Clear()
        End SyncLock
    End Sub

    Private Function Summary() As String
        Dim S As ServerState = m_State.GetServerState()
        Return String.Format("{0} on {1}: {2} items - {3} normal, {4} warning, {5} failure, {6} alarm, {7} disabled, {8} unknown", My.Application.Info.Title,
            Environment.MachineName, S.TotalItems, S.NormalCount, S.WarningCount, S.FailureCount, S.AlarmCount, S.DisabledCount, S.UnknownCount)
    End Function

    ''' <summary> Basic: the text; JSON: a status packet of this monitor (reporter) and the items (endpoints). </summary>
    Private Function MQTTPayload(ByVal Values As MQTTSettings, ByVal Status As String, ByVal Text As String, ByVal Items As IEnumerable(Of TestServer)) As String
        If Values.MsgFormat <> MQTTFormats.JSON Then Return Text
        Dim Packet As New JSON.StatusPacket(New JSON.Reporter With {.areaid = Values.AreaID, .uniqid = m_State.MonitorID, .ip = m_State.GetLocalIP(), .name = Environment.MachineName, .status = Status})
        For Each Item In Items
            Packet.AddEndpoint(New JSON.EndPoint With {.ip = Item.DisplayIP, .name = Item.Title, .status = JSON_STATES(Item.Status), .details = Item.ResultMsg})
        Next
        Return Packet.ToJson()
    End Function

    ''' <summary> The connect message says this monitor is up, the last will that it is down. </summary>
    Private Sub UpdateMQTT(ByVal Values As MQTTSettings)
        m_MQTT.UpdateSettings(Values, MQTTPayload(Values, JSON.STATUS_UP, Environment.MachineName & " up", {}), MQTTPayload(Values, JSON.STATUS_DOWN, Environment.MachineName & " down", {}))
    End Sub

End Class
