' Drives the main status window: it restores the window on a custom show-me message and builds one
' shared port popup for the heartbeat, remote and local UDP ports from the state held in m_State.
' It also hides test states through m_Filter, saves those choices to the registry, and reads the
' saved view style, grouping, network prefix, size and position back on startup. Device types are
' merged into m_DevTypes under m_DevLock. The view filter is installed under m_ViewLock, and
' m_IgnoreClicks is raised around programmatic control changes and then restored.
' InitializeDataSource must create m_DataView from m_State.TestItems before InitializeFilter can
' attach a filter to it.
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports StatusMonitor.DataItems
Imports StatusMonitor.Factory
Imports StatusMonitor.Globals
Imports StatusMonitor.Support.WPFSupport
Imports StatusMonitor.Support.Validation
Imports StatusMonitor.Support.FileValidation
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Client.Proxy.ProxySupport

Partial Class MainWindow
    Inherits Window

#Region " Event Handlers "

    'SYNCLOCK:  App Shutdown
    Private Function HwndHandler(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, _
                                 ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        ' Every path, including the exception path, returns IntPtr.Zero with handled left False,
        ' so the message also goes on to normal processing.
        Try
            handled = False

            Select Case msg
                ' The window is restored from Minimized before Show and Activate, so it comes
                ' forward at normal size and not as a taskbar entry.
                Case NativeMethods.WM_SHOWME
                    If Me.WindowState = WindowState.Minimized Then Me.WindowState = WindowState.Normal
                    Me.Show()
                    Me.Activate()
            End Select
            Return IntPtr.Zero
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return IntPtr.Zero
        End Try
    End Function

    ''' <summary>
    ''' Fills the shared port popup for the heartbeat port. If m_State is Nothing, only the title
    ''' changes and the popup stays closed.
    ''' </summary>
    Private Sub HBPort_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' The popup is closed before it is refilled, and the final IsOpen = True reopens it.
            ' Clicking a different port link therefore switches its contents in place.
            PopPorts.IsOpen = False
            ' The Tag records which port the popup's Activate, Enable and Disable links will act
            ' on.
            PopPorts.Tag = PortTypes.Heartbeat
            lblPortTitle.Text = "Heartbeat Testing"
            If m_State IsNot Nothing Then
                lblPortMsg.Background = txtHBPortMain.Background
                PanelPortLinks.Background = lblPortMsg.Background
                Dim State As Enums.PortStates = m_State.HBState
                ' The heartbeat port never offers Close All. That link exists only for remote
                ' connections.
                txtPortCloseAll.Visibility = Visibility.Collapsed
                Select Case State
                    ' Active shows only Disable, and Failed shows Activate and Disable. Suggested
                    ' and every other state show only Enable, so they differ only in the message
                    ' text.
                    Case Enums.PortStates.Active
                        lblPortMsg.Text = "Heartbeat Testing is enabled and active."
                        txtPortActivate.Visibility = Visibility.Collapsed
                        txtPortEnable.Visibility = Visibility.Collapsed
                        txtPortDisable.Visibility = Visibility.Visible
                    Case Enums.PortStates.Failed
                        lblPortMsg.Text = "Heartbeat Testing is enabled but failed to activate.  Please make sure there are no other programs running on this machine that may have obtained exclusive access to the port."
                        txtPortActivate.Visibility = Visibility.Visible
                        txtPortEnable.Visibility = Visibility.Collapsed
                        txtPortDisable.Visibility = Visibility.Visible
                    Case Enums.PortStates.Suggested
                        lblPortMsg.Text = "Heartbeat Testing is disabled but might be preferred for the current configuration.  Please enable Heartbeat Testing if desired."
                        txtPortActivate.Visibility = Visibility.Collapsed
                        txtPortEnable.Visibility = Visibility.Visible
                        txtPortDisable.Visibility = Visibility.Collapsed
                    Case Else
                        lblPortMsg.Text = "Heartbeat Testing is disabled."
                        txtPortActivate.Visibility = Visibility.Collapsed
                        txtPortEnable.Visibility = Visibility.Visible
                        txtPortDisable.Visibility = Visibility.Collapsed
                End Select
                PopPorts.IsOpen = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the same popup for the remote port. Enable and Disable are collapsed in every branch,
    ''' so remote access cannot be switched on or off from here.
    ''' </summary>
    Private Sub RemotePort_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim State As Enums.PortStates
        Dim Connects As Integer
        ' CanCloseAll starts as False, the Boolean default, and only the Active branch can set it.
        Dim CanCloseAll As Boolean
        Try
            PopPorts.IsOpen = False
            PopPorts.Tag = PortTypes.Remote
            lblPortTitle.Text = "Remote Access"
            If m_State IsNot Nothing Then
                lblPortMsg.Background = txtRemotePortMain.Background
                PanelPortLinks.Background = lblPortMsg.Background
                State = m_State.RemoteState
                Connects = m_State.RemoteConnects
                Select Case State
                    Case Enums.PortStates.Active
                        lblPortMsg.Text = "Remote Access is enabled and listening." & vbCrLf & "Active Connections : " & CStr(Connects)
                        txtPortActivate.Visibility = Visibility.Collapsed
                        txtPortEnable.Visibility = Visibility.Collapsed
                        txtPortDisable.Visibility = Visibility.Collapsed
                        ' Close All needs both live connections and a service that reports the
                        ' RemoteCloseAll feature. For example, 3 connections with the feature
                        ' shows the link, and 0 connections hides it even when the feature is
                        ' present.
                        If Connects > 0 AndAlso m_State.ServiceHasFeature(Enums.FeatureTypes.RemoteCloseAll) Then
                            CanCloseAll = True
                        End If
                        If CanCloseAll Then
                            txtPortCloseAll.Visibility = Visibility.Visible
                        Else
                            txtPortCloseAll.Visibility = Visibility.Collapsed
                        End If
                    ' A failed listener offers only Activate. Any other non-active state is
                    ' reported as disabled with no links.
                    Case Enums.PortStates.Failed
                        lblPortMsg.Text = "Remote Access is enabled but failed to activate.  Please make sure there are no other programs running on this machine that may have obtained exclusive access to the port."
                        txtPortActivate.Visibility = Visibility.Visible
                        txtPortEnable.Visibility = Visibility.Collapsed
                        txtPortDisable.Visibility = Visibility.Collapsed
                        txtPortCloseAll.Visibility = Visibility.Collapsed
                    Case Else
                        lblPortMsg.Text = "Remote Access is disabled."
                        txtPortActivate.Visibility = Visibility.Collapsed
                        txtPortEnable.Visibility = Visibility.Collapsed
                        txtPortDisable.Visibility = Visibility.Collapsed
                        txtPortCloseAll.Visibility = Visibility.Collapsed
                End Select
                PopPorts.IsOpen = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the popup for the local monitor port, which has no enabled or disabled setting.
    ''' </summary>
    Private Sub UDPPort_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            PopPorts.IsOpen = False
            PopPorts.Tag = PortTypes.LocalUDP
            lblPortTitle.Text = "Local Monitor Port"
            If m_State IsNot Nothing Then
                lblPortMsg.Background = txtUDPPortMain.Background
                PanelPortLinks.Background = lblPortMsg.Background
                txtPortCloseAll.Visibility = Visibility.Collapsed
                ' Any state other than Active is reported as a failure and offers Activate.
                If m_State.UDPState = Enums.PortStates.Active Then
                    lblPortMsg.Text = "The Local Monitor Port is active."
                    txtPortActivate.Visibility = Visibility.Collapsed
                    txtPortEnable.Visibility = Visibility.Collapsed
                    txtPortDisable.Visibility = Visibility.Collapsed
                Else
                    lblPortMsg.Text = "The Local Monitor Port for standard communications failed to activate.  Please make sure there are no other programs running on this machine that may have obtained exclusive access to the port."
                    txtPortActivate.Visibility = Visibility.Visible
                    txtPortEnable.Visibility = Visibility.Collapsed
                    txtPortDisable.Visibility = Visibility.Collapsed
                End If
                PopPorts.IsOpen = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

#Region " UI Methods "

    ''' <summary>
    ''' Same as the three-argument form with ForceButtonSynch set to False.
    ''' </summary>
    Private Function ChangeFilter(ByVal TestState As Enums.TestStates, ByVal HideState As Boolean) As Boolean
        Return ChangeFilter(TestState, HideState, False)
    End Function
    ''' <summary>
    ''' Hides or shows one test state, saves the change, and re-applies the filter with a refresh.
    ''' It returns False if the filter did not change, the registry save failed, or the UI update
    ''' failed.
    ''' </summary>
    Private Function ChangeFilter(ByVal TestState As Enums.TestStates, ByVal HideState As Boolean, ByVal ForceButtonSynch As Boolean) As Boolean
        Try
            Dim Key As String
            Dim Result As Boolean = True
            Dim AnyChange As Boolean = False
            Dim SyncButtons As Boolean = ForceButtonSynch
            'update the filter
            If HideState Then
                ' HideState and ShowState report whether the filter actually changed. Only a real
                ' change is written to the registry.
                AnyChange = m_Filter.HideState(TestState)
            Else
                AnyChange = m_Filter.ShowState(TestState)
            End If
            'save the change to the registry
            If AnyChange Then
                Key = RegSettings.GetTestStateKey(TestState)
                ' A state with no registry key is still filtered, just not saved, and this does
                ' not count as a failure.
                If Not String.IsNullOrWhiteSpace(Key) Then
                    If Not RegSettings.SaveBoolToReg(Key, HideState) Then Result = False
                End If
            Else
                ' When the filter rejects the change, the toggle buttons are forced back to the
                ' filter's real state, so a clicked button does not show a state that was not
                ' applied.
                Result = False
                'updated failed
                SyncButtons = True
            End If
            'update the ui
            If Not InitializeFilter(False, SyncButtons, True) Then Result = False
            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Discards all tracked collapsed groups, if a tracker exists.
    ''' </summary>
    Private Sub ClearCollapsedGroups()
        Try
            If m_GroupTracker IsNot Nothing Then m_GroupTracker.RemoveAll()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Returns cloned device types so callers can use them without holding m_DevLock. The result is
    ''' an empty dictionary when none are loaded, and Nothing if any step throws.
    ''' </summary>
    Private Function CloneDeviceTypes() As Dictionary(Of Integer, DeviceType)
        Dim DevType As DeviceType = Nothing
        Try
            Dim Types As New Dictionary(Of Integer, DeviceType)
            SyncLock m_DevLock
                If m_DevTypes IsNot Nothing AndAlso m_DevTypes.Count > 0 Then
                    For Each Item In m_DevTypes
                        DevType = Item.Value.Clone()
                        ' The copy is keyed by each clone's TypeID, not by the source key. Two
                        ' entries with the same TypeID make Add throw, so the method returns
                        ' Nothing.
                        Types.Add(DevType.TypeID, DevType)
                    Next
                End If
            End SyncLock
            Return Types
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the saved view style. A blank value falls back to the older Boolean setting, a digit
    ''' string is converted to the enum by its number, and anything else keeps SmallIcons.
    ''' </summary>
    Private Function GetActiveViewFromRegistry() As ViewStyles
        Dim AccessKey As String
        Dim Result As ViewStyles = ViewStyles.SmallIcons
        Try
            AccessKey = RegSettings.GetStringFromReg("ActiveViewStyle", String.Empty)
            If String.IsNullOrWhiteSpace(AccessKey) Then
                'we haven't yet transitioned from bool to string value
                Result = If(RegSettings.GetBoolFromReg("ViewLargeIcons", False), ViewStyles.LargeIcons, ViewStyles.SmallIcons)
            ElseIf IsDigitString(AccessKey) Then
                ' For example, "2" becomes the ViewStyles member with value 2. A digit string too
                ' large for an Integer throws here, is caught, and leaves SmallIcons.
                Result = CType(AccessKey, ViewStyles)
            Else
                'default to small icons
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Reads the view style from the menu check marks. Large icons win if more than one item is
    ''' checked, and small icons are the fallback.
    ''' </summary>
    Private Function GetActiveViewFromWindow() As ViewStyles
        Dim Result As ViewStyles = ViewStyles.SmallIcons
        Try
            If mnuViewLarge.IsChecked Then
                Result = ViewStyles.LargeIcons
            ElseIf mnuViewSwitchboard.IsChecked Then
                Result = ViewStyles.Switchboard
            Else
                'small icons default
                Result = ViewStyles.SmallIcons
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Reads the saved network prefix length used for network grouping. Missing, non-numeric or
    ''' unconvertible values give 24.
    ''' </summary>
    Private Function GetGroupNetworkFromRegistry() As Integer
        Dim AccessKey As String
        Dim Result As Integer = 24
        Try
            ' The default 24 is passed in as a number, so when nothing is stored it comes back as
            ' the string "24" and passes the digit test.
            AccessKey = RegSettings.GetStringFromReg("ViewNetworkCIDR", 24)
            If IsDigitString(AccessKey) Then
                Result = CType(AccessKey, Integer)
            Else
                'default to 24
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Same pattern as the view style. A blank value falls back to the older Boolean
    ''' "ViewDeviceGroups" setting, where True (also its default) means DevType and False means
    ''' None.
    ''' </summary>
    Private Function GetGroupTypeFromRegistry() As GroupTypes
        Dim AccessKey As String
        Dim Result As GroupTypes = GroupTypes.DevType
        Try
            AccessKey = RegSettings.GetStringFromReg("ActiveGroupType", String.Empty)
            If String.IsNullOrWhiteSpace(AccessKey) Then
                'we haven't yet transitioned from bool to string value
                Result = If(RegSettings.GetBoolFromReg("ViewDeviceGroups", True), GroupTypes.DevType, GroupTypes.None)
            ElseIf IsDigitString(AccessKey) Then
                Result = CType(AccessKey, GroupTypes)
            Else
                'default to dev type
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Merges the service's current device types into m_DevTypes in place and queues a view refresh
    ''' only if something changed.
    ''' </summary>
    Private Sub HandleDeviceTypesChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim NewDevType As DeviceType = Nothing
        Dim TypesChanged As Boolean
        Try
            ' The merge keeps the same dictionary instance and updates existing entries with
            ' CopyProperties instead of replacing them. Converters that were given this reference
            ' therefore see the new settings.
            SyncLock m_DevLock
                'retrieve the current settings
                Dim DevTypes As Dictionary(Of Integer, DeviceType) = m_State.GetDeviceTypes()
                'make sure we have a valid collection to hold the types
                If m_DevTypes Is Nothing Then m_DevTypes = New Dictionary(Of Integer, DeviceType)
                'update the list if any changes
                If DevTypes IsNot Nothing AndAlso DevTypes.Count > 0 Then
                    ' Example: local {1, 2}, incoming {2 with new settings, 3}. Type 3 is added,
                    ' type 2 is updated, and type 1 is removed below, all followed by one refresh.
                    For Each Result In DevTypes
                        NewDevType = Result.Value
                        If Not m_DevTypes.ContainsKey(Result.Key) Then
                            'add a new item
                            m_DevTypes.Add(Result.Key, NewDevType)
                            TypesChanged = True
                        ElseIf Not m_DevTypes(Result.Key).SettingsMatch(NewDevType) Then
                            'update the properties
                            m_DevTypes(Result.Key).CopyProperties(NewDevType)
                            TypesChanged = True
                        End If
                    Next
                    'now remove any that are missing
                    If m_DevTypes.Count > 0 Then
                        ' Keys to remove are collected first, because removing from a Dictionary
                        ' while enumerating it throws.
                        Dim List As New List(Of Integer)
                        For Each Result In m_DevTypes
                            If Not DevTypes.ContainsKey(Result.Key) Then List.Add(Result.Key)
                        Next
                        If List.Count > 0 Then
                            For Each TypeID In List
                                m_DevTypes.Remove(TypeID)
                                TypesChanged = True
                            Next
                        End If
                    End If
                Else
                    'no change
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Try
                ' The refresh is queued in Finally, so it still happens when a change was made
                ' before an exception. BeginInvoke runs RefreshView on the UI dispatcher without
                ' waiting for it.
                If TypesChanged Then Application.Current.Dispatcher.BeginInvoke(New RefreshViewDelegate(AddressOf RefreshView), Windows.Threading.DispatcherPriority.Normal)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Turns connection events into status-bar text and hands it to SetStatusMsg on the UI
    ''' dispatcher.
    ''' </summary>
    Private Sub HandleProxyEvent(ByVal sender As Object, ByVal e As ProxyEventArgs)
        Try
            'neither the connection state nor the primary service state is an issue on startup since we've synchronized
            'so we're just concerned with the connection to the statusMonitor server
            Dim Msg As String
            Select Case e.EventType
                Case ProxyEvents.Connecting : Msg = "Connecting..."
                Case ProxyEvents.Disconnected : Msg = "Not Connected"
                Case ProxyEvents.SynchStarted : Msg = "Synchronizing..."
                Case ProxyEvents.SynchFailed : Msg = "Synchronization Error"
                ' Events not listed post an empty string, which replaces any earlier status text.
                Case Else
                    'do nothing
                    Msg = ""
            End Select
            Application.Current.Dispatcher.BeginInvoke(New SetStatusMsgDelegate(AddressOf SetStatusMsg), Windows.Threading.DispatcherPriority.Normal, Msg)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

#Region " Inits "

    ''' <summary>
    ''' Applies the saved collapsed or expanded state to the main expander and returns False if
    ''' SetMainCollapsed fails.
    ''' </summary>
    Public Function InitDisplayFromRegistry() As Boolean
        Dim SaveState As Boolean
        Try
            Dim Result As Boolean = True
            ' The previous m_IgnoreClicks value is saved and restored in Finally, not simply reset
            ' to False, so a caller that already suppressed clicks keeps suppressing them.
            SaveState = m_IgnoreClicks
            ' Setting IsExpanded below raises the expander's events, and this flag marks that
            ' change as programmatic.
            m_IgnoreClicks = True
            Dim MainCollapsed As Boolean = False
            ' The saved collapse state is read only when a state object exists and its file result
            ' is not an error. Otherwise the window opens expanded.
            If m_State IsNot Nothing AndAlso Not IsFileErrorState(m_State.FileResult) Then
                MainCollapsed = RegSettings.GetBoolFromReg("MainCollapsed", False)
            End If
            'initialize the collapse state
            ExpandMain.IsExpanded = Not MainCollapsed
            If Not SetMainCollapsed(MainCollapsed) Then Result = False
            'return results
            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            m_IgnoreClicks = SaveState
        End Try
    End Function
    ''' <summary>
    ''' Restores size and position from the registry. Collapsed and expanded windows keep separate
    ''' position keys, and only the expanded window restores its size.
    ''' </summary>
    Private Function InitSizeFromRegistry(ByVal IsCollapsed As Boolean) As Boolean
        Try
            Dim Result As Boolean = True
            Dim DestLeft As Double
            Dim DestTop As Double
            Dim LeftKey As String
            Dim TopKey As String
            'initialize the size and position
            If IsCollapsed Then
                'we won't restore the size, just the top left
                Me.SizeToContent = SizeToContent.WidthAndHeight
                LeftKey = "MainCollapsedLeft"
                TopKey = "MainCollapsedTop"
            Else
                'restore the size
                Me.SizeToContent = SizeToContent.Manual
                ' Stored values are strings converted to Double. A non-numeric value throws, which
                ' skips positioning and the window-state change and returns False.
                Me.Width = CType(RegSettings.GetStringFromReg("MainWidth", NORMAL_WIDTH), Double)
                Me.Height = CType(RegSettings.GetStringFromReg("MainHeight", NORMAL_HEIGHT), Double)
                LeftKey = "MainLeft"
                TopKey = "MainTop"
            End If
            'now set the default destination for the window's position
            DestLeft = CType(RegSettings.GetStringFromReg(LeftKey, (SystemParameters.PrimaryScreenWidth - Me.Width) / 2), Double)
            ' Without saved values, the window is centred on the primary screen. For example, a
            ' screen width of 1920 and a window width of 800 give Left = 560.
            DestTop = CType(RegSettings.GetStringFromReg(TopKey, (SystemParameters.PrimaryScreenHeight - Me.Height) / 2), Double)
            'ensure dest is in the virtual screen as this test doesn't correctly handle multi-display systems
            If DestLeft < SystemParameters.VirtualScreenLeft Then
                ' A position left of the virtual screen is moved to its left edge.
                DestLeft = SystemParameters.VirtualScreenLeft
            Else
                Dim ScreenWidth As Double = SystemParameters.VirtualScreenLeft + SystemParameters.VirtualScreenWidth
                If DestLeft > ScreenWidth Then
                    ' The right edge is checked only against the stored left position itself. With
                    ' a virtual screen from 0 to 3840 and an 800-wide window, Left 4000 becomes
                    ' 3040, while Left 3500 is kept.
                    DestLeft = ScreenWidth - Me.Width
                End If
            End If
            ' The same clamping is applied vertically using the virtual screen's top and height.
            If DestTop < SystemParameters.VirtualScreenTop Then
                DestTop = SystemParameters.VirtualScreenTop
            Else
                Dim ScreenHeight As Double = SystemParameters.VirtualScreenTop + SystemParameters.VirtualScreenHeight
                If DestTop > ScreenHeight Then
                    DestTop = ScreenHeight - Me.Height
                End If
            End If
            'set the window's new position
            Me.Left = DestLeft
            ' The position is set before SetWindowState, so the window keeps these coordinates
            ' whichever state it ends up in.
            Me.Top = DestTop
            'set the window's state to normal(full) or minimized(collapsed)
            If Not SetWindowState(IsCollapsed) Then Result = False
            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function
    'sets the button's isenabled state to use the alarm's enabled property
    Private Function InitializeAlarmBindings() As Boolean
        Try
            ' With no alarm object, no binding is made and the method still returns True.
            If m_Alarm IsNot Nothing Then
                Dim Binding As New Binding
                Binding.Source = m_Alarm
                Binding.Path = New PropertyPath("Enabled")
                ' OneWay means the button follows the alarm's Enabled value but never writes back
                ' to it.
                Binding.Mode = BindingMode.OneWay
                cmdSilenceAlarm.SetBinding(Button.IsEnabledProperty, Binding)
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function
    'used to initialize the local system's listviews and popups
    Private Function InitializeDataSource() As Boolean
        ' Builds the main list's view over m_State.TestItems, applies the saved filter, view
        ' style, grouping and initial selection, and then updates the control states.
        Dim ViewStyle As ViewStyles
        Dim GroupType As GroupTypes
        Dim CIDR As Integer
        Dim Item As MenuItem = Nothing
        Try
            'defaults to saved settings or init settings
            ViewStyle = GetActiveViewFromRegistry()
            ' Registry values are read first, so the view is built once in its final form.
            GroupType = GetGroupTypeFromRegistry()
            CIDR = GetGroupNetworkFromRegistry()
            'setup the default view
            If m_GroupNetworkMenus IsNot Nothing AndAlso _
                    m_GroupNetworkMenus.TryGetValue(CIDR, Item) AndAlso Item IsNot Nothing Then
                ' The network-grouping menu item whose key matches the saved prefix length is
                ' checked. A length with no menu item leaves every item unchecked.
                Item.IsChecked = True
            End If
            'create a view for binding to the collection
            m_DataView = CType(CollectionViewSource.GetDefaultView(m_State.TestItems), ListCollectionView)
            'filter the hidden items
            InitializeFilter(False, True, False)
            'sets the nature of how the data is displayed
            SetActiveView(ViewStyle, False)
            ' The filter and grouping are set on the view before it becomes ItemsSource, so the
            ' list first renders already filtered and grouped.
            SetGroupType(GroupType, False, CIDR)
            lstMain.ItemsSource = m_DataView
            'the ItemID property of the initial item
            'can be passed into the constructor of the main view to be used as the initially selected item.
            If Not String.IsNullOrWhiteSpace(InitialItemID) Then
                lstMain.SelectedValuePath = "ItemID"
                ' Selection is matched by each item's ItemID property against the requested ID.
                lstMain.SelectedValue = InitialItemID
                'clear the initial item ID so that it's not tried again
                InitialItemID = ""
                ' An ID that matches no item leaves the selection empty, and there is nothing to
                ' scroll to.
                If lstMain.SelectedItem IsNot Nothing Then
                    'scroll the selected item into view
                    lstMain.ScrollIntoView(lstMain.SelectedItem)
                End If
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            ' Runs in Finally, so the control states are updated even when setup failed partway.
            SetMainControlStates()
        End Try
    End Function
    ''' <summary>
    ''' Configures the shared size converter resource for the current grouping. It returns False if
    ''' the resource is missing or is not a SizeGroupConverter.
    ''' </summary>
    Private Function InitializeSharedSizeConverter(ByVal sender As Object, ByVal GroupType As GroupTypes) As Boolean
        Try
            ' sender is an Object, so FindResource is resolved late, at run time.
            Dim SizeConverter = CType(sender.FindResource("SharedSizeConverter"), Client.DataDisplay.SizeGroupConverter)
            'sets the dev types for the shared size converters
            Select Case GroupType
                ' Ungrouped and network-grouped views size by neither test method nor device type.
                Case GroupTypes.None, GroupTypes.Network
                    SizeConverter.UseTestMethod = False
                    SizeConverter.DevTypes = Nothing
                Case GroupTypes.TestMethod
                    SizeConverter.UseTestMethod = True
                    'devtypes arent used here but clear anyway
                    SizeConverter.DevTypes = Nothing
                ' Device-type grouping and any other group type get the live m_DevTypes reference,
                ' not a copy.
                Case Else
                    'dev groups
                    SizeConverter.UseTestMethod = False
                    SizeConverter.DevTypes = m_DevTypes
            End Select
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function
    'sets the dev types for the dev type converters
    Private Function InitializeDevTypeConverter(ByVal sender As Object) As Boolean
        Try
            ' Gives the converter the same dictionary instance that HandleDeviceTypesChanged
            ' updates in place.
            CType(sender.FindResource("DevTypeConverter"), Client.DataDisplay.DeviceTypeConverter).DevTypes = m_DevTypes
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function
    'used to initialize the list of filtered test results
    Private Function InitializeFilter(ByVal ClearAll As Boolean, ByVal SetButtonStates As Boolean, _
                                      ByVal PerformRefresh As Boolean) As Boolean
        ' Rebuilds the view's filter from m_Filter, can optionally clear every hidden state and
        ' its saved setting, syncs the toggle buttons, and can refresh the view.
        Dim SaveState As Boolean
        Dim AccessKey As String
        Dim Result As Boolean = True
        Try
            'save the view status
            SaveState = m_IgnoreClicks
            ' Changing the toggle buttons' IsChecked below raises their events, and this flag
            ' marks those changes as programmatic.
            m_IgnoreClicks = True
            'clear the filter
            If ClearAll Then
                'clear the internal and saved list
                If Not m_Filter.ClearAll() Then
                    ' If the in-memory filter cannot be cleared, the saved settings are left
                    ' unchanged.
                    Result = False
                Else
                    ' Every TestStates value is written back as not hidden, so the next start
                    ' shows all states.
                    Dim Items As Integer() = DirectCast(System.Enum.GetValues(GetType(Enums.TestStates)), Integer())
                    If Items.Length > 0 Then
                        For I As Integer = 0 To Items.Length - 1
                            AccessKey = RegSettings.GetTestStateKey(CType(Items(I), Enums.TestStates))
                            If Not String.IsNullOrWhiteSpace(AccessKey) Then
                                If Not RegSettings.SaveBoolToReg(AccessKey, False) Then Result = False
                            End If
                        Next
                    End If
                End If
            End If
            'get an ADDITIONAL thread lock to handle updates to the local ui
            SyncLock m_ViewLock
                ' Before InitializeDataSource has created the view, only the button and registry
                ' parts of this method have any effect.
                If m_DataView IsNot Nothing Then
                    ' With nothing hidden, the filter and live filtering are removed, so items are
                    ' not tested one by one.
                    If Not m_Filter.AnyHiddenStates() Then
                        m_DataView.IsLiveFiltering = False
                        m_DataView.Filter = Nothing
                    ElseIf m_DataView.Filter Is Nothing Then
                        'init to use live filtering
                        m_DataView.IsLiveFiltering = True
                        'add the list of filtered properties if not specified already
                        If m_DataView.LiveFilteringProperties.Count = 0 Then
                            ' Live filtering re-tests an item when its Status property changes, so
                            ' items move in or out of view as results change.
                            m_DataView.LiveFilteringProperties.Add("Status")
                        End If
                        'set the filter predicate
                        m_DataView.Filter = New Predicate(Of Object)(AddressOf m_Filter.IsVisible)
                    End If
                End If
            End SyncLock
            'now ensure that the buttons display the proper lock and toggle state
            If SetButtonStates Then
                'update the UI to reflect hidden states
                cmdFilterNormal.LockToggle = m_Filter.StateIsRequired(Enums.TestStates.Normal)
                ' LockToggle follows StateIsRequired, and IsChecked means the state is hidden.
                cmdFilterWarning.LockToggle = m_Filter.StateIsRequired(Enums.TestStates.Warning)
                cmdFilterFailure.LockToggle = m_Filter.StateIsRequired(Enums.TestStates.Failure)
                cmdFilterAlarm.LockToggle = m_Filter.StateIsRequired(Enums.TestStates.InAlarm)
                cmdFilterUnknown.LockToggle = m_Filter.StateIsRequired(Enums.TestStates.Unknown)
                cmdFilterDisabled.LockToggle = m_Filter.StateIsRequired(Enums.TestStates.Disabled)
                cmdFilterNormal.IsChecked = m_Filter.StateIsHidden(Enums.TestStates.Normal)
                cmdFilterWarning.IsChecked = m_Filter.StateIsHidden(Enums.TestStates.Warning)
                cmdFilterFailure.IsChecked = m_Filter.StateIsHidden(Enums.TestStates.Failure)
                cmdFilterAlarm.IsChecked = m_Filter.StateIsHidden(Enums.TestStates.InAlarm)
                cmdFilterUnknown.IsChecked = m_Filter.StateIsHidden(Enums.TestStates.Unknown)
                cmdFilterDisabled.IsChecked = m_Filter.StateIsHidden(Enums.TestStates.Disabled)
            End If
        Catch ex As Exception
            ' Any exception makes the method return False, and the Finally block still runs.
            Result = False
            Trace.WriteLine(ex.ToString)
        Finally
            'done adding the items to display
            If PerformRefresh Then RefreshView()
            ' An installed predicate is not replaced on later calls and reads m_Filter only when
            ' evaluated, so a changed filter takes effect only through the refresh above.
            ' ChangeFilter therefore asks for one.
            m_IgnoreClicks = SaveState
        End Try
        ' Returns False if clearing the filter or saving a setting failed, or if an exception was
        ' caught.
        Return Result
    End Function

#End Region

End Class
