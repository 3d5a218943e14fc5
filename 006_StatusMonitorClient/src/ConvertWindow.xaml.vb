#Region " Option Statements "

Option Explicit On
Option Strict Off
Option Infer On

#End Region

#Region " Imports "

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Converters
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.Support

#End Region

Partial Friend Class ConvertWindow

#Region " Private Data Members "

    ''' <summary>A flag to indicate that an async action is being performed.</summary>
    Private m_Active As Boolean = False

    ''' <summary>A flag to indicate that change event code should be ignored.</summary>
    Private m_IgnoreClicks As Boolean

    ''' <summary>The client proxy used to communicate with the Monitor Server.</summary>
    Private m_Proxy As ClientProxy

    ''' <summary> The client state manager for the item information cache.</summary>
    Private m_State As ClientStateManager

    ''' <summary>The list of items shown in the list view.</summary>
    Private m_ListItems As List(Of TestClient)

    ''' <summary>The device type names collection.</summary>
    Private m_DevTypes As Dictionary(Of Integer, DeviceType)

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Works with the App.config file to access the correct settings
    ''' for this monitor's host and service.
    ''' </summary>
    ''' 
    Public Property Params As ServerParams

#End Region

#Region " Form Event Handlers "

    ''' <summary>
    ''' On loading the window, fill the list of test methods
    ''' and the list of items.
    ''' </summary>
    ''' 
    Private Sub ConvertWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) _
                Handles MyBase.Loaded

        Try
            ' Set a flag to ignore the state change events until done setting states.
            m_IgnoreClicks = True

            ' If params object is nothing, set a object with default values.
            If Me.Params Is Nothing Then
                ' Defaults ensure FillComboBoxes has a Params object to read the available methods
                ' from.
                Me.Params = New ServerParams
                Me.Params.InitDefaults()
            End If

            ' The converter gets the device types and the combo box is filled before LoadItems
            ' binds the list.
            InitializeDevTypeConverter(sender)
            FillComboBoxes()
            LoadItems()

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' Clear the ignore flag.
            m_IgnoreClicks = False
        End Try

    End Sub

    ''' <summary>
    ''' Allow the cancellation of closing if busy converting the items.
    ''' </summary>
    Private Sub ConvertWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Try
            ' If busy, prevent the closing of the window.
            If m_Active Then
                ' Closing is refused while a conversion runs, because the pending handler still
                ' uses the list and the proxy.
                e.Cancel = True
            ElseIf m_ListItems IsNot Nothing Then
                ' Release the list only when the window is really closing.
                m_ListItems.Clear()
                m_ListItems = Nothing
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

#Region " Form Property Methods "

    ''' <summary> The device type names collection</summary>
    Public Property DevTypes() As Dictionary(Of Integer, DeviceType)
        Get
            Return m_DevTypes
        End Get
        Set(ByVal value As Dictionary(Of Integer, DeviceType))
            m_DevTypes = value
        End Set
    End Property

    ''' <summary>Gets or sets a reference to the monitor client proxy object.</summary>
    Public Property Proxy() As ClientProxy
        Get
            Return m_Proxy
        End Get
        Set(ByVal Value As ClientProxy)
            m_Proxy = Value
        End Set
    End Property

    ''' <summary>Gets or sets a reference to the monitor client state manager.</summary>
    Public Property StateManager() As ClientStateManager
        Get
            Return m_State
        End Get
        Set(ByVal Value As ClientStateManager)
            m_State = Value
        End Set
    End Property

#End Region

