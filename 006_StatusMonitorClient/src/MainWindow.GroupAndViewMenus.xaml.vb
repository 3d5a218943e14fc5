' Builds the main window's group and view menus, applies the chosen grouping and view style to the
' item list, shows network adapter status on a border, and opens detail dialogs for the selected
' item. SetupGroupByNetworkMenus fills the network submenu and the m_GroupNetworkMenus dictionary
' keyed by CIDR. SetGroupType later reads that dictionary to turn a CIDR back into a mask, so the
' menus must be set up before network grouping is requested. SetGroupType and SetActiveView both
' hold m_ViewLock, rewrite lstMain styles and menu check marks, and save the choice through
' RegSettings when IsChange is True. SetGroupType can call SetActiveView while holding the lock,
' which works because SyncLock is reentrant on the same thread. Failures are written to Trace and
' returned as False instead of being thrown.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports MonitorContracts
Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.Support

Partial Friend Class MainWindow
    Inherits Window

#Region "Group menu support"

    ''' <summary>
    ''' Rebuilds the network submenu from scratch on each call and returns False if any step throws.
    ''' A second mask with the same CIDR makes Dictionary.Add throw, which ends the loop and leaves
    ''' only the items added before it in the menu.
    ''' </summary>
    Private Function SetupGroupByNetworkMenus() As Boolean

        Try

            ' EndInit sits in the Finally block, so BeginInit is balanced even when building the
            ' items fails.
            mnuGroupNetwork.BeginInit()

            'Setup view group menu by network

            mnuGroupNetwork.Items.Clear()
            mnuGroupNetwork.IsChecked = False

            ' A fresh dictionary replaces the old one, so CIDR keys from a previous build cannot
            ' point at menu items that Clear has already removed.
            m_GroupNetworkMenus = New Dictionary(Of Integer, MenuItem)

            Dim item As MenuItem

            Dim Networks As List(Of NetMaskDef) = IPSupport.GetAllNetMasks()
            For Each net As NetMaskDef In Networks

                item = New MenuItem()
                ' The name comes from the prefix length, so a CIDR of 24 gives "mnuGroupSubnet24".
                item.Name = String.Format("mnuGroupSubnet{0}", net.CIDR)
                item.Header = net.ToString()
                ' SetGroupType reads this Tag back and only accepts it if it is a NetMaskDef.
                item.Tag = net

                AddHandler item.Click, AddressOf HandleGroupSubnetClick

                mnuGroupNetwork.Items.Add(item)
                ' This key is what SetGroupType's NetworkCIDR argument is looked up against.
                m_GroupNetworkMenus.Add(net.CIDR, item)

            Next

            Return True

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())
            Return False

        Finally

            mnuGroupNetwork.EndInit()
            ' This runs in Finally, so an empty submenu is hidden even after a failure part way
            ' through the build.
            mnuGroupNetwork.Visibility = If(mnuGroupNetwork.Items.Count > 0,
                                            Windows.Visibility.Visible,
                                            Windows.Visibility.Collapsed)

        End Try

    End Function

    ''' <summary>
    ''' Passes CIDR 0. For GroupTypes.Network this finds an item only if a mask with CIDR 0 was
    ''' added; otherwise grouping falls back to None.
    ''' </summary>
    Private Function SetGroupType(GroupType As GroupTypes, IsChange As Boolean) As Boolean
        Return SetGroupType(GroupType, IsChange, 0)
    End Function

    ''' <summary>
    ''' Returns False when there is no data view or an exception is caught. It also returns False
    ''' when the per-type template setup fails, but in that case the grouping and sort have still
    ''' been applied.
    ''' </summary>
    Private Function SetGroupType(GroupType As GroupTypes, IsChange As Boolean, NetworkCIDR As Integer) As Boolean

        Dim NeedCollapse As Boolean
        Dim IsGrouped As Boolean
        Dim NeedStyle As Boolean
        Dim myGroupStyle As GroupStyle
        Dim Result As Boolean = True

        Try

            SyncLock m_ViewLock

                'Verify params

                If m_DataView Is Nothing Then Return False

                ' Read before any list style is replaced, so the same view can be restored after
                ' BaseItemListStyle is assigned further down.
                Dim CurrentView As ViewStyles = GetActiveViewFromWindow()

                'Verify / Load group network mask param if req'd

                Dim CurrentNet As NetMaskDef = Nothing
                Dim CurrentMenu As MenuItem = Nothing

                If GroupType = GroupTypes.Network Then

                    ' The AndAlso chain stops at the first failed test, so Tag is only cast after
                    ' it is known to be a NetMaskDef.
                    If m_GroupNetworkMenus.TryGetValue(NetworkCIDR, CurrentMenu) AndAlso
                            CurrentMenu IsNot Nothing AndAlso
                            CurrentMenu.Tag IsNot Nothing AndAlso
                            TypeOf (CurrentMenu.Tag) Is NetMaskDef Then

                        CurrentNet = CType(CurrentMenu.Tag, NetMaskDef)

                    End If

                    'If current mask (filter) isn't present downgrade to No grouping

                    If CurrentMenu Is Nothing Or CurrentNet Is Nothing Then

                        ' For example, a request for CIDR 20 with no /20 menu item becomes None.
                        ' The rest of the method then treats it as plain None, so the CIDR check
                        ' before saving also fails and nothing about the network is stored.
                        GroupType = GroupTypes.None

                    End If

                End If

                ' A GroupStyle is added only when none exists, so repeated calls do not stack
                ' styles. NeedStyle records that this call is the first to add one.
                If GroupType = GroupTypes.None Then

                    lstMain.GroupStyle.Clear()

                Else

                    If lstMain.GroupStyle.Count = 0 Then

                        NeedStyle = True
                        myGroupStyle = New GroupStyle

                        ' If this resource is missing, FindResource throws and the outer handler
                        ' returns False.
                        myGroupStyle.ContainerStyle = CType(FindResource("GroupItemStyle"), Style)

                        lstMain.GroupStyle.Add(myGroupStyle)

                    End If

                End If

                'Use deferred refresh to assign all sort/group props simultaneously

                Using m_DataView.DeferRefresh()

                    ' All three collections are cleared before the new ones are added. Otherwise
                    ' descriptions from the previous group type would remain and nest the groups.
                    m_DataView.SortDescriptions.Clear()
                    m_DataView.GroupDescriptions.Clear()
                    m_DataView.LiveGroupingProperties.Clear()

                    ' The sorter starts with every key off, and each case below turns on just the
                    ' one it needs.
                    Dim mySorter As New TestClientSorter()
                    mySorter.DevTypes = Nothing
                    mySorter.UseSubnet = False
                    mySorter.UseTestMethod = False

                    Select Case GroupType

                        Case GroupTypes.None

                            ' NeedCollapse is True only when the group type actually changes.
                            ' Re-applying the type that is already checked leaves the expander
                            ' states as they were.
                            NeedCollapse = Not mnuGroupNone.IsChecked
                            mnuGroupNone.IsChecked = True
                            mnuGroupDevType.IsChecked = False
                            mnuGroupTestMethod.IsChecked = False
                            mnuGroupNetwork.IsChecked = False
                            m_DataView.IsLiveGrouping = False

                            'Clear state net mask(filter) memory

                            m_State.ClearGroupNetMask()

                        Case GroupTypes.TestMethod

                            NeedCollapse = Not mnuGroupTestMethod.IsChecked
                            mnuGroupNone.IsChecked = False
                            mnuGroupDevType.IsChecked = False
                            mnuGroupTestMethod.IsChecked = True
                            mnuGroupNetwork.IsChecked = False

                            mySorter.UseTestMethod = True

                            'Code to convert from testbase.testmethod to meaningful test group names

                            Dim MethodToGroupConverter As New TestMethodConverter
                            m_DataView.GroupDescriptions.Add(New PropertyGroupDescription("TestMethod", MethodToGroupConverter))
                            m_DataView.IsLiveGrouping = True
                            m_DataView.LiveGroupingProperties.Add("TestMethod")

                            'Clear state net mask(filter) memory

                            m_State.ClearGroupNetMask()

                        Case GroupTypes.Network

                            ' Switching from one mask to another also collapses: the parent menu
                            ' is already checked, but the newly chosen subnet item is not.
                            If Not mnuGroupNetwork.IsChecked Or Not CurrentMenu.IsChecked Then
                                NeedCollapse = True
                            End If
                            mnuGroupNone.IsChecked = False
                            mnuGroupDevType.IsChecked = False
                            mnuGroupTestMethod.IsChecked = False
                            mnuGroupNetwork.IsChecked = True

                            Dim netMenu As MenuItem
                            For Each netMenu In mnuGroupNetwork.Items
                                ' Makes the subnet items act as a radio group, so only the item
                                ' for the resolved CIDR stays checked.
                                netMenu.IsChecked = (netMenu Is CurrentMenu)
                            Next

                            mySorter.UseSubnet = True

                            'Code to convert from test client ip to meaningful network/direction names

                            Dim MethodToGroupConverter As New NetworkGroupConverter
                            ' Unlike the other cases, this one stores the chosen mask in the state
                            ' manager. Every other case clears it.
                            m_DataView.GroupDescriptions.Add(New PropertyGroupDescription("Subnet", MethodToGroupConverter))
                            m_DataView.IsLiveGrouping = True
                            m_DataView.LiveGroupingProperties.Add("Subnet")

                            'Save current state net mask(filter) memory

                            m_State.SetGroupNetMask(CurrentNet.NetMask)

                        ' Catches DevType and any value not listed above. GroupType is overwritten
                        ' so the value saved to the registry and passed to the template setup is
                        ' DevType.
                        Case Else
                            'Default to GroupByDevType

                            GroupType = GroupTypes.DevType

                            NeedCollapse = Not mnuGroupDevType.IsChecked
                            mnuGroupNone.IsChecked = False
                            mnuGroupDevType.IsChecked = True
                            mnuGroupTestMethod.IsChecked = False
                            mnuGroupNetwork.IsChecked = False

                            ' The same m_DevTypes list feeds both the sorter and the group-name
                            ' converter.
                            mySorter.DevTypes = m_DevTypes

                            'Code to convert from testbase.devicetypeID to meaningful device names

                            Dim DevToGroupConverter As New DeviceTypeConverter
                            DevToGroupConverter.DevTypes = m_DevTypes
                            m_DataView.GroupDescriptions.Add(New PropertyGroupDescription("DevType", DevToGroupConverter))
                            m_DataView.IsLiveGrouping = True
                            m_DataView.LiveGroupingProperties.Add("DevType")

                            'Clear state net mask(filter) memory

                            m_State.ClearGroupNetMask()

                    End Select

                    If NeedCollapse Then

                        'Clear any collapsed item references that may exist in state manager
                        'Need to collapse any Expanders so that SharedSizeGroup columns operate as proper table
                        'Collapsed data item's expanders are already collapsed

                        ClearCollapsedGroups()

                    End If

                    'Setup tc sort

                    m_DataView.CustomSort = mySorter

                    'Setup new data template for this particular grouptype
                    'New templates create locally assigned shared size group columns in their grid/list panels

                    If Not InitializeSharedSizeConverter(Me, GroupType) Then

                        'Problem setting up datatemplate
                        'Not sure if this is a fatal situation ... continue
                        Result = False

                    End If

                End Using

                ' When IsChange is False the grouping is applied but nothing is written to the
                ' registry.
                If IsChange Then

                    IsGrouped = GroupType <> GroupTypes.None

                    RegSettings.SaveStringToReg("ActiveGroupType", CInt(GroupType).ToString)
                    RegSettings.SaveBoolToReg("ViewDeviceGroups", IsGrouped)

                    ' The CIDR is saved only for network grouping with a positive prefix, so any
                    ' earlier ViewNetworkCIDR value stays unchanged otherwise.
                    If GroupType = GroupTypes.Network And NetworkCIDR > 0 Then
                        RegSettings.SaveStringToReg("ViewNetworkCIDR", NetworkCIDR.ToString())
                    End If

                    ' BaseItemListStyle replaces whatever view style the list had. The Finally
                    ' block therefore re-applies the view captured earlier even if the lookup
                    ' fails, passing False so the view is not saved again.
                    If NeedStyle Then
                        Try
                            lstMain.Style = CType(FindResource("BaseItemListStyle"), Style)
                        Catch ex As Exception
                            Trace.WriteLine(ex.ToString())
                        Finally
                            SetActiveView(CurrentView, False)
                        End Try
                    End If
                End If

            End SyncLock

            ' At this point False means only that the template setup failed.
            Return Result

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())
            Return False

        End Try

    End Function

