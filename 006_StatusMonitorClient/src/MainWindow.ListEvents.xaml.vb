' Handles the main list's keyboard, double-click and context-menu actions, passing delete and edit
' requests to DeleteSelectedItem and EditSelectedItem and sending disable and test-now requests
' through the proxy. The disable and test handlers share the m_Active flag, so a click that
' arrives while either request is pending is ignored. Both handlers show a wait cursor and repeat
' the proxy call until HandleProxyResult returns True. A small native helper registers a window
' message whose name depends on whether the client is remote.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Nortavio.TaskScheduler.SystemMonitor.Globals
Imports StatusMonitor.Client.Proxy
Imports System.Windows.Media.Animation

Partial Friend Class MainWindow
	Inherits Window

	Public Enum GroupTypes As Integer
		None
		DevType
		TestMethod
		Network
	End Enum

	Private Enum PortTypes As Integer
		None
		LocalUDP
		Remote
		Heartbeat
	End Enum

	Public Enum ViewStyles As Integer
		LargeIcons
		SmallIcons
		Switchboard
	End Enum

	Private Delegate Sub RefreshStatePropertyDelegate(ByVal PropertyName As String)
	Private Delegate Sub RefreshViewDelegate()
	Private Delegate Sub SetStatusMsgDelegate(ByVal msgStr As String)


#Region "Visual Basic Form Emulation"

#End Region '  Visual Basic Form Emulation



#Region "Form Event Handlers"


#End Region ' Form Event Handlers

