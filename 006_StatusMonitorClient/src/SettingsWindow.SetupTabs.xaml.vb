' Fills the settings window's controls from settings objects and sets which configuration tabs are
' shown. Each Setup function copies values from its settings object into text boxes, check boxes,
' a combo box or a list box, and returns True when that works. Any exception is written to Trace
' and turned into a False result, so the caller learns of a failure without it being raised. Tab
' visibility depends on the AllowGlobal, m_AllowVAlert and m_AllowMQTT flags.
Imports System.Windows.Controls
Imports MonitorGlobals
Imports MonitorSupport

Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.Settings


Partial Friend Class SettingsWindow
    Inherits System.Windows.Window


#Region "Properties"

#End Region

#Region "Controls"

#End Region

#Region "Control Interface"

    ''' <summary>
    ''' Only the first relay item is shown. When there are none, a new RelayItem with its port set
    ''' to Params.Relay_DefPort fills the controls.
    ''' </summary>
    Private Function SetupRelayControls(ByVal RelayValues As RelaySettings) As Boolean
        Try
            Dim Result As Boolean = True
            chkRelayManual.IsChecked = RelayValues.ManualReset
            Dim Item As RelayItem
            If RelayValues.Items.Count = 0 Then
                Item = New RelayItem
                Item.Port = Params.Relay_DefPort
            Else
                Item = RelayValues.Items(0)
            End If
            txtRelayIP.Text = Item.IPAddr
            ' A port of zero or less shows an empty box rather than a number.
            If Item.Port > 0 Then
                txtRelayPort.Text = Item.Port
            Else
                txtRelayPort.Text = ""
            End If
            ' The relay number is stored zero-based and shown one-based, so a stored 0 shows as
            ' "1". A number that Params.ValidRelayNum rejects leaves the box empty.
            If Params.ValidRelayNum(Item.RelayNum) Then
                txtRelayNum.Text = Item.RelayNum + 1
            Else
                txtRelayNum.Text = ""
            End If
            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function SetupTabs() As Boolean
        Try
            ' With AllowGlobal off, all six tabs are hidden whatever the VAlert and MQTT flags
            ' say. With it on, those two tabs still need their own flags. Hidden keeps the tab's
            ' layout space, unlike Collapsed.
            If AllowGlobal Then
                TabTestControl.Visibility = System.Windows.Visibility.Visible
                TabMail.Visibility = System.Windows.Visibility.Visible
                TabSyslog.Visibility = System.Windows.Visibility.Visible
                TabRelays.Visibility = System.Windows.Visibility.Visible
                TabVAlert.Visibility = If(m_AllowVAlert, System.Windows.Visibility.Visible, System.Windows.Visibility.Hidden)
                TabMQTT.Visibility = If(m_AllowMQTT, System.Windows.Visibility.Visible, System.Windows.Visibility.Hidden)
            Else
                TabTestControl.Visibility = System.Windows.Visibility.Hidden
                TabMail.Visibility = System.Windows.Visibility.Hidden
                TabSyslog.Visibility = System.Windows.Visibility.Hidden
                TabRelays.Visibility = System.Windows.Visibility.Hidden
                TabVAlert.Visibility = System.Windows.Visibility.Hidden
                TabMQTT.Visibility = System.Windows.Visibility.Hidden
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function SetupTestControls(ByVal ControlValues As ControlSettings) As Boolean
        Try
            Dim Result As Boolean = True
            txtDeviceTimeout.Text = ControlValues.DeviceTimeout
            txtTestDelay.Text = ControlValues.TestDelay
            txtDelayThreshold.Text = ControlValues.DelayThreshold
            txtUDPPort.Text = ControlValues.UDPPort
            ' Result turns False only when the combo cannot select the FailsBeforeNotify value.
            ' The text boxes above are filled either way.
            If Not ComboCtrl.SelectComboValue(cboFailsBeforeNotify, ControlValues.FailsBeforeNotify) Then
                Result = False
            End If
            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function SetupVAlertControls(AlertValues As VAlertSettings) As Boolean
        Try
            Dim Result As Boolean = True
            ' The entry box and the list are cleared first, so a repeated call does not add the
            ' channels a second time.
            txtVAlertChannels.Text = ""
            lstVAlertChannels.Items.Clear()
            chkVAlertEnabled.IsChecked = AlertValues.Enabled
            chkVAlertInitMsg.IsChecked = AlertValues.InitMsg
            txtVAlertServerName.Text = AlertValues.ServerName
            txtVAlertToken.Text = AlertValues.Token
            txtVAlertSendTimeout.Text = AlertValues.SendTimeout
            txtVAlertBufferTimeout.Text = AlertValues.BufferTimeout
            txtVAlertBufferLimit.Text = AlertValues.BufferLimit
            ' Channels set to Nothing leaves the list empty. Blank or whitespace-only names are
            ' skipped, and each other name is added in order as a ListBoxItem.
            If AlertValues.Channels IsNot Nothing Then
                For Each s As String In AlertValues.Channels
                    If Not String.IsNullOrWhiteSpace(s) Then
                        Dim item As New ListBoxItem
                        item.Content = s
                        lstVAlertChannels.Items.Add(item)
                    End If
                Next
            End If
            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

#End Region

#Region "Variables"

#End Region

End Class