#End Region

#Region "View menu support"

    ''' <summary>
    ''' Sets the list style and menu check marks for the requested view. An unrecognised value
    ''' becomes SmallIcons, and that rewritten value is what gets saved. ViewLargeIcons is saved as
    ''' True only for LargeIcons, so Switchboard also saves False.
    ''' </summary>
    Private Function SetActiveView(ViewStyle As ViewStyles, IsChange As Boolean) As Boolean

        Dim IsLargeView As Boolean

        Try

            SyncLock m_ViewLock

                Select Case ViewStyle

                    Case ViewStyles.LargeIcons

                        IsLargeView = True

                        ' FindResource runs before the check marks are set, so a missing style
                        ' returns False with the menus left as they were.
                        lstMain.Style = CType(FindResource("LargeItemListStyle"), Style)
                        mnuViewLarge.IsChecked = True
                        mnuViewSmall.IsChecked = False
                        mnuViewSwitchboard.IsChecked = False

                    Case ViewStyles.Switchboard

                        lstMain.Style = CType(FindResource("SwitchItemListStyle"), Style)
                        mnuViewLarge.IsChecked = False
                        mnuViewSmall.IsChecked = False
                        mnuViewSwitchboard.IsChecked = True

                    Case Else
                        'Default to small/normal view

                        ViewStyle = ViewStyles.SmallIcons

                        lstMain.Style = CType(FindResource("SmallItemListStyle"), Style)
                        mnuViewLarge.IsChecked = False
                        mnuViewSmall.IsChecked = True
                        mnuViewSwitchboard.IsChecked = False

                End Select

                If IsChange Then
                    RegSettings.SaveStringToReg("ActiveViewStyle", CInt(ViewStyle).ToString())
                    RegSettings.SaveBoolToReg("ViewLargeIcons", IsLargeView)

                End If

            End SyncLock

            Return True

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())
            Return False

        End Try

    End Function

#End Region

#Region "Netinfo"

    ''' <summary>
    ''' Colours BorderAdapter by adapter state and builds its tooltip. No info gives LemonChiffon,
    ''' Up gives Transparent, and any other status gives Crimson.
    ''' </summary>
    Private Sub SetupNetInfo()

        Dim sb As New StringBuilder(200)

        Try

            Dim info As NetInterface = m_State.NetInfo

            If info Is Nothing Then

                'Set background color for network status unknown

                BorderAdapter.Background = Brushes.LemonChiffon

                'Setup text for no network info

                BorderAdapter.ToolTip = "Network Status Unknown"

            Else

                ' Only OperationalStatus.Up counts as healthy; every other status value falls
                ' through to the alarm colour.
                Select Case info.Status

                    Case Net.NetworkInformation.OperationalStatus.Up
                        'Network is up, hide border
                        BorderAdapter.Background = Brushes.Transparent

                    Case Else
                        'Network is down in some way, display with alarming background color
                        BorderAdapter.Background = Brushes.Crimson

                End Select

                'Setup text for current network info

                If info.IPAddr = Net.IPAddress.Any.ToString Then
                    'WL will be using external LB
                    sb.Append("Network : Any")

                Else

                    ' With a description, the tooltip has three lines: the description, "IP
                    ' Address : …" and "Status : …". When the address equals IPAddress.Any, it has
                    ' two lines: "Network : Any" and the status.
                    If Not String.IsNullOrWhiteSpace(info.Description) Then
                        sb.Append(info.Description)
                        sb.Append(vbNewLine)
                    End If

                    sb.Append("IP Address : ")
                    sb.Append(info.IPAddr)

                End If

                sb.Append(vbNewLine)

                sb.Append("Status : ")
                sb.Append(info.StatusDesc)

                BorderAdapter.ToolTip = sb.ToString

            End If

        Catch ex As Exception

            ' On failure the border keeps whatever colour or tooltip was set before the exception.
            Trace.WriteLine(ex.ToString())

        End Try

    End Sub

#End Region

#Region "List Details"

    ''' <summary>
    ''' Opens a modal, window-owned details dialog for the selected entry. The fire-panel dialog is
    ''' tried first, then the Ext Super dialog, and other test methods open nothing. A selection
    ''' that is not a TestClient makes the CType throw, which is traced.
    ''' </summary>
    Private Sub ShowSelectedItemDetails()

        Try

            If lstMain.SelectedItem Is Nothing Then Return

            ' Only the ItemID is taken from the list entry; the state manager copy fetched below
            ' is what drives the dialog.
            Dim SelItem As DataItems.TestClient = CType(lstMain.SelectedItem, DataItems.TestClient)
            Dim ItemID As String = SelItem.ItemID

            If String.IsNullOrWhiteSpace(ItemID) Then Return

            'Refetch item to insure not stale

            Dim infItem As DataItems.TestClient = m_State.GetItem(ItemID)

            If infItem Is Nothing Then Return

            ' The fire-panel dialog receives just the ItemID and state manager, while the Ext
            ' Super dialog also gets the item itself and m_Proxy.
            If TestBase.MethodAllowsFirePanelParams(infItem.TestMethod) Then
                'Fire panel param custom xaml / ui
                Dim MyDialog As New FirePanelDetailsWindow() With {.ItemID = infItem.ItemID, .StateManager = m_State, .Owner = Me}
                MyDialog.ShowDialog()

            ElseIf TestBase.MethodAllowsExtSuperParams(infItem.TestMethod) Then
                'Ext Super custom xaml / ui
                Dim MyDialog As New ExtSuperDetailsWindow() With {.SelectedItem = infItem, .Proxy = m_Proxy, .StateManager = m_State, .Owner = Me}
                MyDialog.ShowDialog()

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the visual tree depth-first from Parent and sets IsExpanded on each Expander it finds.
    ''' The walk does not go below a found Expander, so expanders nested inside another one are left
    ''' unchanged. Exceptions are swallowed without tracing.
    ''' </summary>
    Private Sub ToggleAllExpanders(Parent As DependencyObject, IsExpanded As Boolean)

        Try

            If Parent Is Nothing Then Return

            'Walk wpf control tree
            Dim count As Integer = VisualTreeHelper.GetChildrenCount(Parent)

            If count > 0 Then

                Dim ctrlChild As DependencyObject
                Dim ctrlExpanderClass As Type = GetType(Controls.Expander)

                For i As Integer = 0 To count - 1

                    ctrlChild = VisualTreeHelper.GetChild(Parent, i)

                    If ctrlChild Is Nothing Then Continue For

                    ' The exact type comparison means controls derived from Expander are not
                    ' matched and are walked into like any other branch.
                    If ctrlChild.GetType Is ctrlExpanderClass Then

                        'Found an expander control, set to desired state
                        CType(ctrlChild, Controls.Expander).IsExpanded = IsExpanded

                    Else
                        'Still branch, walk down next level

                        ToggleAllExpanders(ctrlChild, IsExpanded)

                    End If

                Next

            End If

        Catch ex As Exception
        End Try

    End Sub

#End Region

End Class
