' Shows the external supervision inputs of one test client, lets the user tick some of them and
' asks the proxy to clear the ticked ones. Loaded builds a one-shot timer, fills the list view and
' subscribes to the proxy's ClearItemComplete event; Closing is refused while a clear is active
' and otherwise undoes both. A clear records a fresh request ID, sends one flag per input and,
' once the send succeeds, starts the timer. The proxy's completion event and the timeout are both
' marshalled to the UI thread into ClearItemComplete, which matches the request ID, reports the
' outcome, reloads the data and ends the active state. Proxy must be assigned before the window
' loads, since Loaded subscribes to its event.
Option Strict On
Option Explicit On

Imports System.Text

Imports System.Threading
Imports System.Timers
Imports System.Windows.Threading
Imports StatusMonitor.Client.Proxy

''' <summary>
''' Interaction logic for ExtSuperDetailsWindow.xaml
''' </summary>
''' <remarks>
''' </remarks>
Partial Class ExtSuperDetailsWindow
    ''' <summary>
    ''' Timers.Timer intervals are in milliseconds, so a successful send waits 10 seconds for a
    ''' completion before the timeout produces one.
    ''' </summary>
    Private Const CLEAR_TIMEOUT As Integer = 10000
    ''' <summary>
    ''' Matches the signature of ClearItemComplete so Dispatcher.BeginInvoke can pass the result
    ''' through unchanged.
    ''' </summary>
    Private Delegate Sub ClearItemCompleteDelegate(ByVal args As DataItems.TestStateResult(Of DataItems.TestClient))

    Private m_Proxy As ClientProxy
    Private m_State As ClientStateManager
    Private m_SelectedItem As DataItems.TestClient

    ''' <summary>
    ''' Created in Loaded rather than the constructor, so any SyncLock on it before the window loads
    ''' fails.
    ''' </summary>
    Private m_Lock As Object
    ''' <summary>
    ''' An empty value means no clear is outstanding; completions whose ID differs from this are
    ''' ignored.
    ''' </summary>
    Private m_RequestID As String = ""
    ''' <summary>
    ''' True from the moment a clear starts until its completion, timeout or failure; while set,
    ''' clicks, keys, mouse input and closing are all refused.
    ''' </summary>
    Private m_Active As Boolean = False
    ''' <summary>
    ''' Number of inputs in the loaded item; it fixes the length of the flag list sent with a clear.
    ''' </summary>
    Private m_TotalItems As Integer = 0
    Private m_ClearTimer As Timers.Timer = Nothing

    ''' <summary>
    ''' Reset on every load; only ExternalSupervision leads to a proxy request, any other value ends
    ''' the clear loop at once.
    ''' </summary>
    Private m_TestMethod As Enums.TestMethods = CType(0, Enums.TestMethods)
    ''' <summary>
    ''' The same objects bound to the list view, so their IsSelected values are the user's ticks.
    ''' </summary>
    Private m_ListItems As IEnumerable(Of DataItems.DetailsItem) = Nothing

    Private WORK_COLOR As System.Windows.Media.Brush = Windows.Media.Brushes.RoyalBlue
    Private GOOD_COLOR As System.Windows.Media.Brush = Windows.Media.Brushes.ForestGreen
    Private FAIL_COLOR As System.Windows.Media.Brush = Windows.Media.Brushes.Red


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' The lock object must exist before CreateClearTimer and SetClearNotActive run, because both
    ''' lock on it. SetClearNotActive(True) forces the idle cursor and state even though nothing is
    ''' active yet.
    ''' </summary>
    Private Sub DetailsWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            m_Lock = New Object

            CreateClearTimer()
            LoadData(Me.m_SelectedItem)
            SetClearNotActive(True)
            AddHandler Me.m_Proxy.ClearItemComplete, AddressOf HandleClearItemComplete
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling while active keeps the timer and event handler alive so the pending completion
    ''' can still reset the window.
    ''' </summary>
    Private Sub DetailsWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If Me.m_Active Then
                e.Cancel = True
            Else
                DestroyClearTimer()
                RemoveHandler Me.m_Proxy.ClearItemComplete, AddressOf HandleClearItemComplete
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Property Proxy() As ClientProxy
        Get
            Return m_Proxy
        End Get
        Set(ByVal value As ClientProxy)
            m_Proxy = value
        End Set
    End Property

    Public Property StateManager() As ClientStateManager
        Get
            Return Me.m_State
        End Get
        Set(ByVal value As ClientStateManager)
            Me.m_State = value
        End Set
    End Property

    Public Property SelectedItem() As DataItems.TestClient
        Get
            Return Me.m_SelectedItem
        End Get
        Set(ByVal value As DataItems.TestClient)
            Me.m_SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' Ticks every input; Refresh redraws the list so the new IsSelected values show.
    ''' </summary>
    Private Sub cmdAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAll.Click
        Try
            If Not Me.m_Active Then
                ToggleSelected(Me.m_ListItems, True)
                Me.lvDetails.Items.Refresh()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Unticks every input, mirroring cmdAll_Click.
    ''' </summary>
    Private Sub cmdNone_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNone.Click
        Try
            If Not Me.m_Active Then
                ToggleSelected(Me.m_ListItems, False)
                Me.lvDetails.Items.Refresh()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the latest copy of the item from the state manager by ItemID; LoadData carries the
    ''' current ticks over by DisplayID.
    ''' </summary>
    Private Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRefresh.Click
        Dim Local_Item As DataItems.TestClient = Nothing
        Try
            If Not Me.m_Active AndAlso (Not ReferenceEquals(Me.m_SelectedItem, Nothing) And Not Me.m_State Is Nothing) Then
                SyncLock Me.m_Lock
                    SetStatusMsg("", WORK_COLOR)
                    Local_Item = Me.m_State.GetItem(m_SelectedItem.ItemID)
                    LoadData(Local_Item)
                End SyncLock
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Swallows keys while a clear runs so the ticked set cannot change under an outstanding
    ''' request.
    ''' </summary>
    Private Sub lvDetails_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvDetails.PreviewKeyDown
        Try
            If Me.m_Active Then
                e.Handled = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same guard for mouse input.
    ''' </summary>
    Private Sub lvDetails_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvDetails.PreviewMouseDown
        Try
            If Me.m_Active Then
                e.Handled = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through the dispatcher. Results for an old or already finished request
    ''' are dropped because SetClearNotActive empties m_RequestID. The timeout path supplies only a
    ''' request ID, so it carries no item to reload.
    ''' </summary>
    Private Sub ClearItemComplete(ByVal args As DataItems.TestStateResult(Of DataItems.TestClient))
        Dim Message As String
        Try
            SyncLock Me.m_Lock
                If Not String.IsNullOrWhiteSpace(Me.m_RequestID) AndAlso args.RequestID = Me.m_RequestID Then
                    Try
                        If args.Result Then
                            Message = "All selected items have been cleared"
                            SetStatusMsg(Message, GOOD_COLOR)
                        Else
                            Message = "All selected items could not be cleared"
                            SetStatusMsg(Message, FAIL_COLOR)
                        End If

                        If Not ReferenceEquals(args.Item, Nothing) Then
                            LoadData(args.Item)
                        End If
                    Catch ex As Exception
                        Trace.WriteLine(ex.ToString)
                    Finally
                        ' In Finally so the window leaves the active state even if the status
                        ' update or reload throws.
                        SetClearNotActive(False)
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' AutoReset False makes each enable fire once; the timer starts disabled and is only enabled
    ''' by StartClearTimer. Calling this twice keeps the first timer.
    ''' </summary>
    Private Sub CreateClearTimer()
        Try
            SyncLock Me.m_Lock
                If Me.m_ClearTimer Is Nothing Then
                    Me.m_ClearTimer = New Timers.Timer
                    Me.m_ClearTimer.Enabled = False
                    Me.m_ClearTimer.AutoReset = False
                    Me.m_ClearTimer.Interval = CLEAR_TIMEOUT
                    AddHandler Me.m_ClearTimer.Elapsed, AddressOf HandleClearTimeout
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Disables, unhooks and disposes the timer so no late Elapsed reaches a closed window.
    ''' </summary>
    Private Sub DestroyClearTimer()
        Try
            SyncLock Me.m_Lock
                If Me.m_ClearTimer IsNot Nothing Then
                    Me.m_ClearTimer.Enabled = False
                    RemoveHandler Me.m_ClearTimer.Elapsed, AddressOf HandleClearTimeout
                    Me.m_ClearTimer.Dispose()
                    Me.m_ClearTimer = Nothing
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one flag per input position 1 to TotalItems, true where that DisplayID is ticked.
    ''' Example: TotalItems 4 with DisplayIDs 2 and 4 ticked gives False, True, False, True; ticked
    ''' IDs outside 1 to TotalItems are left out. Returns Nothing on error.
    ''' </summary>
    Private Function GetClearFlags(ByVal TotalItems As Integer, ByRef Items As IEnumerable(Of DataItems.DetailsItem)) As List(Of Boolean)
        Dim Flags As List(Of Boolean)
        Dim IndexSet As HashSet(Of Integer)
        Dim Temp As Boolean
        Dim I As Integer
        Try
            Flags = New List(Of Boolean)
            IndexSet = GetSelected(Items)
            For I = 1 To TotalItems
                Temp = False
                If Not IndexSet Is Nothing AndAlso IndexSet.Contains(I) Then
                    Temp = True
                End If
                Flags.Add(Temp)
            Next
            Return Flags
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the DisplayIDs of ticked items; a Nothing list gives an empty set.
    ''' </summary>
    Private Function GetSelected(ByRef Items As IEnumerable(Of DataItems.DetailsItem)) As HashSet(Of Integer)
        Dim Local_Items As HashSet(Of Integer)
        Try
            Local_Items = New HashSet(Of Integer)

            If Not Items Is Nothing Then
                For Each item As DataItems.DetailsItem In Items
                    If item.IsSelected Then
                        Local_Items.Add(item.DisplayID)
                    End If
                Next
            End If

            Return Local_Items
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The event may be raised off the UI thread, so the work is queued on the application
    ''' dispatcher rather than run here.
    ''' </summary>
    Private Sub HandleClearItemComplete(ByVal sender As Object, ByVal e As DataItems.TestStateResult(Of DataItems.TestClient))
        Const FUNCTION_NAME As String = "HandleClearItemCompleteEx"
        Try
            System.Windows.Application.Current.Dispatcher.BeginInvoke(
                    New ClearItemCompleteDelegate(AddressOf ClearItemComplete), DispatcherPriority.Normal, e)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when no completion arrived in time, and feeds a result carrying
    ''' the current request ID through the normal completion path so the window is released.
    ''' </summary>
    Private Sub HandleClearTimeout(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Try
            SyncLock Me.m_Lock
                'This can only be used if only one item is expected to be cleared at a time
                If Not Me.m_ClearTimer Is Nothing Then : Me.m_ClearTimer.Enabled = False : End If

                If Not String.IsNullOrWhiteSpace(Me.m_RequestID) Then
                    HandleClearItemComplete(Me, New DataItems.TestStateResult(Of DataItems.TestClient) With {.RequestID = Me.m_RequestID})
                End If

            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the current ticks before discarding the old list, then reapplies them to the new items
    ''' by DisplayID. Example: title "Panel" with 3 inputs shows "Panel : External Supervision : 3
    ''' inputs are available". The list is emptied first, so a missing item, missing parameters or
    ''' zero inputs leave it blank. Returns True unless an exception occurs.
    ''' </summary>
    Private Function LoadData(ByVal Item As DataItems.TestClient) As Boolean
        Dim Message As StringBuilder = Nothing
        Dim Selected As HashSet(Of Integer)
        Dim TotalItems As Integer
        Dim Result As Boolean = True
        Try
            Message = New StringBuilder(500)
            Me.m_TestMethod = CType(0, Enums.TestMethods)
            Selected = GetSelected(m_ListItems)

            Me.lvDetails.ItemsSource = Nothing
            Me.lvDetails.View = Nothing
            Me.m_ListItems = Nothing

            Me.m_TotalItems = 0
            If ReferenceEquals(Item, Nothing) Then
                Message.Append("Details are not available")
            Else
                Me.m_TestMethod = Item.TestMethod
                Message.Append(Item.Title)
                Select Case m_TestMethod
                    Case Enums.TestMethods.ExternalSupervision
                        Message.Append(" : External Supervision")
                        If Item.ExtSuperParams Is Nothing Then
                            Message.Append(" : Details are not available")
                        Else
                            If Not Item.ExtSuperParams.Items Is Nothing Then
                                TotalItems = Item.ExtSuperParams.Items.Count
                            End If
                            Message.Append(" : ")
                            Message.Append(TotalItems)
                            If TotalItems = 1 Then
                                Message.Append(" input is available")
                            Else
                                Message.Append(" inputs are available")
                            End If
                            If TotalItems > 0 Then
                                Me.m_TotalItems = TotalItems
                                Me.m_ListItems = Item.ExtSuperParams.Items
                                SetSelected(Me.m_ListItems, Selected)
                                Me.lvDetails.View = CType(Me.FindResource("ExtSuperView"), System.Windows.Controls.ViewBase)
                                Me.lvDetails.ItemsSource = Me.m_ListItems
                            End If

                        End If
                End Select

            End If

            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            ' In Finally so the buttons always match the rows now shown and the message is written
            ' even after an error.
            SetMainButtonStates()
            If Not Message Is Nothing AndAlso Message.Length > 0 Then
                Me.txtMessage.Text = Message.ToString
            End If
        End Try
    End Function

    ''' <summary>
    ''' Records the request ID and shows the wait state; an existing timer is stopped here and only
    ''' restarted by StartClearTimer after the send succeeds.
    ''' </summary>
    Private Sub SetClearActive(ByVal RequestID As String)
        Try
            SyncLock Me.m_Lock
                Me.m_Active = True
                Me.m_RequestID = RequestID
                Me.Cursor = System.Windows.Input.Cursors.Wait
                SetStatusMsg("Please wait while the selected items are cleared...", WORK_COLOR)

                If Me.m_ClearTimer Is Nothing Then
                    CreateClearTimer()
                Else
                    Me.m_ClearTimer.Enabled = False
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' ForceChange lets Loaded and the failure path reset the state even when m_Active is already
    ''' false.
    ''' </summary>
    Private Sub SetClearNotActive(ByVal ForceChange As Boolean)
        Try
            SyncLock Me.m_Lock
                If Me.m_Active Or ForceChange Then
                    Me.m_Active = False
                    Me.m_RequestID = ""
                    Me.Cursor = System.Windows.Input.Cursors.Arrow
                    If Not Me.m_ClearTimer Is Nothing Then : Me.m_ClearTimer.Enabled = False : End If
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' All three buttons are enabled only when the list has rows.
    ''' </summary>
    Private Sub SetMainButtonStates()
        Dim Enable As Boolean
        Try
            Enable = (Me.lvDetails.Items.Count > 0)
            Me.cmdAll.IsEnabled = Enable
            Me.cmdNone.IsEnabled = Enable
            Me.cmdClear.IsEnabled = Enable
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Ticks exactly the items whose DisplayID is in values; a Nothing set unticks all of them.
    ''' </summary>
    Private Function SetSelected(ByRef Items As IEnumerable(Of DataItems.DetailsItem), ByVal values As HashSet(Of Integer)) As Boolean
        Dim Check As Boolean
        Try

            If Not Items Is Nothing Then
                For Each item As DataItems.DetailsItem In Items
                    Check = False
                    If Not values Is Nothing AndAlso values.Contains(item.DisplayID) Then
                        Check = True
                    End If
                    item.IsSelected = Check
                Next
            End If

            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function SetStatusMsg(ByVal StatusMsg As String, ByVal StatusBrush As System.Windows.Media.Brush) As Boolean
        Try
            Me.txtStatus.Text = StatusMsg
            Me.txtStatus.Foreground = StatusBrush
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs both a timer and an outstanding request ID; if the completion was already handled the
    ''' ID is empty and the timer stays off.
    ''' </summary>
    Private Sub StartClearTimer()
        Try
            SyncLock Me.m_Lock
                If Not Me.m_ClearTimer Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.m_RequestID) Then
                    Me.m_ClearTimer.Enabled = True
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sets every item to the same IsSelected value; a Nothing list is skipped.
    ''' </summary>
    Private Function ToggleSelected(ByRef Items As IEnumerable(Of DataItems.DetailsItem), ByVal value As Boolean) As Boolean
        Try
            If Not Items Is Nothing Then
                For Each item As DataItems.DetailsItem In Items
                    item.IsSelected = value
                Next
            End If

            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' m_Active is set first so repeat clicks are ignored while the request is built and sent.
    ''' </summary>
    Private Async Sub cmdClear_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdClear.Click
        Dim Result As ProxyResult
        Dim HasSelected As Boolean
        Dim Flags As List(Of Boolean)
        Dim RequestID As String
        Dim ProxyParsed As Boolean
        Dim Success As Boolean = False
        If Not Me.m_Active Then
            Try
                Me.m_Active = True

                SyncLock Me.m_Lock
                    ' Flags are taken under the lock so they match the list as loaded.
                    Flags = GetClearFlags(Me.m_TotalItems, Me.m_ListItems)
                End SyncLock

                ' With nothing ticked the method exits; the outer Finally then clears m_Active
                ' because Success is still false.
                If Not Flags Is Nothing AndAlso Flags.Contains(True) Then : HasSelected = True : End If
                If Not HasSelected Then
                    SetStatusMsg("Please select the items that should be cleared", FAIL_COLOR)
                    Exit Sub
                End If
                Try
                    'Set the request Id
                    RequestID = Guid.NewGuid.ToString.ToLower
                    'Set the clear active to change cursor and create a timer
                    SetClearActive(RequestID)


                    'Attempt to perform the clear test
                    While Me.m_Active And Not ProxyParsed
                        ' The send repeats until HandleProxyResult reports the result as handled
                        ' or the window leaves the active state.
                        Me.Cursor = System.Windows.Input.Cursors.Wait
                        Select Case m_TestMethod
                            Case Enums.TestMethods.ExternalSupervision
                                Result = Await m_Proxy.RequestExtSuperClearAsync(RequestID, Me.m_SelectedItem.ItemID, Flags)
                                ProxyParsed = Me.Proxy.HandleProxyResult(Me, Result)
                                ' Only a handled and successful result counts; on success the
                                ' window stays active until the completion or the timeout.
                                If ProxyParsed And Result.Success Then
                                    Success = True
                                End If
                            Case Else
                                ' Any other test method has nothing to send, so the loop ends with
                                ' Success false.
                                ProxyParsed = True
                        End Select
                    End While
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    'Determine how to wait for the clear to complete
                    If Success Then
                        'If successful try to determine when the device has finished the clear
                        StartClearTimer()
                    Else
                        'If unsuccessful set the status message
                        Me.SetStatusMsg("The selected items could not be cleared at this time", FAIL_COLOR)

                        'Turn off 
                        SetClearNotActive(True)
                    End If

                End Try
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' On success the active state is kept for ClearItemComplete to end; every other
                ' path restores the idle state here.
                If Not Success Then
                    Me.m_Active = False
                    Me.Cursor = System.Windows.Input.Cursors.Arrow
                End If
            End Try
        End If
    End Sub

End Class
