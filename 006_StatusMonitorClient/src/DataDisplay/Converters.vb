Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Imports DataItems = StatusMonitor.DataItems
Imports SMConv = StatusMonitor.Converters

Namespace DataDisplay

    Friend Class RemoteArgsConverter
        Implements IMultiValueConverter

        ''' <summary>
        ''' Expected order is port state, audible alarm count, remote alarm count. Missing trailing
        ''' values keep their defaults.
        ''' </summary>
        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Dim RetVal As Object = Nothing
            Dim Prop As String = ""
            Dim AudibleAlarms As Integer = 0
            Dim RemoteAlarms As Integer = 0
            ' Nothing gives the enum's zero member. A missing or unset port state is therefore
            ' treated as that member, not as "no state".
            Dim PortState As Enums.PortStates = Nothing
            Dim RemotePortVisibility As Visibility = Visibility.Collapsed
            Dim PortAlarmBrush As SolidColorBrush = Brushes.DarkGray

            Try
                If parameter IsNot Nothing Then
                    Prop = CType(parameter, String)
                End If
                ' This inner Try keeps a bad cast from skipping the state logic below. Values read
                ' before the failing one keep their converted values, and later ones keep their
                ' defaults.
                Try
                    If values IsNot Nothing Then
                        Dim MaxIndex As Integer = values.GetUpperBound(0)
                        ' WPF passes DependencyProperty.UnsetValue for a binding that has not
                        ' resolved yet. Casting it would throw, so such values are skipped and the
                        ' defaults above stay in force.
                        If MaxIndex >= 0 AndAlso values(0) IsNot Nothing AndAlso Not values(0) Is DependencyProperty.UnsetValue Then PortState = CType(values(0), Enums.PortStates)
                        If MaxIndex >= 1 AndAlso values(1) IsNot Nothing AndAlso Not values(1) Is DependencyProperty.UnsetValue Then AudibleAlarms = CType(values(1), Integer)
                        If MaxIndex >= 2 AndAlso values(2) IsNot Nothing AndAlso Not values(2) Is DependencyProperty.UnsetValue Then RemoteAlarms = CType(values(2), Integer)
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                End Try

                ' Only AllClear and Alarming can show the remote port, and only while there are
                ' audible alarms. Magenta is used only for AllClear with remote alarms. Every
                ' other state stays Collapsed and DarkGray.
                Select Case PortState
                    Case Enums.PortStates.AllClear
                        If AudibleAlarms > 0 Then
                            RemotePortVisibility = Visibility.Visible
                        End If
                        If RemoteAlarms > 0 Then
                            PortAlarmBrush = Brushes.Magenta
                        End If
                    Case Enums.PortStates.Alarming
                        If AudibleAlarms > 0 Then
                            RemotePortVisibility = Visibility.Visible
                        End If
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Select Case Prop
                ' DependencyProperty.ToString returns the property name, so the ConverterParameter
                ' must be the plain name "BorderBrush" or "Visibility"; any other parameter, or
                ' none, makes the converter return Nothing.
                Case Border.BorderBrushProperty.ToString
                    RetVal = PortAlarmBrush
                Case UIElement.VisibilityProperty.ToString
                    RetVal = RemotePortVisibility
            End Select

            Return RetVal
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            ' These bindings must be one-way. A two-way binding would call this and throw.
            Throw New NotSupportedException("This converter is for display only.")
        End Function
    End Class

    ''' <summary>Returns <c><see cref="Visibility.Visible">Visible</see></c> if the value is <c>Not Nothing AndAlso Trim(value.ToString.Length > 0)</c>; otherwise <c><see cref="System.Windows.Visibility.Collapsed">Collapsed</see></c>.</summary>
    Friend Class StringVisibleConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Try
                Dim RetVal As Visibility = Visibility.Collapsed
                ' Whitespace-only text counts as empty. A value that CStr cannot convert throws,
                ' and the Catch returns Collapsed.
                If value IsNot Nothing AndAlso Trim(CStr(value)).Length > 0 Then RetVal = Visibility.Visible
                Return RetVal
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return Visibility.Collapsed
            End Try
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException("This converter is for display only.")
        End Function
    End Class

    ''' <summary>Used to determine which Test Items are visible on the display.</summary>
    Friend Class TestItemFilter

        ''' <summary>
        ''' States the user chose to hide. A state is hidden only if it is in this set and not in
        ''' m_Required.
        ''' </summary>
        Private m_Hidden As HashSet(Of Enums.TestStates)
        Private m_Required As HashSet(Of Enums.TestStates)

        ''' <summary>Creates an instance of the filter class indicating that no filters are required.</summary>
        Public Sub New()
            ' Nothing makes the constructor create an empty required set, so every state can be
            ' hidden.
            Me.New(Nothing)
        End Sub

        ''' <summary>Creates an instance of the filter class.</summary>
        ''' <param name="RequiredStates">States that must always be visible or that are visible by default may never be hidden by the user.</param>
        Public Sub New(ByVal RequiredStates As HashSet(Of Enums.TestStates))
            m_Hidden = New HashSet(Of Enums.TestStates)
            If RequiredStates Is Nothing Then
                m_Required = New HashSet(Of Enums.TestStates)
            Else
                ' The caller's set is kept as is, not copied, so later changes to it by the caller
                ' change which states are required.
                m_Required = RequiredStates
            End If
        End Sub

        ''' <summary>Checks whether there are any test states that may be hidden by the user but are currently hidden.</summary>
        Public Function AnyHiddenStates() As Boolean
            Try
                If m_Hidden IsNot Nothing AndAlso m_Hidden.Count > 0 Then
                    ' Hidden entries that are also required are ignored. Such a set counts as
                    ' having nothing hidden, and the function returns False.
                    For Each Value As Enums.TestStates In m_Hidden
                        If Not StateIsRequired(Value) Then
                            Return True
                        End If
                    Next
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>Clears the list of hidden <c><see cref="TestStates">TestStates</see></c>.</summary>
        ''' <returns>True if the operation succeeds; otherwise false.</returns>
        ''' <remarks>This function <em>ONLY</em> causes a <c><see cref="System.Windows.Data.CollectionView.Filter">CollectionView.Filter</see></c> event to re-evaluate the 
        ''' visibility of the <c><see cref="T:StatusMonitor.DataItems.Measurement">Measurement</see></c> objects.  See 
        ''' <c><see cref="T:StatusMonitor.Client.ViewModels.DataViewModels">DataViewModels</see></c> for more information</remarks>
        Public Function ClearAll() As Boolean
            Try
                ' Only the user's hidden choices are cleared. Required states are not touched.
                If m_Hidden IsNot Nothing Then m_Hidden.Clear()
                Return True
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

        ''' <summary>Adds a status to the hidden collection.</summary>
        ''' <param name="Status"><c><see cref="TestStates">TestStates</see></c> to add.</param>
        ''' <returns>True if the status is in the hidden collection; false if the operation fails or the status must always be visible.</returns>
        ''' <remarks>This function <em>ONLY</em> causes a <c><see cref="System.Windows.Data.CollectionView.Filter">CollectionView.Filter</see></c> event to re-evaluate the 
        ''' visibility of the <c><see cref="T:StatusMonitor.DataItems.Measurement">Measurement</see></c> objects.  See 
        ''' <c><see cref="T:StatusMonitor.Client.ViewModels.DataViewModels">DataViewModels</see></c> for more information</remarks>
        Public Function HideState(ByVal Status As Enums.TestStates) As Boolean

            Try
                If m_Hidden Is Nothing Then
                    m_Hidden = New HashSet(Of Enums.TestStates)
                End If

                ' A required state is never kept in the hidden set. The call falls through and
                ' returns False, which tells the caller the state cannot be hidden.
                If StateIsRequired(Status) Then     'Must always be visible; remove from collection if it's there
                    m_Hidden.Remove(Status)
                ElseIf m_Hidden.Contains(Status) Then       'Already in the collection; no action needed
                    Return True
                ElseIf m_Hidden.Add(Status) Then
                    Return True
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>Checks whether a specified item should be visible on the view.</summary>
        ''' <param name="Item">The item to check for visibility.</param>
        ''' <returns>True if the item should be visible; otherwise false.</returns>
        Public Function IsVisible(ByVal Item As Object) As Boolean
            Try
                ' A Nothing item falls through to the default False and is not shown.
                If Item IsNot Nothing Then
                    Dim MeasItem As DataItems.TestClient = CType(Item, DataItems.TestClient)
                    ' A failed cast to TestClient is caught below, and the function then returns
                    ' False. Items of any other type are hidden, not shown.
                    If Not StateIsHidden(MeasItem.Status) Then      'The only time an item should not be visible is when its status is hidden, and its status cannot be required
                        Return True
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>Removes a <c><see cref="StatusMonitor.DataItems.Measurement">Measurement</see></c> status from the hidden collection.</summary>
        ''' <param name="Status"><c><see cref="TestStates">TestStates</see></c> to remove.</param>
        ''' <returns>True if the operation succeeds; otherwise false.</returns>
        ''' <remarks>This function <em>ONLY</em> causes a <c><see cref="System.Windows.Data.CollectionView.Filter">CollectionView.Filter</see></c> event to re-evaluate the 
        ''' visibility of the <c><see cref="T:StatusMonitor.DataItems.Measurement">Measurement</see></c> objects.  See 
        ''' <c><see cref="T:StatusMonitor.Client.ViewModels.DataViewModels">DataViewModels</see></c> for more information</remarks>
        Public Function ShowState(ByVal Status As Enums.TestStates) As Boolean
            Try
                If m_Hidden IsNot Nothing Then
                    ' Removing a state that is not hidden is not an error, so True is still
                    ' returned.
                    m_Hidden.Remove(Status)
                End If
                Return True
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

        ''' <summary>Checks whether a <c><see cref="StatusMonitor.DataItems.Measurement">Measurement</see></c> status is hidden.</summary>
        ''' <param name="Status"><c><see cref="TestStates">TestStates</see></c> to check.</param>
        ''' <returns>True if hidden; otherwise false.</returns>
        Public Function StateIsHidden(ByVal Status As Enums.TestStates) As Boolean
            Try
                ' Required is checked again here so a state that became required after it was
                ' hidden still shows.
                If m_Hidden IsNot Nothing AndAlso m_Hidden.Contains(Status) AndAlso Not StateIsRequired(Status) Then
                    Return True
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>Checks whether a <c><see cref="StatusMonitor.DataItems.Measurement">Measurement</see></c> status is always visible.</summary>
        ''' <param name="Status"><c><see cref="TestStates">TestStates</see></c> to check.</param>
        ''' <returns>True if visible; otherwise false.</returns>
        Public Function StateIsRequired(ByVal Status As Enums.TestStates) As Boolean
            Try
                If m_Required IsNot Nothing AndAlso m_Required.Contains(Status) Then
                    Return True
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

    End Class

    Friend Class TestMethodConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim RetVal As String = "None"
            Try
                If value IsNot Nothing Then
                    ' Nothing shows "None". The same text is returned if the cast or lookup
                    ' throws.
                    RetVal = SMConv.ValueConverters.TestMethodDesc(CType(value, Enums.TestMethods))
                End If
                Return RetVal
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return RetVal
            End Try
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException("This converter is for display only.")
        End Function
    End Class

    Friend Class TestMethodWebConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim Val As Boolean = False
            Try
                ' Only the value 2 gives True. Nothing, any other number, or a value that cannot
                ' convert to Integer gives False.
                If value IsNot Nothing AndAlso CType(value, Integer) = 2 Then
                    Val = True
                End If
                Return Val
            Catch ex As Exception
                Trace.WriteLine(ex.ToString())
                Return Val
            End Try
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException("This converter is for display only.")
        End Function
    End Class

#Region "Port Converters"
    Friend Class PortForegroundConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim PortState As Enums.PortStates = Nothing
            Dim RetVal As SolidColorBrush = Brushes.DarkGray

            Try
                ' Nothing leaves the enum's zero member in PortState, so it gets whatever colour
                ' that member maps to.
                If value IsNot Nothing Then PortState = CType(value, Enums.PortStates)

                ' Any state not listed here keeps DarkGray.
                Select Case PortState
                    Case Enums.PortStates.AllClear
                        RetVal = Brushes.DarkGreen
                    Case Enums.PortStates.Alarming
                        RetVal = Brushes.Red
                    Case Enums.PortStates.Disconnected
                        RetVal = Brushes.Red
                End Select
            Catch ex As Exception

            End Try

            Return RetVal
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException("This converter is for display only.")
        End Function


    End Class

#End Region

End Namespace
