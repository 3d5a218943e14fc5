' Implements three window actions: deleting the selected test item, editing it through
' TestEntryWindow, and switching heartbeat testing on or off, each sent to the server through
' m_Proxy. All three share the m_Active flag, so an action started while another is running
' returns False at once, and each Finally block clears the flag and restores the arrow cursor.
' Each action first requires CheckPasswordAsync to return Valid, then gets confirmation, then
' repeats its proxy call until HandleProxyResult returns True. The Boolean result is True only
' when a call also reported Success.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Input
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports MonitorGlobals

Partial Class MainWindow
    Inherits System.Windows.Window

#Region "Private Methods (Command Functions)"
    ''' <summary>
    ''' Returns False for no selection, an item missing from m_State, a non-Valid password, a No
    ''' answer or an exception.
    ''' </summary>
    Private Async Function DeleteSelectedItem() As Task(Of Boolean)
        Dim blnResult As Boolean
        Dim blnItemDeleted As Boolean = False
        ' Guard against overlapping actions; the flag is set inside the Try so the Finally always
        ' clears it.
        If m_Active Then Return False
        Try
            m_Active = True
            If lstMain.SelectedItem IsNot Nothing Then
                ' The item is looked up again in m_State by its ItemID rather than used straight
                ' from the list, and a Nothing result ends the action quietly.
                Dim strItemID As String = DirectCast(lstMain.SelectedItem, TestClient).ItemID
                Dim ClientDev As TestClient = m_State.GetItem(strItemID)
                If ClientDev IsNot Nothing Then
                    Dim PasswordStatus As Proxy.ProxySupport.PasswordResults =
                        Await m_Proxy.CheckPasswordAsync(Me)

                    If PasswordStatus = ProxySupport.PasswordResults.Valid Then
                        If MsgBox("Delete '" & ClientDev.Title & "' from the list?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Delete Item") = MsgBoxResult.Yes Then
                            ' blnResult starts False, so the call runs at least once; a result
                            ' HandleProxyResult rejects is retried, while an accepted result with
                            ' Success False ends the loop without counting as deleted.
                            Do Until blnResult
                                Cursor = Cursors.Wait
                                Dim PResult As ProxyResult = Await m_Proxy.RemoveTestItemAsync(strItemID)
                                blnResult = m_Proxy.HandleProxyResult(Me, PResult)
                                If blnResult And PResult.Success Then
                                    blnItemDeleted = True
                                    ' Control states are refreshed only after a confirmed change.
                                    SetMainControlStates()
                                End If
                            Loop
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are traced and not rethrown, so the caller just sees the flag's value at
            ' that point.
            Trace.WriteLine(ex.ToString)
        Finally
            ' Resetting here means an exception cannot leave m_Active set and block every later
            ' action.
            m_Active = False
            Cursor = Cursors.Arrow
        End Try
        Return blnItemDeleted
    End Function

    Private Async Function EditSelectedItem() As Task(Of Boolean)
        Dim blnResult As Boolean
        Dim blnItemUpdated As Boolean = False
        Dim TestDialog As TestEntryWindow
        Dim ServerParams As ServerParams
        Dim EntryItem As TestClient
        If m_Active Then Return False
        Try
            m_Active = True
            If lstMain.SelectedItem IsNot Nothing Then
                Dim strItemID As String = DirectCast(lstMain.SelectedItem, TestClient).ItemID
                Dim ClientDev As TestClient = m_State.GetItem(strItemID)
                If ClientDev IsNot Nothing Then
                    Dim PasswordStatus As Proxy.ProxySupport.PasswordResults =
                        Await m_Proxy.CheckPasswordAsync(Me)

                    If PasswordStatus = ProxySupport.PasswordResults.Valid Then
                        ServerParams = m_State.GetServerParams()
                        TestDialog = New TestEntryWindow
                        TestDialog.Owner = Me
                        ' The dialog gets a list from CloneDeviceTypes and the current server
                        ' parameters, and what is sent afterwards is whatever EntryItem the dialog
                        ' holds when it closes.
                        TestDialog.DevTypes = CloneDeviceTypes()
                        TestDialog.Params = ServerParams
                        TestDialog.EntryItem = ClientDev
                        TestDialog.ShowDialog()
                        ' DialogResult is nullable; only an explicit True continues, so closing
                        ' the window (Nothing) or cancelling (False) sends nothing.
                        If TestDialog.DialogResult.HasValue Then
                            If TestDialog.DialogResult.Value Then
                                EntryItem = TestDialog.EntryItem
                                If EntryItem IsNot Nothing Then
                                    Do Until blnResult
                                        Cursor = Cursors.Wait
                                        Dim PResult As ProxyResult = Await m_Proxy.EditTestItemAsync(EntryItem)
                                        blnResult = m_Proxy.HandleProxyResult(Me, PResult)
                                        If blnResult And PResult.Success Then
                                            blnItemUpdated = True
                                            SetMainControlStates()
                                        End If
                                    Loop
                                End If
                            End If
                        End If
                        TestDialog = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Cursor = Cursors.Arrow
        End Try
        Return blnItemUpdated
    End Function

    ''' <summary>
    ''' Enabled goes unchanged to SetHeartbeatEnabledAsync; the result is True only when the server
    ''' reports success.
    ''' </summary>
    Private Async Function SetHeartbeatEnabled(Enabled As Boolean) As Task(Of Boolean)
        Dim blnResult As Boolean
        Dim blnComplete As Boolean = False
        Dim intResult As Integer
        If m_Active Then Return False
        Try
            m_Active = True
            Dim PasswordStatus As Proxy.ProxySupport.PasswordResults =
                Await m_Proxy.CheckPasswordAsync(Me)

            If PasswordStatus = ProxySupport.PasswordResults.Valid Then
                ' Enabling needs no prompt, so the answer is treated as Yes; only disabling asks.
                If Enabled Then
                    intResult = MsgBoxResult.Yes
                Else
                    ' DefaultButton2 makes No the default, so pressing Enter does not disable
                    ' testing.
                    intResult = MsgBox("Are you sure you want to disable Heartbeat Testing?", MsgBoxStyle.YesNo Or
                                        MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question,
                                        "Disable Heartbeat Testing")
                End If

                If intResult = MsgBoxResult.Yes Then
                    Do Until blnResult
                        Cursor = Cursors.Wait
                        Dim PResult As ProxyResult = Await m_Proxy.SetHeartbeatEnabledAsync(Enabled)
                        blnResult = m_Proxy.HandleProxyResult(Me, PResult)
                        ' Unlike delete and edit, a successful change here does not call
                        ' SetMainControlStates.
                        If blnResult And PResult.Success Then
                            blnComplete = True
                        End If
                    Loop
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Cursor = Cursors.Arrow
        End Try
        Return blnComplete
    End Function
#End Region

End Class
