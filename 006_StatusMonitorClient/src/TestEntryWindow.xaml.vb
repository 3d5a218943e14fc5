' Provides a dialog for adding or editing one test entry. The caller sets EntryItem, Params and
' DevTypes before showing it, then reads EntryItem, AddRange and UpperIP after it closes with a
' true DialogResult. On load, the device-type and test-method boxes are filled and any existing
' entry is copied into the controls. Changing the device type selects a test method, and changing
' the test method rebuilds the item-type list. Changing the item type shows or hides the IP, MAC
' and port fields. OK runs VerifyData, which also normalizes the text boxes, and then builds a
' fresh TestClient from those boxes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports StatusMonitor.DataItems
Imports StatusMonitor.Client.DataDisplay
Imports StatusMonitor.Settings
Imports Enums
Imports StatusMonitor.Converters.ValueConverters
Imports StatusMonitor.Support
Imports StatusMonitor.Support.Validation

Friend Class TestEntryWindow

    ''' <summary>
    ''' Combo value that stands for the "Single Device Range" choice. cmdOK_Click saves it as
    ''' TestTypes.Single and reports the range through AddRange and UpperIP instead.
    ''' </summary>
    Private Const ADD_RANGE_VALUE = 9999

    ''' <summary>
    ''' True while TestEntryWindow_Loaded fills the controls. It stops a device-type change from
    ''' overriding the stored method and stops the FirePanel default port from being applied during
    ''' setup.
    ''' </summary>
    Private m_IgnoreClicks As Boolean = False

    ''' <summary>
    ''' Range entry is offered only when adding, never when editing. This is decided once on load
    ''' and read by FillItemTypeBox.
    ''' </summary>
    Private m_RangePossible As Boolean = False

    ''' <summary>
    ''' Outputs for a range add, reset at the start of every OK click. When AddRange is true,
    ''' UpperIP holds the validated upper address and EntryItem.PrimaryIP holds the lower one.
    ''' </summary>
    Private m_UpperIP As String = ""
    Private m_AddRange As Boolean = False

    ''' <summary>
    ''' Method applied by the last SetupForSelectedTestMethod call. It lets that method tell whether
    ''' the user moved onto or away from FirePanel.
    ''' </summary>
    Private m_Method As TestMethods = TestMethods.None

    ''' <summary>
    ''' Serves as both input and output. On load a non-null item with a valid ID puts the window in
    ''' edit mode. On a successful OK it is replaced by a new TestClient built from the controls.
    ''' </summary>
    Public Property EntryItem As TestClient

    ''' <summary>
    ''' Supplies limits, the available methods and types, and defaults. It falls back to
    ''' InitDefaults values when the caller leaves it unset.
    ''' </summary>
    Public Property Params As ServerParams

    Private Sub TestEntryWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            m_IgnoreClicks = True

            If Params Is Nothing Then
                Params = New ServerParams
                Params.InitDefaults()
            End If

            ' This must be set before FillComboBoxes. Selecting the default method there raises
            ' cboTestMethod's SelectionChanged event, which rebuilds the item-type list, and that
            ' rebuild reads m_RangePossible.
            m_RangePossible = Not IsEditItem(EntryItem)

            ' Fill the list boxes to choose from
            FillComboBoxes()

            ' Setup for new or existing entry
            SetupForEntryItem(EntryItem)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' Cleared in Finally so later user selections are handled even if setup threw.
            m_IgnoreClicks = False
        End Try
    End Sub

    ''' <summary>
    ''' Device types keyed by TypeID. Their values fill cboDevType, and a type's TestMethod is
    ''' chosen when that type is picked.
    ''' </summary>
    Private m_DevTypes As Dictionary(Of Integer, DeviceType) = Nothing

    Public Property DevTypes As Dictionary(Of Integer, DeviceType)
        Get
            Return m_DevTypes
        End Get
        Set(value As Dictionary(Of Integer, DeviceType))
            m_DevTypes = value
        End Set
    End Property

    Public ReadOnly Property AddRange As Boolean
        Get
            Return m_AddRange
        End Get
    End Property

    Public ReadOnly Property UpperIP As String
        Get
            Return m_UpperIP
        End Get
    End Property

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Try
            ' In WPF, setting DialogResult on a window shown with ShowDialog closes it, and the
            ' value is returned to the caller.
            DialogResult = False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Try
            Dim NewItem As TestClient

            m_UpperIP = ""
            m_AddRange = False

            ' A value of 0 means nothing is selected, which VerifyData rejects.
            Dim ItemType As Integer = GetSelectedItemTypeValue()

            Dim MethodType As Integer = GetSelectedMethodTypeValue()

            ' VerifyData writes trimmed, upper-cased and FixIP-normalized values back into the
            ' text boxes. The text read below is therefore already cleaned.
            If VerifyData(ItemType, MethodType) Then

                NewItem = New TestClient

                NewItem.ItemID = "" ' Set this in case of "Save As"

                NewItem.Title = Trim(txtTitle.Text)
                NewItem.Description = Trim(txtDescription.Text)
                NewItem.Disabled = chkDisabled.IsChecked

                NewItem.PrimaryIP = txtPrimaryIP.Text
                NewItem.TestMethod = MethodType

                ' For a range, the MAC is left unset because the MAC field is hidden and skipped
                ' by validation for ranges.
                If ItemType = ADD_RANGE_VALUE Then ' Temporary "Add Range" value only
                    NewItem.ItemType = TestTypes.Single ' Temporary
                Else
                    NewItem.ItemType = CType(ItemType, TestTypes)
                    NewItem.MacAddress = Trim(txtMacAddress.Text)
                End If

                ' Secondary and virtual IPs are copied only for failover. For a range the second
                ' box holds the upper address, which goes to m_UpperIP instead.
                If ItemType = TestTypes.Failover Then
                    NewItem.SecondaryIP = txtSecondaryIP.Text
                    NewItem.VirtualIP = txtVirtualIP.Text
                End If

                If TestBase.MethodAllowsPort(MethodType) Then
                    ' This assumes the port box holds digits. VerifyData has checked it whenever
                    ' the method's port range HasRange.
                    NewItem.Port = CInt(txtPort.Text)
                End If

                If cboDevType.SelectedIndex >= 0 Then
                    NewItem.DevType = CType(cboDevType.SelectedItem, ItemForList).ItemVal
                Else
                    NewItem.DevType = -1
                End If

                ' When editing an item whose device type is not in m_DevTypes, SetupForEntryItem
                ' could only select the blank entry. Keeping the original type here stops that
                ' type from being lost just because the item was saved.
                If NewItem.DevType = -1 Then
                    ' Check for other Dev Types not in our list
                    If IsEditItem(EntryItem) Then
                        Dim EntryDevType As Integer = EntryItem.DevType
                        If EntryDevType <> -1 AndAlso (m_DevTypes Is Nothing OrElse Not m_DevTypes.ContainsKey(EntryDevType)) Then
                            NewItem.DevType = EntryDevType
                        End If
                    End If
                End If

                If IsEditItem(EntryItem) Then

                    ' The existing ID is carried over so the replacement item keeps the identity
                    ' of the one being edited.
                    NewItem.ItemID = EntryItem.ItemID

                    ' Just close if there were no changes made...
                    If NewItem.SettingsMatch(EntryItem) Then
                        ' Unchanged edits close the dialog as cancelled, so the caller does
                        ' nothing.
                        DialogResult = False
                        Return
                    End If

                    EntryItem = NewItem

                Else
                    EntryItem = NewItem

                    ' Temporary "Add Range" type
                    If ItemType = ADD_RANGE_VALUE Then
                        m_AddRange = True
                        m_UpperIP = txtSecondaryIP.Text
                    End If
                End If

                ' This is reached only when verification passed and, for an edit, something
                ' actually changed.
                DialogResult = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cboDevType_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboDevType.SelectionChanged
        Try
            ' Ignore during initialization
            If m_IgnoreClicks Then Return

            SetupForSelectedDevType()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cboItemType_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboItemType.SelectionChanged
        Try
            ' Unlike the device-type handler, this one is not suppressed during load. Labels and
            ' field visibility follow every programmatic selection, including the temporary null
            ' selection when the list is cleared.
            SetupForSelectedItemType()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub cboTestMethod_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboTestMethod.SelectionChanged
        Try
            ' This also runs during load, so the item-type list and port visibility are built as
            ' soon as a method is first selected.
            SetupForSelectedTestMethod()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub txtMacAddress_PreviewTextInput(sender As Object, e As Input.TextCompositionEventArgs) Handles txtMacAddress.PreviewTextInput
        Try
            If Not HasMacCharsOnly(e.Text) Then
                ' Marking the event handled drops the typed characters before they reach the text
                ' box.
                e.Handled = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub IPAddress_PreviewTextInput(sender As Object, e As Input.TextCompositionEventArgs) Handles txtPrimaryIP.PreviewTextInput, _
                                                                                        txtSecondaryIP.PreviewTextInput, _
                                                                                        txtVirtualIP.PreviewTextInput
        Try
            If Not HasIPCharsOnly(e.Text) Then
                e.Handled = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub NumericText_PreviewTextInput(sender As Object, e As Input.TextCompositionEventArgs) Handles txtPort.PreviewTextInput
        Try
            If Not IsDigitString(e.Text) Then
                e.Handled = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub NoSpaceBox_PreviewKeyDown(sender As Object, e As KeyEventArgs) _
                                            Handles txtMacAddress.PreviewKeyDown, _
                                                    txtPrimaryIP.PreviewKeyDown, _
                                                    txtSecondaryIP.PreviewKeyDown, _
                                                    txtVirtualIP.PreviewKeyDown, _
                                                    txtPort.PreviewKeyDown
        Try
            ' Space is blocked on key down because a WPF TextBox does not report it through
            ' PreviewTextInput.
            If e.Key = Key.Space Then
                e.Handled = True
            End If
        Catch ex As Exception
        End Try
    End Sub

#Region "Setup for item, devtype or itemtype selection"

    Private Function FillComboBoxes() As Boolean
        Try
            Dim DevTypeList As List(Of DeviceType)
            Dim worked As Boolean = True

            ' Fill DevNum pulldown
            cboDevType.Items.Clear()

            ' A blank entry with value -1 comes first and is the default. It means no device type,
            ' and SetupForEntryItem and cmdOK_Click rely on that value.
            cboDevType.Items.Add(New ItemForList(-1, ""))
            cboDevType.SelectedIndex = 0

            If Not m_DevTypes Is Nothing AndAlso m_DevTypes.Count > 0 Then

                DevTypeList = m_DevTypes.Values.ToList
                ' Entries are ordered by DeviceType's own comparison and labelled by its ToString.
                DevTypeList.Sort()

                For Each DevType In DevTypeList
                    cboDevType.Items.Add(New ItemForList(DevType.TypeID, DevType.ToString))
                Next
            End If

            ' Fill Test Method pulldown
            Dim AvailMethods As List(Of TestMethods) = Params.Test_AvailMethods

            ' This fixed list sets the display order. A method is shown only if
            ' Params.Test_AvailMethods contains it, so a null list leaves the box empty.
            Dim TempMethods As New List(Of TestMethods)

            TempMethods.Add(TestMethods.File)
            TempMethods.Add(TestMethods.Ping)
            TempMethods.Add(TestMethods.SNMP)
            TempMethods.Add(TestMethods.PJLinkPower)
            TempMethods.Add(TestMethods.PJLinkLamp)
            TempMethods.Add(TestMethods.FirePanel)

            cboTestMethod.Items.Clear()
            For Each TestMethod In TempMethods
                If Not AvailMethods Is Nothing AndAlso AvailMethods.Contains(TestMethod) Then
                    cboTestMethod.Items.Add(New ItemForList(TestMethod, TestMethodDesc(TestMethod)))
                End If
            Next

            ' Select Default
            If Not ComboCtrl.SelectComboByValue(cboTestMethod, Params.Test_DefMethod) Then
                ' Failure to select the configured default is reported through the return value,
                ' and the first method is used instead.
                worked = False
                cboTestMethod.SelectedIndex = 0
            End If

            Return worked

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function FillItemTypeBox() As Boolean
        Try
            ' The current choice is captured before the list is cleared so it can be restored if
            ' it is still allowed under the new method.
            Dim CurrentItemType As TestTypes = GetSelectedItemTypeValue()

            Dim CurrentMethod As TestMethods = GetSelectedMethodTypeValue()

            cboItemType.Items.Clear()
            ' Single is always present and first, so index 0 is the fallback selection.
            cboItemType.Items.Add(New ItemForList(TestTypes.Single, "Single Device"))

            ' Failover appears only if the method allows it and Params lists it as available.
            If TestBase.MethodAllowsFailover(CurrentMethod) AndAlso Not Params.Test_AvailTypes Is Nothing AndAlso Params.Test_AvailTypes.Contains(TestTypes.Failover) Then
                cboItemType.Items.Add(New ItemForList(TestTypes.Failover, "Failover System"))
            End If

            ' Only allow Add Range on new items
            If m_RangePossible AndAlso TestBase.MethodAllowsRange(CurrentMethod) Then
                cboItemType.Items.Add(New ItemForList(ADD_RANGE_VALUE, "Single Device Range"))
            End If

            ' Select Default
            If Not ComboCtrl.SelectComboByValue(cboItemType, CurrentItemType) Then
                ' Example: switching from a method allowing failover to one that does not removes
                ' Failover, so the selection drops to Single.
                cboItemType.SelectedIndex = 0
            End If


            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function GetFirstIPDesc(ItemTypeValue As Integer) As String
        Dim Temp As String = "IP Address"
        Try
            ' Returns the wording for the first IP field, used both on the label and in
            ' VerifyData's error text. Failover gives "Primary IP", a range gives "Lower IP", and
            ' anything else gives "IP Address".
            Select Case ItemTypeValue
                Case TestTypes.Failover
                    Temp = "Primary IP"
                Case ADD_RANGE_VALUE
                    Temp = "Lower IP"
            End Select
            Return Temp
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Temp
        End Try
    End Function

    Private Function GetSecondIPDesc(ItemTypeValue As Integer) As String
        Dim Temp As String = "Secondary IP"
        Try
            ' Only a range renames the second field to "Upper IP". Failover keeps "Secondary IP".
            Select Case ItemTypeValue
                Case ADD_RANGE_VALUE
                    Temp = "Upper IP"
            End Select
            Return Temp
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Temp
        End Try
    End Function

    Private Function GetSelectedItemTypeValue() As Integer
        Try
            Dim CurrentValue As Integer = 0
            If Not cboItemType.SelectedItem Is Nothing Then
                ' Both this and the method lookup return 0 when nothing is selected. Callers treat
                ' 0 as no choice.
                CurrentValue = CType(cboItemType.SelectedItem, ItemForList).ItemVal
            End If
            Return CurrentValue
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return 0
        End Try
    End Function

    Private Function GetSelectedMethodTypeValue() As Integer
        Try
            Dim CurrentValue As Integer = 0
            If Not cboTestMethod.SelectedItem Is Nothing Then
                CurrentValue = CType(cboTestMethod.SelectedItem, ItemForList).ItemVal
            End If
            Return CurrentValue
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return 0
        End Try
    End Function

    Private Function IsEditItem(Item As TestClient) As Boolean
        Dim Temp As Boolean = False
        ' An item counts as an edit only if it exists and has a valid ID. A null item or a new
        ' item without an ID opens the window in add mode.
        If Not Item Is Nothing AndAlso Item.HasValidID Then
            Temp = True
        End If
        Return Temp
    End Function

    Private Function SetupForEntryItem(Item As TestClient) As Boolean
        Try
            Dim worked As Boolean = True

            Me.Title = "Add Item"

            txtTitle.MaxLength = Params.Test_MaxTitleLength
            txtDescription.MaxLength = Params.Test_MaxDescLength
            ' "65535" is five characters long, so the port box accepts at most five digits.
            txtPort.MaxLength = CStr(UShort.MaxValue).Length

            If IsEditItem(Item) Then
                Me.Title = "Edit Item"

                txtTitle.Text = Item.Title
                txtDescription.Text = Item.Description
                chkDisabled.IsChecked = Item.Disabled

                txtMacAddress.Text = Item.MacAddress
                txtPrimaryIP.Text = Item.PrimaryIP

                ' Each combo falls back in steps: first the stored value, then a sensible default,
                ' then the first entry. Any miss sets worked to False.
                If Not ComboCtrl.SelectComboByValue(cboDevType, Item.DevType) Then
                    worked = False
                    If Not ComboCtrl.SelectComboByValue(cboDevType, -1) Then
                        If cboDevType.Items.Count > 0 Then cboDevType.SelectedIndex = 0
                    End If
                End If

                ' The method must be selected before the item type. Selecting a method raises its
                ' SelectionChanged event, which rebuilds cboItemType through FillItemTypeBox and
                ' would discard an earlier item-type choice.
                If Not ComboCtrl.SelectComboByValue(cboTestMethod, Item.TestMethod) Then
                    worked = False
                    If Not ComboCtrl.SelectComboByValue(cboTestMethod, Params.Test_DefMethod) Then
                        If cboTestMethod.Items.Count > 0 Then cboTestMethod.SelectedIndex = 0
                    End If
                End If

                If Not ComboCtrl.SelectComboByValue(cboItemType, Item.ItemType) Then
                    worked = False
                    If Not ComboCtrl.SelectComboByValue(cboItemType, TestTypes.Single) Then
                        If cboItemType.Items.Count > 0 Then cboItemType.SelectedIndex = 0
                    End If
                End If

                ' Secondary and virtual IPs are loaded only for failover items, matching the
                ' fields cmdOK_Click saves.
                If Item.ItemType = TestTypes.Failover Then
                    txtSecondaryIP.Text = Item.SecondaryIP
                    txtVirtualIP.Text = Item.VirtualIP
                End If

                ' A port of 0 or less leaves the box blank rather than showing "0".
                If Item.Port > 0 Then
                    txtPort.Text = CStr(Item.Port)
                End If

            End If

            Return worked
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function SetupForSelectedDevType() As Boolean
        Try
            Dim worked As Boolean = True
            Dim DevTypeVal As Integer = -1

            ' The blank entry, or a type missing from m_DevTypes, falls back to the configured
            ' default method.
            Dim DevMethod As TestMethods = Params.Test_DefMethod

            If cboDevType.SelectedIndex >= 0 Then
                DevTypeVal = CType(cboDevType.SelectedItem, ItemForList).ItemVal
                If Not m_DevTypes Is Nothing AndAlso m_DevTypes.ContainsKey(DevTypeVal) Then
                    DevMethod = m_DevTypes(DevTypeVal).TestMethod
                End If
            End If

            ' A successful selection raises cboTestMethod's SelectionChanged event, so picking a
            ' device type also refreshes the item types and port field.
            If Not ComboCtrl.SelectComboByValue(cboTestMethod, DevMethod) Then
                worked = False
            End If

            Return worked

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function SetupForSelectedItemType() As Boolean
        Try
            Dim worked As Boolean = True

            Dim ItemTypeValue As Integer = GetSelectedItemTypeValue()

            ' Set First and second IP labels to be more explicit...
            lblPrimaryIP.Content = "* " & GetFirstIPDesc(ItemTypeValue) & ":"
            lblSecondaryIP.Content = "* " & GetSecondIPDesc(ItemTypeValue) & ":"

            ' Failover shows all three IPs and the MAC. A range shows two IPs without the MAC. Any
            ' other value, including 0 during a list rebuild, shows one IP and the MAC.
            Select Case ItemTypeValue
                Case TestTypes.Failover
                    ' show the second ip
                    lblSecondaryIP.Visibility = Windows.Visibility.Visible
                    txtSecondaryIP.Visibility = Windows.Visibility.Visible

                    ' show the virtual ip
                    lblVirtualIP.Visibility = Windows.Visibility.Visible
                    txtVirtualIP.Visibility = Windows.Visibility.Visible

                    ' Show MAC Address
                    lblMacAddress.Visibility = Windows.Visibility.Visible
                    txtMacAddress.Visibility = Windows.Visibility.Visible

                Case ADD_RANGE_VALUE
                    ' show the second ip
                    lblSecondaryIP.Visibility = Windows.Visibility.Visible
                    txtSecondaryIP.Visibility = Windows.Visibility.Visible

                    ' hide the virtual ip
                    lblVirtualIP.Visibility = Windows.Visibility.Collapsed
                    txtVirtualIP.Visibility = Windows.Visibility.Collapsed

                    ' Hide MAC Address
                    lblMacAddress.Visibility = Windows.Visibility.Collapsed
                    txtMacAddress.Visibility = Windows.Visibility.Collapsed

                Case Else
                    ' hide the second ip
                    lblSecondaryIP.Visibility = Windows.Visibility.Collapsed
                    txtSecondaryIP.Visibility = Windows.Visibility.Collapsed

                    ' hide the virtual ip
                    lblVirtualIP.Visibility = Windows.Visibility.Collapsed
                    txtVirtualIP.Visibility = Windows.Visibility.Collapsed

                    ' Show MAC Address
                    lblMacAddress.Visibility = Windows.Visibility.Visible
                    txtMacAddress.Visibility = Windows.Visibility.Visible
            End Select

            Return worked
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Function SetupForSelectedTestMethod() As Boolean
        Try
            Dim worked As Boolean = True
            Dim OldMethod As TestMethods = m_Method

            ' Fix the list of available item types to setup for this method...
            If Not FillItemTypeBox() Then worked = False

            ' Show/Hide "Port" Item(s) based on the selected test method
            Dim NewMethod As TestMethods = GetSelectedMethodTypeValue()
            m_Method = NewMethod

            If TestBase.MethodAllowsPort(NewMethod) Then
                ' show the port
                lblPort.Visibility = Windows.Visibility.Visible
                txtPort.Visibility = Windows.Visibility.Visible
            Else
                ' hide the port
                lblPort.Visibility = Windows.Visibility.Collapsed
                txtPort.Visibility = Windows.Visibility.Collapsed
            End If

            ' The default FirePanel port is managed only for real user changes between different
            ' methods, and only when a positive default is configured.
            If Not m_IgnoreClicks AndAlso OldMethod <> NewMethod AndAlso _
                    Params.FirePanel_DefPort > 0 Then

                If NewMethod = TestMethods.FirePanel Then
                    ' Switching to FirePanel fills the default port only if the box is empty, so a
                    ' port the user typed is kept.
                    If String.IsNullOrWhiteSpace(txtPort.Text) Then
                        txtPort.Text = Params.FirePanel_DefPort
                    End If

                ElseIf OldMethod = TestMethods.FirePanel Then
                    ' Switching away from FirePanel clears the port only if it still equals the
                    ' default. For example, if the default is P and the box shows P, it is
                    ' cleared, but any other number stays.
                    If IsDigitString(txtPort.Text) AndAlso CInt(txtPort.Text) = Params.FirePanel_DefPort Then
                        txtPort.Text = String.Empty
                    End If
                End If
            End If

            Return worked
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Checks run in a fixed order, and each is skipped once an error is set, so only the first
    ''' problem is reported. Valid fields are written back normalized, which cmdOK_Click then reads.
    ''' </summary>
    Private Function VerifyData(ItemTypeValue As Integer, TestMethodValue As Integer) As Boolean
        Dim returnValue As Boolean
        Dim ErrText As String = ""

        Try
            returnValue = False

            Dim Temp As String
            Dim Ip1 As String(), Ip2 As String()
            ' IpAddr(2) declares three slots, 0 to 2, for the first, second and virtual addresses.
            Dim IpAddr(2) As String

            If ErrText.Length = 0 AndAlso TestMethodValue = 0 Then
                ErrText = "A valid Test Method is required."
            End If

            If ErrText.Length = 0 AndAlso ItemTypeValue = 0 Then
                ErrText = "A valid Item Type is required."
            End If

            If ErrText.Length = 0 Then
                Temp = Trim(txtTitle.Text)
                If Temp.Length = 0 Then
                    ErrText = "A valid Title is required for this item."
                Else
                    txtTitle.Text = Temp
                End If
            End If

            If ErrText.Length = 0 Then
                txtDescription.Text = Trim(txtDescription.Text)
            End If

            ' Not for range type items
            If ErrText.Length = 0 AndAlso ItemTypeValue <> ADD_RANGE_VALUE Then
                ' The MAC is trimmed and upper-cased before validation. A blank MAC is allowed.
                Temp = Trim(UCase(txtMacAddress.Text))
                If Temp.Length = 0 Then
                    txtMacAddress.Text = ""
                Else
                    If ValidMacAddress(Temp) Then
                        txtMacAddress.Text = Temp
                    Else
                        ErrText = "Mac Address must be blank or in the format : 00-00-00-00-00-00"
                    End If
                End If
            End If

            If ErrText.Length = 0 Then
                Temp = Trim(txtPrimaryIP.Text)
                If Not ValidIP(Temp) Then
                    ErrText = "A valid " & GetFirstIPDesc(ItemTypeValue) & " is required."
                Else
                    IpAddr(0) = FixIP(Temp)
                    txtPrimaryIP.Text = IpAddr(0)
                End If
            End If

            ' Failover and Range have a secondary ip
            If ErrText.Length = 0 AndAlso (ItemTypeValue = TestTypes.Failover Or ItemTypeValue = ADD_RANGE_VALUE) Then
                Temp = Trim(txtSecondaryIP.Text)
                If Not ValidIP(Temp) Then
                    ErrText = "A valid " & GetSecondIPDesc(ItemTypeValue) & " is required."
                Else
                    IpAddr(1) = FixIP(Temp)
                    txtSecondaryIP.Text = IpAddr(1)
                End If
            End If

            ' Failover has a virtual ip
            If ErrText.Length = 0 AndAlso ItemTypeValue = TestTypes.Failover Then
                Temp = Trim(txtVirtualIP.Text)
                If Not ValidIP(Temp) Then
                    ErrText = "A valid Virtual IP address is required."
                Else
                    IpAddr(2) = FixIP(Temp)
                    txtVirtualIP.Text = IpAddr(2)
                End If
            End If

            ' Make sure Ip1, Ip2 and VIP are unique
            If ErrText.Length = 0 AndAlso ItemTypeValue = TestTypes.Failover AndAlso _
                        (IpAddr(0) = IpAddr(1) Or IpAddr(0) = IpAddr(2) Or IpAddr(1) = IpAddr(2)) Then
                ErrText = "Unique values are required for all IP addresses."
            End If

            ' Make sure that the Ranged IP's are on the same Subnet and in the correct order!
            If ErrText.Length = 0 AndAlso ItemTypeValue = ADD_RANGE_VALUE Then
                Ip1 = Split(IpAddr(0), ".")
                Ip2 = Split(IpAddr(1), ".")
                If Ip1(0) <> Ip2(0) Or Ip1(1) <> Ip2(1) Or Ip1(2) <> Ip2(2) Then
                    ErrText = "The Lower and Upper IP Address values must be on the same subnet."
                ElseIf CInt(Ip1(3)) >= CInt(Ip2(3)) Then
                    ErrText = "The Lower IP Address must come before the Upper IP Address."
                End If
            End If

            If ErrText.Length = 0 Then
                Dim Rng As PortRange = TestBase.MethodPortRange(CType(TestMethodValue, TestMethods))
                If Rng.HasRange Then
                    Temp = Trim(txtPort.Text)
                    If Rng.ValidPortString(Temp) Then
                        ' Rewriting through CInt removes leading zeros, so "0080" becomes "80".
                        txtPort.Text = CStr(CInt(Temp))
                    Else
                        ErrText = "A Port between " & Rng.MinPort & " and " & Rng.MaxPort & " is required."
                    End If
                End If
            End If

            ' Made it this far...
            If ErrText.Length = 0 Then
                returnValue = True
            End If

            Return returnValue

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            Return False
        Finally
            ' Finally runs on every exit, including the successful Return and the exception path.
            ' Any failure therefore shows exactly one message box, using a generic text when no
            ' specific error was set.
            If Not returnValue Then
                If ErrText.Length = 0 Then
                    ErrText = "The settings for this item could not be verified."
                End If

                MsgBox(ErrText, MsgBoxStyle.Exclamation, "Invalid Data")
            End If
        End Try
    End Function

End Class