#Region "UI Event Handlers"

    ''' <summary>
    ''' Exceptions are caught and traced here because an Async Sub handler has no caller to pass
    ''' them to.
    ''' </summary>
    Private Async Sub lstMain_KeyDown(sender As Object, e As KeyEventArgs) Handles lstMain.KeyDown
		Try
			Select Case e.Key
				Case Key.Delete
					' Handled is set before the await because the routed event finishes as soon as
					' the handler yields.
					e.Handled = True
					Await DeleteSelectedItem()

				Case Key.Enter
					e.Handled = True
					Await EditSelectedItem()
			End Select
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Async Sub lstMain_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstMain.MouseDoubleClick
		Try
			Dim ok As Boolean = True

			Try
				If e.OriginalSource Is Nothing Then
					ok = False
				Else
					'-- A double click on the IP address link in the listbox
					'   does not edit the item
					If e.OriginalSource.GetType = GetType(System.Windows.Documents.Run) Then
						Dim rf As Run = DirectCast(e.OriginalSource, Run)
						If rf.IsEnabled = True AndAlso StrComp(rf.Name, "DisplayIPLink", vbTextCompare) = 0 Then
							ok = False
						End If
					End If

					If ok Then
						Dim dep As DependencyObject = DirectCast(e.OriginalSource, DependencyObject)
						' Walks up from the clicked element until a ListBoxItem is found. Reaching
						' the ListBox or a ScrollBar first means the click was on empty space or
						' the scroll bar, such as double-clicking the thumb, so no edit happens.
						Do While ok AndAlso dep IsNot Nothing AndAlso Not (TypeOf dep Is ListBoxItem)
							dep = VisualTreeHelper.GetParent(dep)

							If TypeOf dep Is ListBox Or TypeOf dep Is ScrollBar Then
								ok = False
							End If
						Loop

						' Reaching the tree root without meeting an item also counts as a click
						' outside any item.
						If dep Is Nothing Then
							ok = False
						End If
					End If
				End If
			Catch ex As Exception
				' VisualTreeHelper.GetParent throws for elements that are not visuals, such as a
				' Run other than the IP link, so those double-clicks end here and do not edit.
				ok = False
			End Try

			If ok Then
				Await EditSelectedItem()
			Else
				' Marking the event handled stops the list from processing the rejected
				' double-click any further.
				e.Handled = True
			End If

		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Async Sub mnuDeleteItem_Click(sender As Object, e As RoutedEventArgs) Handles mnuDeleteItem.Click
		Try
			Await DeleteSelectedItem()
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Async Sub mnuDisableToggle_Click(sender As Object, e As RoutedEventArgs) Handles mnuDisableToggle.Click
		If m_Active = False Then
			Try
				m_Active = True

				Dim ok As Boolean
				' Tag holds the item's current disabled state, and the request asks for the
				' opposite state. Re-enabling skips the confirmation prompt.
				Dim disabled As Boolean = CBool(mnuDisableToggle.Tag)

				If lstMain.SelectedItem IsNot Nothing Then
					Dim id As String = CType(lstMain.SelectedItem, DataItems.TestClient).ItemID
					Dim di As DataItems.TestClient = m_State.GetItem(id)

					' The password is checked only when the item is still in m_State. A result
					' other than Valid ends the action without any message.
					If di IsNot Nothing AndAlso Await m_Proxy.CheckPasswordAsync(Me) = ProxySupport.PasswordResults.Valid Then
						Dim ans As MsgBoxResult
						If disabled Then
							ans = CType(MsgBoxResult.Yes, MsgBoxResult)
						Else
							ans = CType(
								MsgBox("Disable testing of the '" & di.Title & "' item?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Disable Item"), 
								MsgBoxResult)
						End If

						If ans = MsgBoxResult.Yes Then
							' ok starts False, so the call runs at least once and repeats until
							' HandleProxyResult accepts the result. Control states are refreshed
							' only when the call also reports success.
							Do Until ok
								Me.Cursor = System.Windows.Input.Cursors.Wait
								Dim obj = Await m_Proxy.SetItemDisabledAsync(id, Not disabled)

								ok = m_Proxy.HandleProxyResult(Me, obj)
								If ok And obj.Success = True Then
									SetMainControlStates()
								End If
							Loop
						End If
					End If
				End If
			Catch ex As Exception
				Trace.WriteLine(ex.ToString)
			Finally
				' The Finally block clears the busy flag and the cursor even after an exception,
				' so later clicks are accepted again.
				m_Active = False
				Me.Cursor = System.Windows.Input.Cursors.Arrow
			End Try
		End If
	End Sub

    Private Async Sub mnuEditItem_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditItem.Click
		Try
			Await EditSelectedItem()
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Async Sub mnuTestItemNow_Click(sender As Object, e As RoutedEventArgs) Handles mnuTestItemNow.Click
		If m_Active = False Then
			Try
				m_Active = True

				Dim ok As Boolean
				Dim itemID As String

				If lstMain.SelectedItem IsNot Nothing Then
					itemID = CType(lstMain.SelectedItem, DataItems.TestClient).ItemID

					' Retries the test request the same way until HandleProxyResult returns True.
					Do Until ok
						Me.Cursor = System.Windows.Input.Cursors.Wait
						Dim obj = Await m_Proxy.RunTestNowAsync(itemID)

						ok = m_Proxy.HandleProxyResult(Me, obj)
					Loop
				End If
			Catch ex As Exception
				Trace.WriteLine(ex.ToString)
			Finally
				m_Active = False
				Me.Cursor = System.Windows.Input.Cursors.Arrow
			End Try
		End If
	End Sub

#End Region ' UI Event Handlers

End Class

Friend Class NativeMethods
    ''' <summary>
    ''' &amp;HFFFF is the Win32 broadcast handle, so PostMessage with it reaches every top-level
    ''' window.
    ''' </summary>
    Public Const HWND_BROADCAST As Integer = &HFFFF
    <System.Runtime.InteropServices.DllImport("user32")> _
    Public Shared Function RegisterWindowMessage(ByVal message As String) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("user32")> _
    Public Shared Function PostMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' WM_SHOWME stays 0 until RegisterShowMeWindow runs. RegisterWindowMessage returns the same id
    ''' in every process for the same string, so the two names keep remote and local instances
    ''' apart.
    ''' </summary>
    Public Shared WM_SHOWME As Integer = 0

    Public Shared Sub RegisterShowMeWindow(ByVal IsRemote As Boolean)
        Try
            If IsRemote = True Then
                WM_SHOWME = RegisterWindowMessage("WM_VIP_STATUS_MONITOR_REMOTE_SHOWME")
			Else
				WM_SHOWME = RegisterWindowMessage("WM_VIP_STATUS_MONITOR_SHOWME")
			End If
		Catch ex As Exception
        End Try
    End Sub

End Class
