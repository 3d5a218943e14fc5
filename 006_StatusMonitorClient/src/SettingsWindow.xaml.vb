' Holds the private state of a WPF settings window: Boolean flags, a lock object and a list of log
' controls, added to the window's XAML-generated partial class.
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Settings

''' <summary>
''' Interaction logic for SettingsWindow.xaml
''' </summary>
Partial Friend Class SettingsWindow
    Inherits System.Windows.Window

    Private m_Active As Boolean
    ''' <summary>
    ''' Holds Nothing until assigned, since it has no initializer.
    ''' </summary>
    Private m_TestLock As Object

    ''' <summary>
    ''' Each of these flags starts as False, the Visual Basic default for a Boolean field.
    ''' </summary>
    Private m_AllowMQTT As Boolean
    Private m_AllowVAlert As Boolean
    Private m_AllowAutoStart As Boolean
    Private m_AllowSyslogOps As Boolean
    Private m_AllowAreaID As Boolean
    Private m_AllowMailSchedule As Boolean
    Private m_AllowMailSecure As Boolean
    Private m_AllowMailOnNormal As Boolean
    Private m_AllowFirePanel As Boolean

    Private m_MailPasswdChanged As Boolean
    Private m_MQTTPasswdChanged As Boolean

    Private m_ShowMQTTFormat As Boolean
    Private m_LogCtrls As List(Of LogControls)

End Class
