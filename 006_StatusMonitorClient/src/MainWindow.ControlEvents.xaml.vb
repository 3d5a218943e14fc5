' These are the main window's event handlers: filter toggle buttons, alarm silencing, clicks on
' list items and links, expanders, the list's context menu, grouping and view menus, and state
' property changes. m_IgnoreClicks and m_Active decide whether a handler acts at all.
' m_GroupTracker keeps the collapsed-group names that RefreshView uses to rebuild the grouped
' list. m_LastUri and m_LastNavigate together stop a link from opening twice in quick succession.
' Each handler writes any exception to Trace and does not rethrow it, so a failing click never
' reaches the application's unhandled-exception path.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports MonitorContracts
Imports MonitorGlobals
Imports MonitorSupport
Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.Support
Imports StatusMonitor.Contract
Imports StatusMonitor.DataItems
Imports System.Linq

Partial Friend Class MainWindow
    Inherits Window

#Region " Control Events, Methods, and Functions "

    ''' <summary>
    ''' Exits the application after a Yes/No confirmation. The prompt appears only while m_Active is
    ''' False; otherwise the click does nothing.
    ''' </summary>
    Private Sub cmdExitRemote_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdExitRemote.Click
        Try
            If (Not m_Active) Then
                ' Any answer other than Yes leaves the session running. Shutdown ends the whole
                ' application, not only this window.
                If (MsgBox("Are you sure you want to exit the remote session?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Exit Remote Session") = MsgBoxResult.Yes) Then Application.Current.Shutdown()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    '*    '************************************************************************************************************************
    Private Sub cmdFilterAlarm_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFilterAlarm.Click
        ' The filter buttons share one pattern: act only when neither m_IgnoreClicks nor m_Active
        ' is set. VB's And evaluates both sides, which is harmless here because both are plain
        ' fields.
        If (m_IgnoreClicks = False And m_Active = False) Then

            Try
                ' A state the filter marks as required cannot be switched by its button.
                ' ChangeFilter is skipped, and the cursor is still reset in Finally.
                If (m_Filter.StateIsRequired(Enums.TestStates.Alarm) = False) Then
                    ' The wait cursor goes up just before the filter change. The Finally block
                    ' puts the arrow back even if ChangeFilter throws.
                    Me.Cursor = Cursors.Wait
                    ' IsChecked is a nullable Boolean. Value passes the button's current checked
                    ' state, so checked means the Alarm state is being turned on in the filter.
                    ChangeFilter(Enums.TestStates.Alarm, cmdFilterAlarm.IsChecked.Value)
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try

        End If

    End Sub
    '*    '************************************************************************************************************************
    Private Sub cmdFilterDisabled_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFilterDisabled.Click
        If (m_IgnoreClicks = False And m_Active = False) Then

            Try
                ' Same gate and required-state check as the Alarm button, applied to the Disabled
                ' state.
                If (m_Filter.StateIsRequired(Enums.TestStates.Disabled) = False) Then
                    Me.Cursor = Cursors.Wait
                    ChangeFilter(Enums.TestStates.Disabled, cmdFilterDisabled.IsChecked.Value)
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try

        End If

    End Sub
    '*    '************************************************************************************************************************
    Private Sub cmdFilterFailure_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFilterFailure.Click
        If (m_IgnoreClicks = False And m_Active = False) Then

            Try
                ' Same pattern as the Alarm button, for the Failure state.
                If (m_Filter.StateIsRequired(Enums.TestStates.Failure) = False) Then
                    Me.Cursor = Cursors.Wait
                    ChangeFilter(Enums.TestStates.Failure, cmdFilterFailure.IsChecked.Value)
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try

        End If

    End Sub
    '*    '************************************************************************************************************************
    Private Sub cmdFilterNormal_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFilterNormal.Click
        If (m_IgnoreClicks = False And m_Active = False) Then

            Try
                ' Same pattern as the Alarm button, for the Normal state.
                If (m_Filter.StateIsRequired(Enums.TestStates.Normal) = False) Then
                    Me.Cursor = Cursors.Wait
                    ChangeFilter(Enums.TestStates.Normal, cmdFilterNormal.IsChecked.Value)
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try

        End If

    End Sub
    '*    '************************************************************************************************************************
    Private Sub cmdFilterUnknown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFilterUnknown.Click
        If (m_IgnoreClicks = False And m_Active = False) Then

            Try
                ' Same pattern as the Alarm button, for the Unknown state.
                If (m_Filter.StateIsRequired(Enums.TestStates.Unknown) = False) Then
                    Me.Cursor = Cursors.Wait
                    ChangeFilter(Enums.TestStates.Unknown, cmdFilterUnknown.IsChecked.Value)
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try

        End If

    End Sub
    '*    '************************************************************************************************************************
    Private Sub cmdFilterWarning_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFilterWarning.Click
        If (m_IgnoreClicks = False And m_Active = False) Then

            Try
                ' Same pattern as the Alarm button, for the Warning state.
                If (m_Filter.StateIsRequired(Enums.TestStates.Warning) = False) Then
                    Me.Cursor = Cursors.Wait
                    ChangeFilter(Enums.TestStates.Warning, cmdFilterWarning.IsChecked.Value)
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try

        End If

    End Sub
    '*    '************************************************************************************************************************
    Private Sub cmdSilenceAlarm_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSilenceAlarm.Click

        Try
            ' Silencing is a no-op when no alarm object exists, so the button can be pressed at
            ' any time.
            If (m_Alarm IsNot Nothing) Then m_Alarm.StopAlarm()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub DetailsImage_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Try
            ' ContainerFromElement walks up from the clicked element to the ListBoxItem that holds
            ' it in lstMain. It returns Nothing when the click landed outside any item container.
            Dim Item As ListBoxItem = ItemsControl.ContainerFromElement(lstMain, CType(e.OriginalSource, DependencyObject))
            If (Item IsNot Nothing) Then
                ' The item is selected first so that ShowSelectedItemDetails works on the item
                ' that was clicked, not on whatever was selected before.
                Item.IsSelected = True
                ShowSelectedItemDetails()
            End If
            ' The event is marked handled even when no item was found, so the mouse-up does not
            ' bubble on to parent controls.
            e.Handled = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub DisplayIP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            ' Clicking the address link selects its list item, so the link's row becomes the
            ' current selection just like a normal click.
            Dim Item As ListBoxItem = ItemsControl.ContainerFromElement(lstMain, CType(e.OriginalSource, DependencyObject))
            If (Item IsNot Nothing) Then Item.IsSelected = True
            e.Handled = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub DisplayIP_RequestNavigate(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)

        ' Opens a link only if it differs from the last one opened, or if at least two whole
        ' seconds have passed since the previous navigate request.
        Dim Diff As Long
        Dim Start As DateTime
        Dim DoIt As Boolean
        Try
            DoIt = False
            ' The previous request time is read before being overwritten. m_LastNavigate is
            ' updated on every call, even one that ends up suppressed.
            Start = m_LastNavigate
            m_LastNavigate = Date.Now
            ' With no Uri, DoIt stays False and nothing is launched or marked handled.
            If (e.Uri IsNot Nothing AndAlso e.Uri.AbsoluteUri IsNot Nothing) Then
                ' Example: the same link clicked at 0 s, 1 s and 2 s. The first call opens it. The
                ' second sees a 1-second gap and is ignored. The third measures from 1 s, also
                ' sees 1 second, and is ignored too.
                If (StrComp(m_LastUri, e.Uri.AbsoluteUri) <> 0) Then
                    ' not the same, do it
                    DoIt = True
                Else
                    ' If the same, we do it if > 2 seconds have gone by
                    Try
                        ' Math.Abs turns a backwards clock change into a positive gap rather than
                        ' a negative one that would block the link.
                        Diff = Math.Abs(DateDiff(DateInterval.Second, Start, Date.Now))
                    Catch ex As Exception
                        ' If the difference cannot be computed, the fallback of 2 counts as enough
                        ' time passed, so the link still opens.
                        Diff = 2
                    End Try
                    If (Diff >= 2) Then DoIt = True
                End If
            End If
            If (DoIt) Then
                ' m_LastUri changes only when a launch happens, so suppressed repeats keep
                ' comparing against the last link actually opened.
                m_LastUri = e.Uri.AbsoluteUri
                ' The address is handed straight to Process.Start. Any failure to launch is caught
                ' below and only traced.
                Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
                e.Handled = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub ExpandMain_Collapsed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ExpandMain.Collapsed

        Try
            ' While m_IgnoreClicks is set, the expander's visual change is neither saved nor
            ' applied to the layout.
            If (Not m_IgnoreClicks) Then
                ' The size is saved while the window still has its pre-toggle layout, and only
                ' then does SetMainCollapsed apply the new state. The Expanded handler uses the
                ' same order.
                SaveSizeToRegistry()
                SetMainCollapsed(True)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub ExpandMain_Expanded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ExpandMain.Expanded

        Try
            If (Not m_IgnoreClicks) Then
                SaveSizeToRegistry()
                SetMainCollapsed(False)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub Group_Collapsed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            ' Changing a group's expansion always clears the list selection, so no hidden item
            ' stays selected inside a collapsed group.
            lstMain.SelectedItem = Nothing
            If (m_GroupTracker IsNot Nothing) Then
                Dim GroupName As String
                ' The group's name comes from the Expander's Tag. If the sender is not an
                ' Expander, the cast throws and the Catch logs it.
                GroupName = CStr(CType(sender, Expander).Tag)
                ' Collapsing adds the name to m_GroupTracker and expanding removes it, so the
                ' tracker ends up holding the names of the collapsed groups.
                m_GroupTracker.AddGroup(GroupName)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub Group_Expanded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            lstMain.SelectedItem = Nothing
            If (m_GroupTracker IsNot Nothing) Then
                Dim GroupName As String
                GroupName = CStr(CType(sender, Expander).Tag)
                m_GroupTracker.RemoveGroup(GroupName)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub lstMain_ContextMenuOpening(ByVal sender As System.Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles lstMain.ContextMenuOpening
        Try
            ' Setup view options
            If (mnuGroupNone.IsChecked Or lstMain.Items.Count = 0) Then
                mnuCollapseAll.Visibility = Windows.Visibility.Collapsed
                mnuExpandAll.Visibility = Windows.Visibility.Collapsed
            Else
                mnuCollapseAll.Visibility = Windows.Visibility.Visible
                mnuExpandAll.Visibility = Windows.Visibility.Visible
            End If
            ' Setup context stuff
            If (lstMain.SelectedItem Is Nothing) Then
                ' With nothing selected, every item-specific command and its separator is hidden,
                ' leaving only the view options.
                mnuTestItemNow.Visibility = Windows.Visibility.Collapsed
                mnuEditItem.Visibility = Windows.Visibility.Collapsed
                mnuDeleteItem.Visibility = Windows.Visibility.Collapsed
                mnuDisableToggle.Visibility = Windows.Visibility.Collapsed
                mnuContextSeparator.Visibility = Windows.Visibility.Collapsed
                mnuViewDetails.Visibility = Windows.Visibility.Collapsed
            Else
                mnuTestItemNow.Visibility = Windows.Visibility.Visible
                mnuEditItem.Visibility = Windows.Visibility.Visible
                mnuDeleteItem.Visibility = Windows.Visibility.Visible
                mnuDisableToggle.Visibility = Windows.Visibility.Visible
                mnuContextSeparator.Visibility = Windows.Visibility.Visible
                ' View Details starts hidden and is shown further down only when the item's test
                ' method supports details.
                mnuViewDetails.Visibility = Windows.Visibility.Collapsed
                ' The menu entries follow the toolbar buttons' enabled state. The enable/disable
                ' entry is tied to cmdEdit because it edits the item.
                mnuEditItem.IsEnabled = cmdEdit.IsEnabled
                mnuDeleteItem.IsEnabled = cmdDelete.IsEnabled
                mnuDisableToggle.IsEnabled = cmdEdit.IsEnabled
                Dim ItemID As String
                Dim TestItem As TestClient

                ' The selected list entry is cast to TestClient for its ItemID. The current item
                ' is then looked up in m_State by that ID, and the menu is built from that
                ' looked-up item.
                ItemID = CType(lstMain.SelectedItem, DataItems.TestClient).ItemID
                TestItem = m_State.GetItem(ItemID)
                ' When m_State no longer has the item, the disable toggle is hidden and View
                ' Details stays hidden. Test, edit and delete remain visible.
                If (TestItem Is Nothing) Then
                    mnuDisableToggle.Visibility = Windows.Visibility.Collapsed
                Else
                    If (TestItem.Disabled = True) Then
                        ' Tag holds True for a disabled item and False otherwise, alongside the
                        ' matching header text.
                        mnuDisableToggle.Tag = True
                        mnuDisableToggle.Header = "Enable Selected Item"
                        ' A disabled item cannot be tested now, so that entry is hidden for it.
                        mnuTestItemNow.Visibility = Windows.Visibility.Collapsed
                    Else
                        mnuDisableToggle.Tag = False
                        mnuDisableToggle.Header = "Disable Selected Item..."
                    End If
                    ' Check if we can show details
                    If (TestBase.MethodAllowsDetails(TestItem.TestMethod)) Then mnuViewDetails.Visibility = Windows.Visibility.Visible
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub lstMain_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstMain.MouseDown

        Try
            ' Any MouseDown that reaches the list clears its selection, for example a press on
            ' empty space inside the list.
            lstMain.SelectedItem = Nothing
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub StatePropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        Try
            Dim Refresh As Boolean
            ' Every listed name falls into an empty Case, so Refresh stays at its default of
            ' False. Any other name sets Refresh. For example, "AlarmCount" triggers nothing,
            ' while "Paused" leads to SetupForPausedState.
            Select Case (e.PropertyName)
                Case "TestItems"
                Case "UnknownCount"
                Case "NormalCount"
                Case "WarningCount"
                Case "FailureCount"
                Case "DisabledCount"
                Case "AlarmCount"
                Case "NumFireTests"
                Case "ShowAlarmCount"
                Case Else
                    Refresh = True
            End Select
            ' Need to execute on proper thread
            If (Refresh = True) Then Application.Current.Dispatcher.BeginInvoke(New RefreshStatePropertyDelegate(AddressOf RefreshStateProperty), DispatcherPriority.Normal, New Object() {e.PropertyName})
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub RefreshStateProperty(ByVal PropertyName As String)

        Try
            ' Both name pairs lead to SetMainControlStates. Names not listed here, including those
            ' let through by StatePropertyChanged, fall into the empty Case Else and do nothing.
            Select Case (PropertyName)
                Case "Paused"
                    SetupForPausedState()
                Case "ItemCount", "TotalItems"
                    SetMainControlStates()
                Case "FileResult", "ServerStateSet"
                    SetMainControlStates()
                Case "NetInfo"
                    SetupNetInfo()
                Case "RelayManual"
                    SetAvailableButtons()
                Case Else
            End Select
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuCollapseAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCollapseAll.Click

        Try
            Me.Cursor = Cursors.Wait
            ' With an empty list there are no groups, so the menu does nothing apart from flashing
            ' the wait cursor.
            If (lstMain.Items.Count > 0) Then
                lstMain.SelectedItem = Nothing
                If (m_GroupTracker IsNot Nothing) Then
                    ' Collapse All is done by setting ForceAll on the tracker and rebuilding
                    ' through RefreshView. Without a tracker nothing changes. Expand All instead
                    ' clears the collapsed groups before rebuilding.
                    m_GroupTracker.ForceAll = True
                    RefreshView()
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuExpandAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuExpandAll.Click

        Try
            Me.Cursor = Cursors.Wait
            If (lstMain.Items.Count > 0) Then
                lstMain.SelectedItem = Nothing
                ClearCollapsedGroups()
                RefreshView()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuGroupNone_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuGroupNone.Click

        Try
            Me.Cursor = Cursors.Wait
            ' The three grouping menus differ only in the GroupTypes value passed. Network
            ' grouping also needs a subnet and is handled separately below.
            SetGroupType(GroupTypes.None, True)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuGroupDevType_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuGroupDevType.Click

        Try
            Me.Cursor = Cursors.Wait
            SetGroupType(GroupTypes.DevType, True)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuGroupTestMethod_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuGroupTestMethod.Click

        Try
            Me.Cursor = Cursors.Wait
            SetGroupType(GroupTypes.TestMethod, True)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuGroupNetwork_PreviewMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles mnuGroupNetwork.PreviewMouseUp

        ' Subnet stays Nothing unless a checked child entry carrying a NetMaskDef is found. While
        ' it is Nothing, the click is left alone and the menu behaves normally.
        Dim Subnet As NetMaskDef = Nothing

        Try
            If (TypeOf e.Source Is MenuItem) Then
                ' See if this one is checked
                Dim Item As MenuItem = CType(e.Source, MenuItem)
                ' Items are compared by Name, so only a click whose source is the network parent
                ' entry itself is handled. Clicks on its child entries are not acted on here.
                If (StrComp(Item.Name, mnuGroupNetwork.Name) = 0) Then
                    ' Only an unchecked parent is handled. The first checked child decides the
                    ' subnet. If that child's Tag is not a NetMaskDef, the search stops with no
                    ' subnet.
                    If (Item.IsChecked = False) Then
                        ' See if it is one of our children
                        For Each Child As MenuItem In Item.Items
                            If (Child.IsChecked = True) Then
                                ' We have selected child, use default
                                If (Not TypeOf Child.Tag Is NetMaskDef) Then Exit For
                                Subnet = CType(Child.Tag, NetMaskDef)
                                Exit For
                            End If
                        Next
                        ' Now, if already selected, set as active
                        If (Subnet IsNot Nothing) Then
                            ' Let the system know we don't want the entire menu to close
                            e.Handled = True
                            ' Now, hide the menu manually
                            lstMain.ContextMenu.IsOpen = False
                            ' Set the selected network
                            SetGroupType(GroupTypes.Network, True, Subnet.CIDR)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub HandleGroupSubnetClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Handler for the subnet child entries. Only a MenuItem sender whose Tag is a NetMaskDef
        ' regroups the list by that subnet's CIDR. Anything else is ignored, and the cursor is
        ' reset in Finally.
        Dim Subnet As NetMaskDef
        Dim Item As MenuItem
        Try
            Me.Cursor = Cursors.Wait
            If (TypeOf sender Is MenuItem) Then
                Item = CType(sender, MenuItem)
                If (TypeOf Item.Tag Is NetMaskDef) Then
                    Subnet = CType(Item.Tag, NetMaskDef)
                    ' Reorg
                    SetGroupType(GroupTypes.Network, True, Subnet.CIDR)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuViewDetails_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuViewDetails.Click

        Try
            ' Same path as clicking the details image on an item: details are shown for whatever
            ' is currently selected.
            ShowSelectedItemDetails()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuViewLarge_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuViewLarge.Click

        Try
            Me.Cursor = Cursors.Wait
            ' The view menus differ only in the ViewStyles value passed to SetActiveView, each
            ' under a wait cursor that Finally restores.
            SetActiveView(ViewStyles.LargeIcons, True)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuViewSmall_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuViewSmall.Click

        Try
            Me.Cursor = Cursors.Wait
            SetActiveView(ViewStyles.SmallIcons, True)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Private Sub mnuViewSwitchboard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuViewSwitchboard.Click

        Try
            Me.Cursor = Cursors.Wait
            SetActiveView(ViewStyles.Switchboard, True)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    '*    '************************************************************************************************************************
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)

        ' The window handle exists only from SourceInitialized onward, so the message hook is
        ' added here, after the base call. From then on, HwndHandler sees this window's Win32
        ' messages.
        Try
            MyBase.OnSourceInitialized(e)
            Dim WinHelper As New WindowInteropHelper(Me)
            Dim Source As System.Windows.Interop.HwndSource
            Source = HwndSource.FromHwnd(WinHelper.Handle)
            Source.AddHook(New System.Windows.Interop.HwndSourceHook(AddressOf HwndHandler))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    '*    '************************************************************************************************************************
#End Region

End Class