#Region " Button Event Handlers "

    ''' <summary>
    ''' Select all the check boxes.
    ''' </summary>
    Private Sub cmdAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAll.Click
        Try
            ' Bulk check changes are ignored while a conversion is reading the selections.
            If m_Active Then Return
            ToggleAllChecks(m_ListItems, True)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clear all the check boxes to remove the selected items  
    ''' </summary>
    Private Sub cmdNone_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNone.Click
        Try
            If m_Active Then Return
            ToggleAllChecks(m_ListItems, False)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Close the window.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
                Handles cmdClose.Click
        Try
            If m_Active Then Return
            Me.Close()

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Convert the selected items to the selected test method.
    ''' </summary>
    Private Async Sub cmdConvert_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
                Handles cmdConvert.Click
        If m_Active Then Return
        Try
            ' Busy is set before the prompts, so Close, the other buttons and list input stay
            ' blocked while a message box is open. Every early Return below still passes through
            ' Finally, which clears it.
            Me.m_Active = True

            Dim question As String

            ' If no method is selected, ask the user to select one.
            If Me.cboTestMethod.SelectedItem Is Nothing Then
                question = "A valid Test Method is required for the conversion."
                MsgBox(question, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Method Required")
                Return
            End If

            ' Get the selected test method and items from the UI.
            Dim cboItem As ItemForList = CType(Me.cboTestMethod.SelectedItem, ItemForList)
            ' GetSelected returns Nothing only when it caught an exception, so the conversion is
            ' abandoned rather than sent with an unknown selection.
            Dim selValues As HashSet(Of String) = Me.GetSelected(Me.m_ListItems) : If selValues Is Nothing Then Return

            ' If nothing is selected, ask the user to make a selection.
            If selValues.Count = 0 Then
                question = "Please select the items to convert to the desired method."
                MsgBox(question, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Items Required")
                Return
            End If

            ' Set the conversion parameters.
            Dim params As New ChangeTestParams With {.Items = selValues.ToList,
                                                     .TestMethod = CType(cboItem.ItemVal, Enums.TestMethods)}

            ' Ask the user to confirm the conversion.
            question = "Convert all selected items to the '" & cboItem.ItemDesc & "' method?"
            If MsgBox(question, MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
                      "Convert Items") <> MsgBoxResult.Yes Then
                Return
            End If

            ' Convert the items and return the counts of items when done
            Dim noErrors As Boolean
            ' This loop repeats the call only while HandleProxyResult reports errors. Once it
            ' returns True, the loop ends after one pass, even when idleResult.Success is False,
            ' because Continue Do goes straight to the Until test.
            Do Until noErrors
                ' The wait cursor is set on each pass and restored only in Finally.
                Me.Cursor = Windows.Input.Cursors.Wait
                Dim idleResult As ProxyResult(Of CountStateResult) =
                    Await Me.m_Proxy.ChangeTestMethodAsync(params, True)
                noErrors = Me.m_Proxy.HandleProxyResult(Me, idleResult)
                If noErrors = False Or idleResult.Success = False Then Continue Do

                Dim dirty As Boolean

                ' Synch and reload when the server reports success or a nonzero count, so a
                ' partial conversion is still reflected in the list.
                If idleResult.Item.Result Or idleResult.Item.Count > 0 Then
                    Try
                        Using sy As New SynchSupport(m_Proxy)
                            ' A False reply from the synch marks the list as possibly stale for
                            ' the messages below.
                            If (Await sy.RequestSynch(False, 0)) = False Then dirty = True
                        End Using
                    Catch ex As Exception
                        Trace.WriteLine(ex.ToString())
                    Finally
                        ' The reload is in Finally so the list is rebuilt even when the synch
                        ' throws. LoadItems keeps the current check states by ItemID.
                        Me.LoadItems()
                    End Try
                End If

                ' With Result True, a message appears only if the refresh failed. With Result
                ' False, the conversion error is always shown, and it adds that the list may be
                ' stale when the synch also failed.
                If idleResult.Item.Result Then
                    If dirty Then
                        question = "Errors occurred while refreshing the list of items."
                        MsgBox(question, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Refresh Error")
                    End If
                Else
                    question = "Errors occurred while attempting to convert the items"
                    If dirty Then
                        question &= " and the list might not reflect the current values."
                    Else
                        question &= "."
                    End If
                    MsgBox(question, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Conversion Error")
                End If
            Loop

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.m_Active = False
            Me.Cursor = Windows.Input.Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Load the items.
    ''' </summary>
    Private Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRefresh.Click
        Try
            If m_Active Then Return
            LoadItems()

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

