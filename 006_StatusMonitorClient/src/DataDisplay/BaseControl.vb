' Supplies WPF data-binding converters and small helpers that turn monitored device, port, test
' and fire panel data into icons, brushes, visibility, captions and group keys. Each Convert
' method catches its own exceptions and falls back to a fixed result, such as Collapsed, a default
' icon path, a black brush or a placeholder text, and every ConvertBack throws
' NotSupportedException. Several converters hold state that must be set from outside before
' bindings run: the device type dictionaries on SizeGroupConverter and DeviceTypeConverter, and
' the group set and ForceAll flag on GroupStateTrackConverter. ComboCtrl selects combo box entries
' built from ItemForList objects, whose ToString supplies the shown caption, and
' LockableToggleButton adds a bindable flag that stops clicks from toggling.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports StatusMonitor.Converters

Namespace DataDisplay

Friend Class ComboCtrl
	''
	''   Selects a combo item that matches with ItemValue and sets its index to SelIndex.
	''
	Public Shared Function SelectComboByValue(ByRef cbo1 As ComboBox, ItemValue As Integer) As Boolean
		' Delegates to the three-argument overload and discards the found index; the result is
		' True only when an item with a matching ItemVal was selected.
		Try
			Dim SelIndex As Integer
			Return SelectComboByValue(cbo1, ItemValue, SelIndex)
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return False
		End Try
	End Function
	''' <summary>
	''' Scans the items in order and selects the first ItemForList whose ItemVal equals ItemValue,
	''' reporting its position through SelIndex. Example: items with values 5, 7, 7 and ItemValue 7
	''' select index 1 and return True. An empty combo or no match leaves the current selection
	''' untouched, SelIndex at -1 and returns False.
	''' </summary>
	Public Shared Function SelectComboByValue(ByRef cbo1 As ComboBox, ItemValue As Integer, ByRef SelIndex As Integer) As Boolean
		Try
			Dim i As Integer
			Dim Result As Boolean = False
			' Reset before the scan so the caller sees -1 whenever no match is found or an
			' exception ends the search early.
			SelIndex = -1
			If cbo1.Items.Count > 0 Then
				For i = 0 To (cbo1.Items.Count - 1)
					' Every item scanned must be an ItemForList; any other item type makes the
					' cast throw, which the Catch turns into a False result with nothing newly
					' selected.
					If (ItemValue = CType(cbo1.Items.Item(i), ItemForList).ItemVal) Then
						cbo1.SelectedIndex = i
						SelIndex = i
						Result = True
						Exit For
					End If
				Next i
			End If
			Return Result
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return False
		End Try
	End Function
	''
	''   Selects a combo item that matches with ItemValue.
	''
	Public Shared Function SelectComboValue(ByRef cbo1 As ComboBox, ItemValue As Integer) As Boolean
		' Unlike SelectComboByValue, this compares against each item's text converted to an
		' integer, so it suits combos filled with numeric strings. Example: items "10", "20", "30"
		' and ItemValue 20 select index 1. With ItemForList items the text is ItemDesc, and any
		' non-numeric text reached before a match makes CInt throw, returning False.
		Try
			Dim i As Integer
			Dim Result As Boolean = False
			If cbo1.Items.Count > 0 Then
				For i = 0 To (cbo1.Items.Count - 1)
					If (ItemValue = CInt(cbo1.Items.Item(i).ToString)) Then
						cbo1.SelectedIndex = i
						Result = True
						Exit For
					End If
				Next i
			End If
			Return Result
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return False
		End Try
	End Function
End Class

