' Stores client preferences as strings through VB's GetSetting and SaveSetting, keyed by the
' application title and a section held in the shared m_MainKey. Booleans are written as "1" or "0"
' and read back by numeric comparison. SetRemoteState switches every later read and write between
' the "Settings" and "Remote" sections, so it has to run before the values for that mode are
' loaded or saved. Readers fall back to the caller's default when an exception occurs, and writers
' return False instead. GetTestStateKey maps a test state to the name of its hide option.
Imports MonitorGlobals.Enums
Imports Microsoft.VisualBasic.Constants
Imports System.Math


Friend Class RegSettings
	Public Const MAIN_LEFT As String = "MainLeft"
	Public Const MAIN_TOP As String = "MainTop"
	Public Const MAIN_WIDTH As String = "MainWidth"
	Public Const MAIN_HEIGHT As String = "MainHeight"
	Public Const MAIN_STATE As String = "MainWinState"
    Public Const MAIN_COLLAPSED As String = "MainCollapsed"
    Public Const MAIN_COLLAPSED_LEFT As String = "MainCollapsedLeft"
    Public Const MAIN_COLLAPSED_TOP As String = "MainCollapsedTop"
	Public Const HIDE_NORMAL = "HideNormal"
	Public Const HIDE_WARNING = "HideWarning"
	Public Const HIDE_FAILURE = "HideFailure"
	Public Const HIDE_UNKNOWN = "HideUnknown"
	Public Const HIDE_DISABLED = "HideDisabled"
    Public Const HIDE_ALARM = "HideAlarm"
	Public Const AUTO_START As String = "AutoStart"
	Public Const ALARM_NOTIFY = "AlarmNotifications"
	Public Const TRAY_NOTIFY = "TrayNotifications"
    Public Const SHOW_WINDOW_FAIL As String = "ShowWindowOnFail"
    Public Const VIEW_LARGE_ICONS = "ViewLargeIcons"
    Public Const VIEW_DEVICE_GROUPS = "ViewDeviceGroups"
	Public Const ACTIVE_VIEW_STYLE = "ActiveViewStyle"
    Public Const ACTIVE_GROUP_TYPE = "ActiveGroupType"
    Public Const VIEW_NETWORK_CIDR = "ViewNetworkCIDR"
    Public Const LAST_REMOTE_HOST As String = "LastRemoteHost"
    Public Const LAST_REMOTE_PORT As String = "LastRemotePort"
    Public Const LAST_CONNECT_HOST As String = "LastConnectHost"
    Public Const LAST_CONNECT_DOMAIN As String = "LastConnectDomain"
    Public Const LAST_CONNECT_USER As String = "LastConnectUser"

    ''' <summary>
    ''' Default values that pair with the option names above.
    ''' </summary>
    Public Const DEF_AUTO_START As Boolean = True
    Public Const DEF_ALARM_NOTIFY As Boolean = True
    Public Const DEF_TRAY_NOTIFY As Boolean = True
    Public Const DEF_SHOW_WINDOW_FAIL As Boolean = True
    Public Const DEF_VIEW_LARGE_ICONS As Boolean = False
    Public Const DEF_VIEW_DEVICE_GROUPS = True

    Private Const KEY_SETTINGS As String = "Settings"
    Private Const KEY_REMOTE As String = "Remote"
    ''' <summary>
    ''' Section name shared by every read and write; it starts at "Settings" until SetRemoteState
    ''' changes it.
    ''' </summary>
    Private Shared m_MainKey As String = KEY_SETTINGS

    Public Shared Function GetBoolFromReg(ByVal KeyName As String, ByVal DefaultVal As Boolean) As Boolean
        Try
            ' Delegates to the overload that reports errors and discards the flag; that overload
            ' already catches, so this Catch is only a second layer.
            Return GetBoolFromReg(KeyName, DefaultVal, Nothing)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return DefaultVal
        End Try
    End Function

    Public Shared Function GetBoolFromReg(ByVal KeyName As String, ByVal DefaultVal As Boolean, ByRef HadErrors As Boolean) As Boolean
        Try
            ' Reset first so the caller's flag reflects only this call.
            HadErrors = False
            ' The default is passed in stored form, so a missing key yields "1" or "0" and decodes
            ' to DefaultVal.
            Dim strDefault As String = If(DefaultVal, "1", "0")
            ' Val reads the leading number, so "1" and " 1 " give True, while "0", "2" or "yes"
            ' (Val gives 0) give False; non-numeric stored text therefore reads False whatever the
            ' default.
            Return Val(Trim(GetSetting(My.Application.Info.Title, m_MainKey, KeyName, strDefault))) = 1
        Catch ex As Exception
            HadErrors = True
            Trace.WriteLine(ex.ToString)
            Return DefaultVal
        End Try
    End Function

    Public Shared Function GetStringFromReg(ByVal KeyName As String, ByVal DefaultStr As String) As String
        Try
            ' Trimming applies to both stored values and the default, so leading and trailing
            ' spaces never survive a read.
            Return Trim(GetSetting(My.Application.Info.Title, m_MainKey, KeyName, DefaultStr))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return DefaultStr
        End Try
    End Function

    Public Shared Function GetStringFromReg(ByVal KeyName As String, ByVal DefaultStr As String, ByRef HadErrors As Boolean) As String
        Try
            HadErrors = False
            Return Trim(GetSetting(My.Application.Info.Title, m_MainKey, KeyName, DefaultStr))
        Catch ex As Exception
            HadErrors = True
            Trace.WriteLine(ex.ToString)
            Return DefaultStr
        End Try
    End Function

    Public Shared Function SaveBoolToReg(ByVal KeyName As String, ByVal ItemValue As Boolean) As Boolean
        Try
            ' Uses the same "1"/"0" encoding that GetBoolFromReg decodes.
            Dim strValue As String = If(ItemValue, "1", "0")
            SaveSetting(My.Application.Info.Title, m_MainKey, KeyName, strValue)
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Public Shared Function SaveStringToReg(ByVal KeyName As String, ByVal ItemStr As String) As Boolean
        Try
            ' Saved untrimmed, but the readers trim it on the way back.
            SaveSetting(My.Application.Info.Title, m_MainKey, KeyName, ItemStr)
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A state with no matching case returns "", so callers get an empty key rather than an
    ''' exception.
    ''' </summary>
    Public Shared Function GetTestStateKey(ByVal TestState As TestStates) As String
        Try
            Dim strKey As String = ""
            Select Case TestState
                Case TestStates.Unknown
                    strKey = HIDE_UNKNOWN
                Case TestStates.Normal
                    strKey = HIDE_NORMAL
                Case TestStates.Warning
                    strKey = HIDE_WARNING
                Case TestStates.Failure
                    strKey = HIDE_FAILURE
                Case TestStates.Disabled
                    strKey = HIDE_DISABLED
                Case TestStates.AlarmInput
                    strKey = HIDE_ALARM
                Case Else
                    strKey = ""
            End Select
            Return strKey
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Values saved in one section cannot be seen after switching to the other, because the section
    ''' name is part of every lookup.
    ''' </summary>
    Public Shared Sub SetRemoteState(ByVal IsRemote As Boolean)
        If IsRemote Then
            m_MainKey = KEY_REMOTE
        Else
            m_MainKey = KEY_SETTINGS
        End If
    End Sub

End Class
