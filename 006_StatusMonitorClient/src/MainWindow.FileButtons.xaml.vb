' Handles three main-window buttons: importing items from a CSV file, starting a new session, and
' opening a status configuration file. Each handler uses the shared m_Active flag to refuse to
' start while another handler runs, and checks the password through m_Proxy. It then sends its
' request through m_Proxy, repeating it until HandleProxyResult reports the reply handled. Import
' and open first validate the chosen file locally, and they ask the server to clear existing data
' when the heartbeat state is Closed or Ignore. After clearing, they request a synch and may
' prompt to enable the heartbeat once the Finally block has reset the UI.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports System.ServiceModel

Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports StatusMonitor.Validation
Imports StatusMonitor.Client.Proxy
Imports StatusMonitor.DataItems
Imports StatusMonitor.Support


#Disable Warning BC42105, BC42106, BC42353, BC42356

Partial Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Imports a CSV file through the server, refreshes the view and reports how many items were
    ''' added.
    ''' </summary>
    Private Async Sub cmdImport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdImport.Click

        Dim enumFileResult As ReadResults = 0
        ' Declared before the Try so the Finally block can read it and prompt for the heartbeat
        ' after the cursor and busy flag are reset.
        Dim blnEnableHB As Boolean

        ' Checked before entering the Try, because an Exit Sub inside it would run the Finally and
        ' clear the flag that the running handler still owns.
        If m_Active Then Exit Sub

        Try

            Dim strFilePath As String
            Dim blnImport As Boolean
            Dim strMessage As String

            Dim oPasswordResult As ProxySupport.PasswordResults
            Dim blnHandled As Boolean
            Dim blnDone As Boolean
            Dim blnClear As Boolean
            Dim Result As Boolean
            Dim ItemsAdded As Integer

            ' From here on, every exit path, including exceptions, passes through the Finally,
            ' which clears this flag and restores the arrow cursor.
            m_Active = True

            oPasswordResult = Await m_Proxy.CheckPasswordAsync(Me, True)
            ' Any password result other than Valid jumps to Finished with blnDone still False, so
            ' no message box is shown.
            If ProxySupport.PasswordResults.Valid <> oPasswordResult Then GoTo Finished

            Dim oFile As New Forms.OpenFileDialog
            oFile.Filter = "Comma Separated Value (.csv)|*.csv"
            oFile.Title = "Select File to Import"
            If oFile.ShowDialog <> Forms.DialogResult.OK Then GoTo Finished

            strFilePath = oFile.FileName
            ' A failed local check sets blnDone so that Finished shows the message matching this
            ' ReadResults value, and the server is never contacted.
            enumFileResult = FileValidation.ValidImportFile(strFilePath)
            If enumFileResult <> ReadResults.Valid Then
                blnDone = True
                GoTo Finished
            End If

            ' Reset so that the message chosen after Finished depends only on the FileResult the
            ' server returns.
            enumFileResult = 0

            ' Existing items are cleared on the server only when the heartbeat port is Closed or
            ' Ignore; otherwise the import adds to current data.
            blnImport = m_State.HBState = PortStates.Closed Or m_State.HBState = PortStates.Ignore
            If blnImport Then blnClear = True

            ' Each pass shows the wait cursor and resends the request; the loop ends only once
            ' HandleProxyResult returns True.
            Do

                Cursor = Cursors.Wait

                Dim oCancel As New CancellationTokenSource
                Dim oResult = Await m_Proxy.RequestOpenImportFileAsync(strFilePath, blnClear, oCancel.Token)

                blnHandled = m_Proxy.HandleProxyResult(Me, oResult)
                If blnHandled And oResult.Success Then

                    blnDone = True

                    If oResult.Item IsNot Nothing Then

                        Result = oResult.Item.Result
                        ItemsAdded = oResult.Item.ItemsAdded
                        enumFileResult = oResult.Item.FileResult

                        ' Only a clearing import that added at least one item waits
                        ' HB_ACTIVATE_DELAY and then requests a synch; a successful synch while
                        ' the heartbeat state is Ignore queues the heartbeat prompt.
                        If blnClear And ItemsAdded > 0 Then

                            Await Task.Delay(HB_ACTIVATE_DELAY)

                            Using oSynchSupport As New SynchSupport(m_Proxy)

                                Dim blnSynchResult = Await oSynchSupport.RequestSynch(False, 0)
                                If blnSynchResult Then
                                    If m_State.HBState = PortStates.Ignore Then blnEnableHB = True
                                End If

                            End Using

                        End If

                    End If

                End If

            Loop Until blnHandled

