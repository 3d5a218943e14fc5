' Main window of a WPF status-monitoring client. The proxy, state manager, filter and alarm are
' handed in through properties, so they must be set before the window loads. The Loaded handler
' subscribes to the proxy and state-manager events, builds a default filter if none was supplied,
' and runs the setup steps in a fixed order. Closing is refused while an action is busy; otherwise
' the proxy password is expired. Closed undoes the subscriptions and menu handlers and saves the
' window size.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports StatusMonitor.Monitor
Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Client.Windows
Imports StatusMonitor.Client.Controls
Imports StatusMonitor.DataItems
Imports System.ServiceProcess
Imports Nortavio.LogWriters

Partial Friend Class MainWindow
    Inherits Window

    Private Const URI_NAVIGATE_BUFFER As Integer = 2 'in seconds
    Private Const NORMAL_HEIGHT As Integer = 570
    Private Const NORMAL_WIDTH As Integer = 750
    Private Const HB_ACTIVATE_DELAY As Integer = 2000 ' time to wait after a test is completed before activating or deactivating relay
    ''' <summary>
    ''' While true, the Closing handler cancels the close and the About button does nothing.
    ''' </summary>
    Private m_Active As Boolean 'is the form busy performing an action?
    Private m_Closed As Boolean 'has the form been closed?
    Private m_Loaded As Boolean 'has the form been loaded?
    Private m_Alarm As AudioAlarm
    Private m_Proxy As ClientProxy
    Private m_State As ClientStateManager
    Private m_DataView As ListCollectionView
    Private m_ViewLock As Object
    Private m_Filter As TestItemFilter
    Private m_LastUri As String = ""
    Private m_LastNavigate As DateTime
    Private m_IsCollapsed As Boolean = False
    ''' <summary>
    ''' True only while the Loaded handler runs; the Finally block clears it even if setup fails.
    ''' </summary>
    Private m_IgnoreClicks As Boolean = False
    Private m_GroupTracker As GroupStateTrackConverter
    Private m_GroupNetworkMenus As Dictionary(Of Integer, MenuItem)
    Private m_DevLock As Object
    ''' <summary>
    ''' Filled from the state manager on load; stays Nothing when no state manager was assigned.
    ''' </summary>
    Private m_DevTypes As Dictionary(Of Integer, DeviceType) = Nothing

#Region "Controls"

#End Region

#Region "c'tors"

    Public Sub New()

        ' Defaults are set before InitializeComponent; callers can overwrite them after
        ' construction.
        Me.IsRemote = False
        Me.InitialItemID = ""

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

#End Region

#Region "Public Properties"

    Public Property IsRemote As Boolean
    Public Property InitialItemID As String

#End Region

#Region "Window Events"

    Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            m_Active = False
            m_Closed = False
            m_Loaded = False
            ' Click handling is suppressed until the Finally block below, so setup-time control
            ' changes are not treated as user actions.
            m_IgnoreClicks = True
            m_LastUri = ""
            m_LastNavigate = DateTime.Now
            m_DevLock = New Object
            m_ViewLock = New Object
            Me.Title = My.Application.Info.Title
            ' With no state manager assigned, no state events are wired and the device-type table
            ' stays Nothing.
            If m_State IsNot Nothing Then
                m_DevTypes = m_State.GetDeviceTypes
                AddHandler m_State.PropertyChanged, AddressOf StatePropertyChanged
                AddHandler m_State.DeviceTypesChanged, AddressOf HandleDeviceTypesChanged
            End If
            If m_Proxy IsNot Nothing Then
                AddHandler m_Proxy.ProxyEventRaised, AddressOf HandleProxyEvent
                ' The password is expired here on load and again when the window closes normally.
                m_Proxy.ExpirePassword()
                If m_Proxy.IsConnected = False Then
                    SetStatusMsg("Not Connected...")
                End If
            End If

            ' A filter supplied through the Filter property is kept; otherwise the default filter
            ' is built from a set holding only the Alarm state.
            If m_Filter Is Nothing Then
                ' Up the threshold for Filtering--i.e., by default should not show in alarm state
                Dim filterSettings As New HashSet(Of Enums.TestStates)
                filterSettings.Add(Enums.TestStates.Alarm)
                m_Filter = New TestItemFilter(filterSettings)
            End If

            SetupNetInfo()
            SetAvailableButtons()

            SetupGroupByNetworkMenus()

            InitializeDevTypeConverter(sender)

            InitializeAlarmBindings()
            InitializeServiceVersionBindings()
            InitializeRelayBindings(sender)
            InitializeSummaryBindings()
            InitializeNetworkBindings(sender)
            InitializePortBindings(sender)
            Me.InitializeDataSource()
            SetupForPausedState()

            Me.PopPorts.CustomPopupPlacementCallback = New CustomPopupPlacementCallback(AddressOf Me.PortPopupPlacementCallback)

            ' FindResource throws if the key is missing; the Catch below then logs the error.
            m_GroupTracker = sender.FindResource("GroupTracker")


        Catch ex As Exception
            ' An exception in any earlier step skips all later setup steps; it is only logged, and
            ' the window still opens.
            Trace.WriteLine(ex.ToString)
        Finally
            ' The Finally block runs even after a failed setup, so the window is always marked
            ' loaded, clicks are re-enabled and the stored collapsed state is applied.
            m_Loaded = True
            m_IgnoreClicks = False
            SetWindowState(m_IsCollapsed)
        End Try
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            If (m_Active = True) Then
                ' Cancelling while an action is busy keeps the window open until that work ends.
                e.Cancel = True
            Else
                m_Proxy.ExpirePassword()
            End If
        Catch ex As Exception
            ' Need to eat this so the possible servicefaultexception does not propagate to the main window thread.
        End Try
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' Detaching the list source and unsubscribing from the longer-lived proxy and state
            ' objects stops their event delegates from keeping this window referenced.
            lstMain.ItemsSource = Nothing
            If (m_State IsNot Nothing) Then
                RemoveHandler m_State.PropertyChanged, AddressOf StatePropertyChanged
                RemoveHandler m_State.DeviceTypesChanged, AddressOf HandleDeviceTypesChanged
            End If
            If (m_Proxy IsNot Nothing) Then RemoveHandler m_Proxy.ProxyEventRaised, AddressOf HandleProxyEvent
            Me.SaveSizeToRegistry()
            If m_GroupNetworkMenus IsNot Nothing Then
                ' A separate Try makes sure the menu dictionary is cleared even if removing a
                ' click handler fails.
                Try
                    For Each item As MenuItem In m_GroupNetworkMenus.Values
                        RemoveHandler item.Click, AddressOf HandleGroupSubnetClick
                    Next
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    m_GroupNetworkMenus.Clear()
                End Try

            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' Set in Finally, so the window counts as closed even when cleanup throws.
            m_Closed = True
        End Try
    End Sub


#End Region

#Region "form properties"

    Public Property Alarm As AudioAlarm
        Get
            Return m_Alarm
        End Get
        Set(ByVal value As AudioAlarm)
            m_Alarm = value
        End Set
    End Property

    Public Property Filter As TestItemFilter
        Get
            Return m_Filter
        End Get
        Set(ByVal value As TestItemFilter)
            m_Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this after the window has loaded leaves the new proxy without the event subscription
    ''' made in the Loaded handler.
    ''' </summary>
    Public Property Proxy As ClientProxy
        Get
            Return m_Proxy
        End Get
        Set(value As ClientProxy)
            m_Proxy = value
        End Set
    End Property

    Public Property StateManager As ClientStateManager
        Get
            Return m_State
        End Get
        Set(value As ClientStateManager)
            m_State = value
        End Set
    End Property

#End Region

#Region "toolbar buttons"


    Private Sub cmdAbout_Click(sender As Object, e As RoutedEventArgs) Handles cmdAbout.Click
        ' The click is ignored while another action is busy.
        If (m_Active) Then
            Exit Sub
        End If
        Try
            ' The list selection is cleared, then the About dialog is shown modally, owned by this
            ' window.
            lstMain.SelectedItem = Nothing
            Dim win As New AboutWindow
            With win
                .Owner = Me
                .ShowDialog()
            End With

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

End Class