Friend Class DetailsVisibleConverter
	Implements IValueConverter

	''' <summary>
	''' Shows the details area only for test methods that TestBase.MethodAllowsDetails accepts; a
	''' null value or one that cannot be cast to TestMethods yields Collapsed.
	''' </summary>
	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Try
			Dim RetVisible As Visibility = Visibility.Collapsed
			'
			If (value IsNot Nothing) Then
				If StatusMonitor.DataItems.TestBase.MethodAllowsDetails(CType(value, Enums.TestMethods)) Then
					RetVisible = Visibility.Visible
				End If
			End If
			'
			Return RetVisible
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return Visibility.Collapsed
		End Try
	End Function
	''' <summary>
	''' Every converter in this namespace is one-way; a two-way binding that pushes a value back
	''' through any of them raises this exception.
	''' </summary>
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class FirePanelStatesImageConverter
	Implements IValueConverter

	''' <summary>
	''' Returns a relative image path string rather than an image object, chosen from the fire panel
	''' state.
	''' </summary>
	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' The unknown icon is kept for a null value, a failed cast, or a state that matches none
		' of the checks below.
		Dim Icon16x16 As String = "Images/UnknownSmall.ico"
		'
		Try
			If (value IsNot Nothing) Then
				' The alarm, failure and warning checks run in that order, so a state accepted by
				' more than one predicate takes the icon of the first; only states rejected by all
				' three reach the Select Case.
				Dim state As Enums.FirePanelStates = CType(value, Enums.FirePanelStates)
				'
				If StatusMonitor.DataItems.TestBase.IsFirePanelAlarmState(state) Then
					Icon16x16 = "Images/AlarmSmall.ico"
				ElseIf StatusMonitor.DataItems.TestBase.IsFirePanelFailureState(state) Then
					Icon16x16 = "Images/FailureSmall.ico"
				ElseIf StatusMonitor.DataItems.TestBase.IsFirePanelWarningState(state) Then
					Icon16x16 = "Images/WarningSmall.ico"
				Else
					' Only Normal and UserDisabled have their own icons here; every other
					' remaining state keeps the unknown icon.
					Select Case (state)
						Case Enums.FirePanelStates.Normal
							Icon16x16 = "Images/NormalSmall.ico"
						Case Enums.FirePanelStates.UserDisabled
							Icon16x16 = "Images/DisabledSmall.ico"
					End Select
				End If
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
		'
		Return Icon16x16
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class FirePanelStatesTextConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Dim RetText As String = String.Empty
		'
		Try
			If (value IsNot Nothing) Then
				' The text comes from ValueConverters.FirePanelStateDesc, the same source used for
				' the fallback below.
				RetText = ValueConverters.FirePanelStateDesc(CType(value, Enums.FirePanelStates))
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		Finally
			' Runs after success or failure alike, so a null value, a cast exception or a blank
			' description all display the description of the Unknown state instead of an empty
			' string.
			If String.IsNullOrWhiteSpace(RetText) Then
				RetText = ValueConverters.FirePanelStateDesc(Enums.FirePanelStates.Unknown)
			End If
		End Try
		'
		Return RetText
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class LockableToggleButton
	Inherits ToggleButton

	''' <summary>
	''' Registered as a dependency property so styles, triggers and bindings can set it; it defaults
	''' to False, leaving the button behaving as a normal toggle.
	''' </summary>
	Public Shared ReadOnly LockToggleProperty As DependencyProperty = DependencyProperty.Register("LockToggle", GetType(Boolean), GetType(LockableToggleButton), New UIPropertyMetadata(False))
	'
	Public Property LockToggle As Boolean
		Get
			Return CBool(GetValue(LockToggleProperty))
		End Get
		Set(value As Boolean)
			SetValue(LockToggleProperty, value)
		End Set
	End Property
	'
	Protected Overrides Sub OnToggle()
		' ToggleButton calls OnToggle from its click handling to flip IsChecked; returning early
		' keeps the checked state unchanged on user clicks while locked. Setting IsChecked
		' directly from code or a binding does not pass through here and is not blocked.
		If (LockToggle) Then
			Exit Sub
		End If
		'
		MyBase.OnToggle()
	End Sub
End Class

