Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports StatusMonitor.Client.Proxy

Imports StatusMonitor.Client.XMLTags

Imports StatusMonitor.Configuration
Imports StatusMonitor.DataItems
Imports StatusMonitor.Exceptions
Imports StatusMonitor.Settings

Partial Friend Class MainWindow
    Inherits Window

    ''<summary>Handles the Click event of the Add button</summary>
    ''<param name="sender">Event sender</param>
    ''<param name="e">Event arguments</param>
    Private Async Sub cmdAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdAdd.Click
        'Don't run another dialog if one is already open or if system is busy
        If Me.m_Active Then Return

        ' This is declared outside the Try so the Finally block can read it.
        Dim HBChanged As Boolean = False

        Try
            ' This is set inside the Try so the Finally always clears it, even if the password
            ' check or dialog throws.
            Me.m_Active = True

            'Deselect the currently selected item (if any)
            Me.lstMain.SelectedItem = Nothing

            Dim Passed As ProxySupport.PasswordResults = Await Me.m_Proxy.CheckPasswordAsync(Me)

            If Passed = ProxySupport.PasswordResults.Valid Then

                'Load current role settings
                Dim Params As ServerParams = Me.m_State.GetServerParams()
                Dim Window = New TestEntryWindow With {
                    .Owner = Me,
                    .DevTypes = CloneDeviceTypes(),
                    .Params = Params,
                    .EntryItem = Nothing
                }

                Window.ShowDialog()

                ' DialogResult is nullable, so a dialog closed without a result skips the add.
                If Window.DialogResult = True Then
                    Dim Item As TestClient = Window.EntryItem
                    Dim AddRange As Boolean = Window.AddRange
                    Dim UpperIP As String = Window.UpperIP
                    Dim EnableHB As Boolean = False

                    'If in standby mode, automatically enable heartbeat after OK is clicked
                    If Item IsNot Nothing Then
                        ' Heartbeat is turned on only for an enabled heartbeat item while the
                        ' heartbeat port is in Standby.
                        If Item.TestMethod = Enums.TestMethods.Heartbeat AndAlso Not Item.Disabled Then
                            If Me.m_State.HBState = Enums.PortStates.Standby Then
                                EnableHB = True
                            End If
                        End If

                        Dim Result As ProxyResult
                        Dim RetVal As Boolean

                        ' The add is resent while HandleProxyResult returns False, and the loop
                        ' ends once it returns True, whether or not Result.Success is set.
                        Do Until RetVal = True
                            Me.Cursor = Cursors.Wait

                            'Add whatever client(s) specified
                            If AddRange Then
                                ' Only the range call passes EnableHB; a single add sends the item
                                ' alone.
                                Result = Await Me.m_Proxy.AddTestItemRangeAsync(Item, UpperIP, EnableHB)
                            Else
                                Result = Await Me.m_Proxy.AddTestItemAsync(Item)
                            End If

                            RetVal = Me.m_Proxy.HandleProxyResult(Me, Result)

                            If (RetVal = True) And (Result.Success = True) Then
                                Try
                                    'If this is heartbeat item, wait for it to activate
                                    If EnableHB Then
                                        ' This pause gives the new heartbeat item time to activate
                                        ' before the state is synched and checked.
                                        Await Task.Delay(HB_ACTIVATE_DELAY)

                                        'Check if heartbeat turned on
                                        Using Synch As New Proxy.SynchSupport(Me.m_Proxy)
                                            ' HBChanged is set only when the synch succeeds and
                                            ' the heartbeat port now reports Active.
                                            If (Await Synch.RequestSynch(False, 0)) AndAlso (Me.m_State.HBState = Enums.PortStates.Active) Then
                                                HBChanged = True
                                            End If
                                        End Using
                                    End If

                                Catch ex As Exception
                                    ' A failed heartbeat check is only traced, because the add
                                    ' itself has already succeeded.
                                    Trace.WriteLine(ex.ToString())
                                Finally
                                    Me.SetMainControlStates()
                                End Try
                            End If
                        Loop
                    End If
                End If
                Window = Nothing
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        Finally
            Me.m_Active = False
            Me.Cursor = Cursors.Arrow
            ' The prompt runs only after m_Active is cleared and the cursor restored, and only if
            ' the heartbeat was seen to go active.
            If HBChanged Then
                Me.PromptToEnableHeartbeat()
            End If
        End Try
    End Sub

    ''<summary>Handles the Click event of the Convert button</summary>
    ''<param name="sender">Event sender</param>
    ''<param name="e">Event arguments</param>
    Private Async Sub cmdConvert_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdConvert.Click
        'Don't run another dialog if one is already open or if system is busy
        If Me.m_Active Then Return

        Try
            Me.m_Active = True

            'Check whether password is valid
            Dim Result As ProxySupport.PasswordResults = Await Me.m_Proxy.CheckPasswordAsync(Me)

            If Result = ProxySupport.PasswordResults.Valid Then

                'Show convert form
                Dim Params As ServerParams = Me.m_State.GetServerParams()
                Dim Window = New ConvertWindow With {
                    .Owner = Me,
                    .DevTypes = CloneDeviceTypes(),
                    .Params = Params,
                    .Proxy = Me.m_Proxy,
                    .StateManager = Me.m_State
                }
                Window.ShowDialog()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        Finally
            Me.m_Active = False
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    ''<summary>Handles the Click event of the Delete button</summary>
    ''<param name="sender">Event sender</param>
    ''<param name="e">Event arguments</param>
    Private Async Sub cmdDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdDelete.Click
        Try
            ' Errors are caught here because an Async Sub returns no task that a caller could
            ' observe.
            Await Me.DeleteSelectedItem()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''<summary>Handles the Click event of the Edit button</summary>
    ''<param name="sender">Event sender</param>
    ''<param name="e">Event arguments</param>
    Private Async Sub cmdEdit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdEdit.Click
        Try
            Await Me.EditSelectedItem()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

End Class
