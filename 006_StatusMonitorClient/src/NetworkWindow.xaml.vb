' Lets the user pick which network interface the monitor should use, either any interface or one
' specific entry from NetList, and sends a changed choice through Proxy. On load the list is bound
' and the first active entry is preselected. The two radio buttons pass the selection back and
' forth through m_LastSelected. While an OK request is awaited, m_Active blocks closing, Cancel
' and a second OK. NetList must be assigned before the window loads, and Proxy before OK sends a
' change.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports System.ComponentModel
Imports System.Windows.Input
Imports StatusMonitor
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.Settings

Partial Class NetworkWindow
    Inherits System.Windows.Window

#Region "Local Variables"
    ''' <summary>
    ''' True only while cmdOK_Click is awaiting the proxy; Closing, Cancel and OK all check it
    ''' before acting.
    ''' </summary>
    Private m_Active As Boolean
    ''' <summary>
    ''' ID of the interface marked active when the list loaded, or empty when none was; OK compares
    ''' the new choice with it to skip an unneeded call.
    ''' </summary>
    Private m_CurrentID As String = ""
    Private m_Proxy As ClientProxy
    ''' <summary>
    ''' Selection held aside while Any is checked, so that checking Specific again can restore it.
    ''' </summary>
    Private m_LastSelected As NetInterface = Nothing
    Private m_NetList As List(Of NetInterface)
#End Region

    ''' <summary>
    ''' Binding happens here, so NetList has to be set before the window is shown.
    ''' </summary>
    Private Sub NetworkWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            'Set the local variables
            m_Active = False
            'Load!
            LoadItems()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return
    End Sub

    Private Sub NetworkWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' Keeps the window open while the interface request is pending; the Finally in
            ' cmdOK_Click closes it afterwards when the change succeeded.
            If (m_Active) Then e.Cancel = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return
    End Sub

#Region "Shadow Properties"
    Public Property NetList As List(Of NetInterface)
        Get
            Return m_NetList
        End Get
        Set(ByVal value As List(Of NetInterface))
            m_NetList = value
        End Set
    End Property
    Public Property Proxy As ClientProxy
        Get
            Return m_Proxy
        End Get
        Set(ByVal value As ClientProxy)
            m_Proxy = value
        End Set
    End Property
#End Region

#Region "Window Buttons"

#Region "cmd[BTN]_Click"
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Try
            If (Not m_Active) Then Me.Close()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return
    End Sub
#End Region

#End Region

#Region "Interface Selection"

#Region "rb[BTN]_Checked"

    Private Sub rbAny_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbAny.Checked
        Try
            If (rbAny.IsChecked.GetValueOrDefault()) Then
                'Set the last selected item
                m_LastSelected = CType(lvItems.SelectedItem, NetInterface)
                'Clear the selected item
                lvItems.SelectedItem = Nothing
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub rbSpecific_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbSpecific.Checked
        Try
            ' Restores the selection saved by rbAny_Checked; the Finally then drops it, so a later
            ' switch cannot bring back an old entry.
            If (m_LastSelected IsNot Nothing) Then
                'Set the selected item (back) to the last seleted
                lvItems.SelectedItem = m_LastSelected
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            'Clear the last selected item
            m_LastSelected = Nothing
        End Try
    End Sub

#End Region

#End Region

    Private Function LoadItems() As Boolean
        Dim flgFound As Boolean = False
        Try
            LoadItems = True
            'Set the "Current ID" -> Nothing
            m_CurrentID = ""
            'Shut the ListBox up (avoid idle processing)
            lvItems.ItemsSource = Nothing
            lvItems.View = Nothing
            'Set the ListBox view to the Grid View
            lvItems.View = CType(FindResource("ItemsGridView"), System.Windows.Controls.ViewBase)
            'Set the data source
            lvItems.ItemsSource = m_NetList
            'Loop through the list
            If (lvItems.Items.Count > 0) Then
                ' Only the first item whose IsActive is true is selected and recorded; later
                ' active items are ignored.
                For Each item As NetInterface In lvItems.Items
                    If (item.IsActive) Then
                        'Set specific button
                        rbSpecific.IsChecked = True
                        'Set this item as selected
                        lvItems.SelectedItem = item
                        flgFound = True
                        'Set the "Curent ID" -> Value
                        m_CurrentID = item.ID
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LoadItems = False
            Trace.WriteLine(ex.ToString)
        Finally
            ' Runs even after an exception, so Any ends up checked whenever no active interface
            ' was selected.
            If (Not flgFound) Then rbAny.IsChecked = True
        End Try
        ' False only when an exception was caught during loading.
        Return LoadItems
    End Function

    Private Async Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        If (Not m_Active) Then
            Dim flgClose As Boolean
            Try
                'Set the "Active" variable
                m_Active = True
                'Selected item
                Dim strMessage As String = ""
                Dim strItem As String = ""
                Dim pr As ProxyResult
                Dim retry As Boolean
                ' With Any checked, strItem stays empty, and that empty ID is what gets sent to
                ' the proxy.
                If (rbSpecific.IsChecked) Then
                    If (lvItems.SelectedItem Is Nothing) Then
                        strMessage = "Please select the network interface that should be used."
                        MsgBox(strMessage, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Interface Required")
                    Else
                        strItem = CType(lvItems.SelectedItem, NetInterface).ID
                    End If
                End If
                If (strMessage.Length = 0) Then 'Nothing wrong - so far...
                    ' Example: the list loaded with active ID A1 and the user keeps that row, so
                    ' the IDs match and the window closes without a proxy call; Any with no active
                    ' interface likewise compares empty with empty.
                    If (StrComp(m_CurrentID, strItem, CompareMethod.Binary) = 0) Then
                        flgClose = True
                    Else
                        ' Repeats the call until HandleProxyResult returns True; the window closes
                        ' only when that True comes with a successful result, otherwise it stays
                        ' open for another try.
                        Do While (Not retry)
                            'Pointer wait
                            Me.Cursor = Cursors.Wait
                            'Set the interface
                            pr = Await m_Proxy.SetNetInterfaceAsync(strItem)
                            retry = m_Proxy.HandleProxyResult(Me, pr)
                            If (retry And pr.Success) Then
                                flgClose = True
                            End If
                        Loop
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                ' Cleared before Close, because the Closing handler cancels while m_Active is
                ' still True.
                m_Active = False
                'Pointer arrow
                Me.Cursor = Cursors.Arrow
                If (flgClose) Then Me.Close()
            End Try
        End If
        Return
    End Sub

End Class