Friend Class NetworkGroupConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' Items with no network group name are grouped under this caption.
		Dim RetText As String = "Miscellaneous"
		'
		Try
			If (value IsNot Nothing) Then
				' CStr throws for values that cannot convert to a string, and the Catch then keeps
				' the default; a blank or whitespace name also falls back to "Miscellaneous".
				If Not String.IsNullOrWhiteSpace(CStr(value)) Then
					RetText = value.ToString()
				End If
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
		'
		Return RetText
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class SizeGroupConverter
	Implements IMultiValueConverter

	''' <summary>
	''' When True, the key is built from the test method and the device type dictionary is ignored.
	''' </summary>
	Public Property UseTestMethod As Boolean = False
	''
	''   Reference device types for naming.
	''
	Private m_DevTypes As Dictionary(Of Integer, StatusMonitor.DataItems.DeviceType) = Nothing
	''' <summary>
	''' Must be assigned before bindings evaluate; while it is Nothing, every device-type-based
	''' result stays "SizeGroupMisc".
	''' </summary>
	Public Property DevTypes As Dictionary(Of Integer, StatusMonitor.DataItems.DeviceType)
		Get
			Return m_DevTypes
		End Get
		Set(value As Dictionary(Of Integer, StatusMonitor.DataItems.DeviceType))
			m_DevTypes = value
		End Set
	End Property

	''' <summary>
	''' Takes the device type number in values(0) and the test method number in values(1) and
	''' returns a group key string. Example: with UseTestMethod set and values (4, 3) it returns
	''' "SizeGroupMethod3"; without it, and with DevTypes holding key 4 with a non-blank
	''' Description, it returns "SizeGroupType4".
	''' </summary>
	Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
		' Returned unchanged for any rejected input and also when a conversion throws, since the
		' Catch swallows the error without logging.
		Dim RetText As String = "SizeGroupMisc"
		'
		Try
			If (values IsNot Nothing) Then
				If (values.Length >= 2) Then
					' Both values must be present and set; with fewer than two values, a null, or
					' DependencyProperty.UnsetValue while the binding is still resolving, the
					' default key is returned.
					If ((values(0) IsNot Nothing) And (values(1) IsNot Nothing)) Then
						If ((values(0) IsNot DependencyProperty.UnsetValue) And (values(1) IsNot DependencyProperty.UnsetValue)) Then
							Dim intCurDevTypeNum As Integer = CInt(values(0))
							Dim TestMethod As Integer = CInt(values(1))
							If (UseTestMethod) Then
								RetText = "SizeGroupMethod" & CStr(TestMethod)
							Else
								'
								' Negative one and negative two are reserved values. We
								'	test for both.
								'
								If ((intCurDevTypeNum >= 0) And (intCurDevTypeNum <> -1)) Then
									' Only non-negative type numbers reach this lookup, so the
									' reserved negative values map to "SizeGroupMisc", as do
									' numbers missing from DevTypes or whose Description is blank.
									If ((m_DevTypes IsNot Nothing) AndAlso (m_DevTypes.ContainsKey(intCurDevTypeNum))) Then
										If Not String.IsNullOrWhiteSpace(m_DevTypes(intCurDevTypeNum).Description) Then
											RetText = "SizeGroupType" & CStr(intCurDevTypeNum)
										End If
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		Catch ex As Exception
		End Try
		'
		Return RetText
	End Function
	Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class DeviceTypeConverter
	Implements IValueConverter

	''
	''   Reference device types for naming.
	''
	Private m_DevTypes As Dictionary(Of Integer, StatusMonitor.DataItems.DeviceType) = Nothing
	''' <summary>
	''' Uses the same lookup rules as SizeGroupConverter but returns the Description itself; it must
	''' be assigned before bindings evaluate or every value shows "Miscellaneous".
	''' </summary>
	Public Property DevTypes As Dictionary(Of Integer, StatusMonitor.DataItems.DeviceType)
		Get
			Return m_DevTypes
		End Get
		Set(value As Dictionary(Of Integer, StatusMonitor.DataItems.DeviceType))
			m_DevTypes = value
		End Set
	End Property

	''' <summary>
	''' CInt on a null value gives 0, so a missing value is looked up as type 0; a value that cannot
	''' convert throws and the Catch returns "Miscellaneous". Example: with DevTypes holding key 3
	''' whose Description is "Pump", a value of 3 shows "Pump" while -2 shows "Miscellaneous".
	''' </summary>
	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Dim RetText As String = "Miscellaneous"
		'
		Try
			'
			'	The value parameter is the data from the source object.
			'
			Dim intCurDevTypeNum As Integer = CInt(value)
			'
			' Negative one and negative two are reserved values. We
			'	test for both.
			'
			If ((intCurDevTypeNum >= 0) And (intCurDevTypeNum <> -1)) Then
				' Negative numbers never reach here; keys missing from the dictionary or with
				' blank descriptions keep the default text.
				If ((m_DevTypes IsNot Nothing) AndAlso (m_DevTypes.ContainsKey(intCurDevTypeNum))) Then
					If Not String.IsNullOrWhiteSpace(m_DevTypes(intCurDevTypeNum).Description) Then
						RetText = m_DevTypes(intCurDevTypeNum).Description
					End If
				End If
			End If
			'
			Return RetText
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return RetText
		End Try
	End Function

	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class DisplayIPUriConverter
	Implements IMultiValueConverter

	''' <summary>
	''' Builds an http Uri from the device address in values(0) only when values(1) equals 2 and the
	''' address passes Validation.ValidIPSyntax; in every other case, including unset inputs, it
	''' returns Nothing.
	''' </summary>
	Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
		Dim RetValue As System.Uri = Nothing
		'
		Try
			If (values IsNot Nothing) Then
				If (values.Length >= 2) Then
					If ((values(0) IsNot DependencyProperty.UnsetValue) And (values(1) IsNot DependencyProperty.UnsetValue)) Then
						' A non-numeric second value makes CInt throw, and the Catch also returns
						' Nothing.
						If (CInt(values(1)) = 2) Then
							Dim DeviceIP As String = CStr(values(0))
							If (StatusMonitor.Support.Validation.ValidIPSyntax(DeviceIP)) Then
								' The address is prefixed with the scheme exactly as given; no
								' port or path is added.
								RetValue = New Uri("http://" & DeviceIP)
							End If
						End If
					End If
				End If
			End If
			'
			Return RetValue
		Catch ex As Exception
			'
			Return Nothing
		End Try
	End Function
	Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class ExtSuperImageConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' The warning icon is the default, so an input state not listed below, a null value or a
		' failed cast shows as a warning rather than as unknown.
		Dim Icon16x16 As String = "Images/WarningSmall.ico"
		'
		Try
			If (value IsNot Nothing) Then
				Dim ExtState As StatusMonitor.DataItems.ExtSuperItem.InputStates = CType(value, StatusMonitor.DataItems.ExtSuperItem.InputStates)
				'
				Select Case (ExtState)
					Case StatusMonitor.DataItems.ExtSuperItem.InputStates.NotUsed
						Icon16x16 = "Images/DisabledSmall.ico"
					Case StatusMonitor.DataItems.ExtSuperItem.InputStates.Normal
						Icon16x16 = "Images/NormalSmall.ico"
					Case StatusMonitor.DataItems.ExtSuperItem.InputStates.Failure
						Icon16x16 = "Images/FailureSmall.ico"
				End Select
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
		'
		Return Icon16x16
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

''' <summary>
''' Tracks a set of network group names, stored in lower case so lookups ignore letter case, and
''' reports through Convert whether the bound group is in the set. The set and ForceAll are shared
''' by every binding using the same converter instance, so changes affect all of them the next time
''' they convert.
''' </summary>
Friend Class GroupStateTrackConverter
	Implements IValueConverter

	Private m_GroupNames As HashSet(Of String)
	'
	Public Property ForceAll As Boolean = False
	'
	Public Sub New()
		' Created here so the other members can use the set without checking it for Nothing; any
		' failure they hit is logged by their own Catch blocks.
		Try
			'
			' Create the HashSet.
			'
			m_GroupNames = New HashSet(Of String)
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
	End Sub
	''
	''   Returns the group count.
	''
	Public ReadOnly Property Count As Integer
		Get
			If (m_GroupNames Is Nothing) Then
				Return 0
			Else
				Return m_GroupNames.Count
			End If
		End Get
	End Property
	''
	''   Adds a group to the collection.
	''
	Public Sub AddGroup(GroupName As String)
		Try
			' Names are lowered before storing, so "LAN" and "lan" become one entry; null or blank
			' names are ignored.
			If Not String.IsNullOrWhiteSpace(GroupName) Then
				GroupName = GroupName.ToLower()
				If Not m_GroupNames.Contains(GroupName) Then
					m_GroupNames.Add(GroupName)
				End If
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
	End Sub
	''
	''   Checks to see if a group exists in the collection.
	''
	Public Function GroupExists(GroupName As String) As Boolean
		Try
			' A null or blank name skips the lookup and the function returns its default value,
			' False.
			If Not String.IsNullOrWhiteSpace(GroupName) Then
				GroupName = GroupName.ToLower()
				'
				Return (m_GroupNames.Contains(GroupName))
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
	End Function
	''
	''   Removes all groups from the collection.
	''
	Public Sub RemoveAll()
		Try
			' Clearing also turns ForceAll off; otherwise the next Convert calls would immediately
			' refill the set.
			ForceAll = False
			m_GroupNames.Clear()
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
	End Sub
	''
	''   Removes a group from the collection.
	''
	Public Sub RemoveGroup(GroupName As String)
		Try
			If Not String.IsNullOrWhiteSpace(GroupName) Then
				' ForceAll is turned off even when the name was not in the set, so removing any
				' group stops the automatic adding of groups.
				ForceAll = False
				GroupName = GroupName.ToLower()
				'
				m_GroupNames.Remove(GroupName)
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
	End Sub

	''
	''   Net group name is value.
	''		Invert flag is parameter.
	''
	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' Returns the strings "True" or "False", not Boolean values. Without the invert parameter,
		' a group in the set gives "False" and an absent group gives "True"; passing True as the
		' parameter swaps them. Example: after AddGroup("LAN"), Convert("Lan", ..., False) returns
		' "False".
		Try
			Dim NetGroup As String = CStr(value)
			' CBool accepts a Boolean or text such as "True"; a null parameter gives False, and
			' unconvertible text throws, which returns "False".
			Dim InvertResult As Boolean = CBool(parameter)
			'
			If (ForceAll) Then
				' With ForceAll on, every group passed in is added before the check, so each one
				' counts as present and the non-inverted result is "False".
				AddGroup(NetGroup)
			End If
			'
			Dim strResult As String
			If (GroupExists(NetGroup)) Then
				'
				' Need to return the 'true' value.
				'
				strResult = If(InvertResult, "True", "False")
			Else
				strResult = If(InvertResult, "False", "True")
			End If
			'
			Return strResult
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return "False"
		End Try
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

''' <summary>
''' Pairs an integer value with a caption for list and combo controls; ComboCtrl.SelectComboByValue
''' matches on ItemVal.
''' </summary>
Friend Class ItemForList
	'
	'	Defines the value of the element.
	'
	Public Property ItemVal As Integer = 0
	'
	'	Defines the the caption displayed in the list box
	'	for the value.
	'
	Public Property ItemDesc As String = ""
	'
	'	Free use...
	'
	Private _ItemTag As Object = Nothing
	Public Property ItemTag As Object
		Get
			Return _ItemTag
		End Get
		Set(value As Object)
			_ItemTag = value
		End Set
	End Property
	'
	Public Sub New(Value As Integer, Description As String)
		Try
			' Writes the backing fields of the auto-implemented properties directly.
			_ItemVal = Value
			_ItemDesc = Description
			_ItemTag = Nothing
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
	End Sub
	'
	Public Sub New(Value As Integer, Description As String, TagValue As Object)
		Try
			_ItemVal = Value
			_ItemDesc = Description
			_ItemTag = TagValue
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
		End Try
	End Sub
	''
	''   Returns the description value. Allows to override the control
	''		Used to simulate the MS list control.
	''
	Public Overrides Function ToString() As String
		' A control showing the object without a template or display path calls ToString, so the
		' caption appears instead of the type name; this is also the text SelectComboValue tries
		' to parse as a number.
		Return _ItemDesc
	End Function
End Class

Friend Class ItemTypeConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' Only 1 and 2 have names; any other number, a null value, or a value CInt cannot convert
		' shows "Unknown".
		Dim RetText As String = "Unknown"
		'
		Try
			If (value IsNot Nothing) Then
				Dim intCurDevTypeNum As Integer = CInt(value)
				Select Case intCurDevTypeNum
					Case 1
						RetText = "Single Device"
					Case 2
						RetText = "Failover System"
				End Select
			End If
			'
			Return RetText
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return RetText
		End Try
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class MonitorParamsVisibleConverter
	Implements IMultiValueConverter

	''' <summary>
	''' Visibility depends only on the test method in values(1); values(0) must be non-null and set,
	''' but its content is not examined. Unset values while the binding resolves, or a failed cast,
	''' give Collapsed.
	''' </summary>
	Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
		Try
			Dim RetVisible As Visibility = Visibility.Collapsed
			'
			If (values IsNot Nothing) Then
				If (values.Length >= 2) Then
					If (values(0) IsNot Nothing) Then
						If ((values(0) IsNot DependencyProperty.UnsetValue) And (values(1) IsNot DependencyProperty.UnsetValue)) Then
							If StatusMonitor.DataItems.TestBase.MethodAllowsMonitorParams(CType(values(1), Enums.TestMethods)) Then
								RetVisible = Visibility.Visible
							End If
						End If
					End If
				End If
			End If
			'
			Return RetVisible
		Catch ex As Exception
			Return Visibility.Collapsed
		End Try
	End Function
	Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class MustResetRelayColorConverter
	Implements IMultiValueConverter

	''' <summary>
	''' Three outcomes from two flags: a disabled test gives DarkGray whatever the reset flag;
	''' enabled with the reset flag set gives Crimson; enabled without it gives Black. Missing or
	''' unset inputs and conversion errors also give Black.
	''' </summary>
	Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
		Try
			Dim RetBrush As System.Windows.Media.SolidColorBrush = System.Windows.Media.Brushes.Black
			'
			If (values IsNot Nothing) Then
				If (values.Length >= 2) Then
					If ((values(0) IsNot DependencyProperty.UnsetValue) And (values(1) IsNot DependencyProperty.UnsetValue)) Then
						Dim TestEnabled As Boolean = CBool(values(0))
						Dim TestResetFlag As Boolean = CBool(values(1))
						'
						'	Set appropriate color for state.
						'
						If TestEnabled Then
							RetBrush = If(TestResetFlag, System.Windows.Media.Brushes.Crimson, System.Windows.Media.Brushes.Black)
						Else
							'
							'	Gray for test not enabled.
							'
							RetBrush = System.Windows.Media.Brushes.DarkGray
						End If
					End If
				End If
			End If
			'
			Return RetBrush
		Catch ex As Exception
			'
			'	Error!
			'
			Return System.Windows.Media.Brushes.Black
		End Try
	End Function
	Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class PortBackgroundConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' CType(Nothing, ...) yields the enum's zero value, so a null input is treated as
		' whichever state has the value zero.
		Dim PortState As Enums.PortStates = CType(Nothing, Enums.PortStates)
		Dim retBrush As System.Windows.Media.SolidColorBrush = System.Windows.Media.Brushes.WhiteSmoke
		'
		Try
			If (value IsNot Nothing) Then
				PortState = CType(value, Enums.PortStates)
			End If
			' States other than Normal, Failure and Warning keep WhiteSmoke, as do inputs whose
			' cast fails.
			Select Case (PortState)
				Case Enums.PortStates.Normal
					retBrush = System.Windows.Media.Brushes.PaleGreen
					' A new brush is created from the ARGB hex string on every call, so each
					' returned brush is a separate instance.
					retBrush = New System.Windows.Media.SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString("#FFCFFFC7"), System.Windows.Media.Color))

				Case Enums.PortStates.Failure
					retBrush = System.Windows.Media.Brushes.MistyRose
					retBrush = New System.Windows.Media.SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString("#FFFFD4D4"), System.Windows.Media.Color))

				Case Enums.PortStates.Warning
					retBrush = System.Windows.Media.Brushes.LightYellow
					retBrush = New System.Windows.Media.SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString("#FFFFFFD4"), System.Windows.Media.Color))
			End Select
		Catch ex As Exception
		End Try
		'
		Return retBrush
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class PortVisibleConverter
	Implements IValueConverter

	''' <summary>
	''' Follows DetailsVisibleConverter but asks TestBase.MethodAllowsPort; null or an uncastable
	''' value gives Collapsed.
	''' </summary>
	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Try
			Dim RetVisible As Visibility = Visibility.Collapsed
			'
			If (value IsNot Nothing) Then
				If StatusMonitor.DataItems.TestBase.MethodAllowsPort(CType(value, Enums.TestMethods)) Then
					RetVisible = Visibility.Visible
				End If
			End If
			'
			Return RetVisible
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return Visibility.Collapsed
		End Try
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

Friend Class BoolVisibleConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Try
			Dim RetVisible As Visibility = Visibility.Collapsed
			'
			If (value IsNot Nothing) Then
				' CBool also accepts numbers and text such as "True"; text it cannot convert
				' throws and ends as Collapsed.
				If CBool(value) Then
					RetVisible = Visibility.Visible
				End If
			End If
			'
			Return RetVisible
		Catch ex As Exception
			Trace.WriteLine(ex.ToString())
			'
			Return Visibility.Collapsed
		End Try
	End Function
	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException("This converter is for display only.")
	End Function
End Class

End Namespace