#Region " Item Event Handlers "

    ''' <summary>
    ''' If the selection is changed, toggle all the selected items 
    ''' to displays.
    ''' </summary>
    Private Sub Item_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If m_IgnoreClicks Then Return
        ToggleOnCheckChange(e, True)
    End Sub

    ''' <summary>
    ''' If the selection is changed, toggle all the selected items 
    ''' to displays.
    ''' </summary>
    Private Sub Item_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If m_IgnoreClicks Then Return
        ToggleOnCheckChange(e, False)
    End Sub

    ''' <summary>
    ''' Clear the list selection when the user clicks on an empty area
    ''' of the list view.
    ''' </summary>
    Private Sub lstItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvItems.MouseDown
        Try
            Me.lvItems.SelectedItems.Clear()

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Ignore keyboard events when busy.
    ''' </summary>
    Private Sub lvItems_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) _
                Handles lvItems.PreviewKeyDown
        Try
            If Me.m_Active Then
                ' Preview events tunnel before the list and check boxes see them, so marking them
                ' handled blocks all keyboard input while busy.
                e.Handled = True
            Else
                ' Let input proceed.
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Ignore mouse events when busy.
    ''' </summary>
    Private Sub lvItems_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) _
                Handles lvItems.PreviewMouseDown
        Try
            If Me.m_Active Then
                ' Same rule as the key handler; this stops clicks on check boxes and rows from
                ' changing the selection mid-conversion.
                e.Handled = True
            Else
                ' Let input proceed.
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Sets the column widths of the specified list view to automatic, such
    ''' that the column fits the largest element, or to the largest header, 
    ''' whichever is wider.
    ''' </summary>
    Public Sub AutoResizeListView(ByVal lst As ListView)

        Try
            If lst.View IsNot Nothing Then
                ' A View that is not a GridView throws here; the exception is traced and no column
                ' is resized.
                Dim gv As GridView = DirectCast(lst.View, GridView)
                For Each column As GridViewColumn In gv.Columns
                    ' Only auto-width columns are touched. Setting a real width and then NaN again
                    ' makes the column re-measure to its current content, and fixed widths are
                    ' left alone.
                    If Double.IsNaN(column.Width) Then
                        ' Ensure the width property is set.
                        column.Width = column.ActualWidth
                        ' Remove the width.
                        column.Width = Double.NaN
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary> Fill the list of all test methods.</summary>
    ''' 
    Private Function FillComboBoxes() As Boolean
        Try
            Const result As Boolean = True

            ' Create a list of all the test methods available to the Monitors.
            Dim avail As List(Of Enums.TestMethods) = Me.Params.Test_AvailMethods
            Dim allMethods As New List(Of Enums.TestMethods)
            ' This fixed order sets the combo box order. A method is shown only if it is also in
            ' the available list, and when that list is Nothing the box stays empty.
            allMethods.Add(Enums.TestMethods.TestLimit1)
            allMethods.Add(Enums.TestMethods.TestLimit2)
            allMethods.Add(Enums.TestMethods.TestMultiParameter)

            ' Fill the list based upon the available methods
            Me.cboTestMethod.Items.Clear()
            For Each item As Enums.TestMethods In allMethods
                If avail IsNot Nothing AndAlso avail.Contains(item) Then
                    Me.cboTestMethod.Items.Add(New ItemForList(CInt(item), ValueConverters.TestMethodDesc(item)))
                End If
            Next

            ' If we have a list then select the first method by default.
            If Me.cboTestMethod.Items.Count > 0 Then
                ' Preselecting the first method means Convert works without an explicit choice; an
                ' empty box leads to the Method Required prompt.
                Me.cboTestMethod.SelectedIndex = 0
            End If
            Return result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>Gets the selected items in the list.</summary>
    Private Function GetSelected(ByRef Items As List(Of TestClient)) As HashSet(Of String)
        Try
            ' A HashSet drops repeated ItemIDs, so each item is sent once.
            Dim result As New HashSet(Of String)
            If Items IsNot Nothing Then
                For Each item As TestClient In Items
                    If item.IsSelected Then
                        result.Add(item.ItemID)
                    End If
                Next
            End If
            Return result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Grab the device type names collection the same way that the main window does.
    ''' </summary>
    Private Function InitializeDevTypeConverter(ByVal sender As Object) As Boolean

        Try
            ' Pass the device types collection to the simple value converter.  The converter
            ' is defined within the ConvertWindow.xaml file.
            CType(sender.FindResource("DevTypeConverter"), DataDisplay.DeviceTypeConverter).DevTypes = Me.m_DevTypes
            Return True

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>Load the items from the server.</summary>
    Private Function LoadItems() As Boolean

        Dim ignoreClicks As Boolean
        Try
            Const result As Boolean = True
            ' Save and restore the caller's flag instead of clearing it, so a call made during
            ' Loaded does not re-enable check handling before Loaded finishes.
            ignoreClicks = m_IgnoreClicks
            m_IgnoreClicks = True

            ' Save the current selections.
            Dim selValues As HashSet(Of String) = Me.GetSelected(Me.m_ListItems)

            ' Clear the current list.
            Me.lvItems.ItemsSource = Nothing
            Me.lvItems.View = Nothing
            Me.m_ListItems = Nothing

            ' If there is no state information then exit.
            If Me.m_State Is Nothing Then Return False

            ' Get all the items information.
            Me.m_ListItems = m_State.GetAllItems()

            ' If we have items.
            If Me.m_ListItems IsNot Nothing AndAlso Me.m_ListItems.Count > 0 Then
                ' Sort the items by the method, type, and then name.
                Dim comp As New TestBaseSorter With {.UseTestMethod = True,
                                                     .DevTypes = Nothing}
                Me.m_ListItems.Sort(comp)
                ' Items that were checked before the reload stay checked; items new to the list
                ' start unchecked.
                Me.SetSelected(Me.m_ListItems, selValues)
                Me.lvItems.View = CType(Me.FindResource("ItemsGridView"), GridView)
                Me.lvItems.ItemsSource = Me.m_ListItems
                Me.AutoResizeListView(Me.lvItems)
            End If

            Return result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            ' Runs on every exit, including an early return for missing state, so the buttons are
            ' disabled whenever the list ends up empty.
            Me.SetMainButtonStates()
            m_IgnoreClicks = ignoreClicks
        End Try

    End Function

    ''' <summary> Set the form state when the list is updating.</summary>
    Private Sub SetMainButtonStates()
        Try
            ' Items.Count follows ItemsSource, which LoadItems leaves unset when there are no
            ' items.
            Dim loadEnabled As Boolean = Me.lvItems.Items.Count > 0
            Me.cmdAll.IsEnabled = loadEnabled
            Me.cmdNone.IsEnabled = loadEnabled
            Me.cmdConvert.IsEnabled = loadEnabled

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary> Select the previously selected items in the list.</summary>
    Private Sub SetSelected(ByRef Items As List(Of TestClient), ByVal SelValues As HashSet(Of String))

        Dim ignoreClicks As Boolean
        Try
            ignoreClicks = m_IgnoreClicks
            m_IgnoreClicks = True
            If Items IsNot Nothing Then
                For Each item As TestClient In Items
                    Dim isSelected As Boolean = False
                    If SelValues IsNot Nothing AndAlso SelValues.Contains(item.ItemID) Then
                        isSelected = True
                    End If
                    item.IsSelected = isSelected
                Next
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_IgnoreClicks = ignoreClicks
        End Try

    End Sub

    ''' <summary>
    ''' Toggle all the selected items to the specified setting.
    ''' </summary>
    Private Sub ToggleAllChecks(ByRef Items As List(Of TestClient), ByVal IsChecked As Boolean)

        Dim ignoreClicks As Boolean
        Try
            ignoreClicks = m_IgnoreClicks
            m_IgnoreClicks = True

            If Items IsNot Nothing Then
                For Each item As TestClient In Items
                    item.IsSelected = IsChecked
                Next
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_IgnoreClicks = ignoreClicks
        End Try

    End Sub

    ''' <summary>
    ''' If the selection is changed, toggle all the selected items to displays.
    ''' </summary>
    Private Sub ToggleOnCheckChange(ByVal e As RoutedEventArgs, ByVal IsChecked As Boolean)

        If m_IgnoreClicks Then Return
        Try
            ' Keeps any check events raised by the loop below from re-entering this method.
            m_IgnoreClicks = True
            ' Get the object that is being selected.
            If Me.lvItems.SelectedItems.Count > 1 Then
                ' Get the source of the selected item.
                Dim lstItem As ListViewItem = TryFindParent(Of ListViewItem)(e.OriginalSource)
                If lstItem IsNot Nothing AndAlso lstItem.IsSelected Then
                    For Each item As TestClient In lvItems.SelectedItems
                        item.IsSelected = IsChecked
                    Next
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' This always clears the flag rather than restoring the previous value.
            m_IgnoreClicks = False
        End Try

    End Sub

    Private Function TryFindParent(Of T As DependencyObject)(ByVal obj As Object) As T

        Try
            Dim parent As DependencyObject = Nothing
            If obj IsNot Nothing Then
                parent = CType(obj, System.Windows.DependencyObject)
                ' Stops at the first ancestor of type T, or at the root, where Nothing is
                ' returned.
                Do Until parent Is Nothing OrElse TypeOf parent Is T
                    parent = Media.VisualTreeHelper.GetParent(parent)
                Loop
            End If
            Return CType(parent, T)
        Catch ex As Exception
            ' A source that is not a DependencyObject or not a Visual makes the cast or GetParent
            ' throw; the caller then treats it as no row found.
            Return Nothing
        End Try

    End Function

#End Region

End Class