' Reached both by falling out of the request loop and by the GoTo jumps from the early exits
' above.
Finished:

            If blnDone Then

                Select Case enumFileResult

                    Case ReadResults.Valid

                        ' update controls and reload view
                        SetMainControlStates()
                        RefreshView()

                        ' prepare messages
                        Dim strItems As String
                        ' For example, ItemsAdded = 3 gives "3 new items were added."
                        If ItemsAdded = 0 Then
                            strItems = "No new items were added."
                        ElseIf ItemsAdded = 1 Then
                            strItems = "1 new item was added."
                        Else
                            strItems = ItemsAdded & " new items were added."
                        End If

                        ' Result is the server's overall success flag; when it is False, the item
                        ' count is still reported if any items were added.
                        If Result Then
                            strMessage = "Complete : " & strItems
                            MsgBox(strMessage, vbOKOnly + vbInformation, "Import Complete")

                        Else
                            If ItemsAdded <= 0 Then
                                strMessage = "Errors occurred during the import."
                            Else
                                strMessage = "Errors occurred, but " & strItems
                            End If
                            MsgBox(strMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Import Error")

                        End If

                        ' Queues the heartbeat prompt for a clearing import that added items even
                        ' when the synch above failed, as long as the heartbeat state is Ignore.
                        If blnImport And ItemsAdded > 0 And Not blnEnableHB Then
                            If m_State.HBState = PortStates.Ignore Then blnEnableHB = True
                        End If

                    Case ReadResults.MissingFile
                        strMessage = "The selected file could not be found."
                        MsgBox(strMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Missing File")

                    Case ReadResults.InvalidFile
                        strMessage = "The selected file is invalid or corrupt."
                        MsgBox(strMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Invalid File")

                    Case ReadResults.VersionError
                        strMessage = "The selected file requires a newer version of the application."
                        MsgBox(strMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Invalid Version")

                    Case Else
                        strMessage = "Errors occurred and the selected file could not be imported."
                        MsgBox(strMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "File Error")

                End Select

            End If

        Catch ex As Exception
            ' Exceptions are only written to the trace output; the user sees no message, but the
            ' Finally still resets the UI.
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Cursor = Cursors.Arrow
            ' Runs after m_Active is cleared, so the prompt does not block the other buttons
            ' through the busy flag.
            If blnEnableHB Then
                PromptToEnableHeartbeat()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Confirms with the user, then asks the server for a new session and resets the local view
    ''' state when it succeeds.
    ''' </summary>
    Private Async Sub cmdNew_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdNew.Click

        ' Placed outside the Try for the same reason as in cmdImport_Click: it must not clear
        ' another handler's busy flag.
        If m_Active Then Exit Sub

        Try

            Const strMessage As String = "Delete all items and start a new session?"
            Const strTitle As String = "New Session"
            ' DefaultButton2 makes No the default, so pressing Enter does not delete the items.
            Dim enumButtons = MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Exclamation

            Dim oPasswordResult As ProxySupport.PasswordResults
            Dim blnHandled As Boolean

            m_Active = True

            oPasswordResult = Await m_Proxy.CheckPasswordAsync(Me, True)
            ' Exit Sub inside the Try still runs the Finally, so m_Active is cleared on a bad
            ' password or a declined prompt.
            If ProxySupport.PasswordResults.Valid <> oPasswordResult Then Exit Sub

            If MsgBox(strMessage, enumButtons, strTitle) <> MsgBoxResult.Yes Then Exit Sub

            ' The request repeats until HandleProxyResult reports it handled; local state is reset
            ' only if the server also reports success.
            Do

                Cursor = Cursors.Wait

                Dim oResult = Await m_Proxy.CreateNewSessionAsync()
                blnHandled = m_Proxy.HandleProxyResult(Me, oResult)
                If blnHandled And oResult.Success Then

                    ' clear persistent state
                    ClearCollapsedGroups()
                    ' update controls
                    SetMainControlStates()
                    ' reset filters
                    InitializeFilter(True, True, True)

                End If

            Loop Until blnHandled

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Cursor = Cursors.Arrow
        End Try

    End Sub
    ''' <summary>
    ''' Loads a status configuration (.ini) file on the server and rebuilds the view and filters
    ''' from it.
    ''' </summary>
    Private Async Sub cmdOpen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdOpen.Click

        Dim enumFileResult As ReadResults = 0
        Dim blnEnableHB As Boolean

        If m_Active Then Exit Sub

        Try

            Dim strFilePath As String
            Dim blnImport As Boolean
            Dim blnHandled As Boolean
            Dim blnDone As Boolean
            Dim blnClear As Boolean
            Dim Params As ServerParams

            Dim oPasswordResult As ProxySupport.PasswordResults

            m_Active = True

            oPasswordResult = Await m_Proxy.CheckPasswordAsync(Me, True)
            If ProxySupport.PasswordResults.Valid <> oPasswordResult Then GoTo Finished

            Dim oFile As New Forms.OpenFileDialog
            oFile.Filter = "Status Monitor Files (.ini)|*.ini"
            oFile.Title = "Open File"
            If oFile.ShowDialog <> Forms.DialogResult.OK Then GoTo Finished

            strFilePath = oFile.FileName

            ' The local check validates the file against the current server parameters held in
            ' m_State.
            Params = m_State.GetServerParams
            enumFileResult = FileValidation.ValidStatusFile(strFilePath, Params)
            If enumFileResult <> ReadResults.Valid Then
                blnDone = True
                GoTo Finished
            End If

            enumFileResult = 0

            blnImport = m_State.HBState = PortStates.Closed Or m_State.HBState = PortStates.Ignore
            ' As with import, the server clears existing data only when the heartbeat port is
            ' Closed or Ignore.
            If blnImport Then blnClear = True

            Do
                Cursor = Cursors.Wait

                Dim oCancel As New CancellationTokenSource
                Dim oResult = Await m_Proxy.RequestOpenConfigFileAsync(strFilePath, blnClear, oCancel.Token)

                blnHandled = m_Proxy.HandleProxyResult(Me, oResult)
                If blnHandled And oResult.Success Then

                    blnDone = True

                    ' Unlike import, FileResult is read only when the server also reports Result
                    ' as True; otherwise enumFileResult stays at its reset value.
                    If oResult.Item IsNot Nothing AndAlso oResult.Item.Result Then

                        enumFileResult = oResult.Item.FileResult

                        ' The synch is requested only after a clearing open that the server
                        ' reports as Valid, and it passes True as its first argument where import
                        ' passes False.
                        If blnClear And enumFileResult = ReadResults.Valid Then

                            Await Task.Delay(HB_ACTIVATE_DELAY)

                            Using oSynchSupport As New SynchSupport(m_Proxy)

                                Dim blnSynchResult = Await oSynchSupport.RequestSynch(True, 0)
                                If blnSynchResult Then
                                    If m_State.HBState = PortStates.Ignore Then blnEnableHB = True
                                End If

                            End Using

                        End If

                    End If

                End If

            Loop Until blnHandled

Finished:

            If blnDone Then

                Select Case enumFileResult

                    ' A successful open shows no message box; it resets collapsed groups and
                    ' reinitializes all filters instead of calling RefreshView.
                    Case ReadResults.Valid

                        ' clear persistent state
                        ClearCollapsedGroups()
                        ' update controls
                        SetMainControlStates()
                        ' reload based on config filters
                        InitializeFilter(True, True, True)

                    Case ReadResults.MissingFile
                        MsgBox("The selected file could not be found.", vbOKOnly + vbExclamation, "Missing File")
                    Case ReadResults.InvalidFile
                        MsgBox("The selected file is invalid or corrupt.", vbOKOnly + vbExclamation, "Invalid File")
                    Case ReadResults.VersionError
                        MsgBox("The selected file requires a newer version of the application.", vbOKOnly + vbExclamation, "Invalid Version")
                    Case Else
                        MsgBox("Errors occurred and the selected file could not be opened.", vbOKOnly + vbExclamation, "File Error")

                End Select

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_Active = False
            Cursor = Cursors.Arrow
            ' A successful synch while the heartbeat state is Ignore leads here, after the busy
            ' flag and cursor have been reset.
            If blnEnableHB Then
                PromptToEnableHeartbeat()
            End If
        End Try

    End Sub

End Class
