Imports System.Threading
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.Support

Imports MQTTnet
Imports MQTTnet.Extensions.ManagedClient
Imports MQTTnet.Client.Options
Imports MQTTnet.Implementations
Imports MQTTnet.Adapter
Imports MQTTnet.Client
Imports MQTTnet.Extensions
Imports MQTTnet.Client.Connecting
Imports MQTTnet.Client.Disconnecting
Imports MQTTnet.Client.Publishing

Friend Class MQTTManager
    Implements IDisposable

    ''' <summary>
    ''' Delay between the managed client's reconnect attempts.
    ''' </summary>
    Private Const AUTO_RECONNECT_SECS As Integer = 10
    ''' <summary>
    ''' Limit of the managed client's own pending queue, separate from m_MsgQueue.
    ''' </summary>
    Private Const MAX_PENDING_MESSAGES As Integer = 1000
    Private Const QOS_LEVEL As MQTTnet.Protocol.MqttQualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.ExactlyOnce

    Public Delegate Sub SendMessageCompleteEventHandler(ByVal sender As Object, ByVal e As SendMQTTResult)
    Private Class TaskTracker
        Public Property TaskItem As System.Threading.Tasks.Task
        Public Property CancelToken As System.Threading.CancellationTokenSource
    End Class

    Friend Class BaseMQTTMsg

        Private m_MessageID As String = ""

        Public Sub New()
            MyClass.New(String.Empty)
        End Sub
        Public Sub New(MsgID As String)

            Dim tempGuid As Guid

            ' An ID is kept only if it parses as a GUID. Empty or any other text, such as "abc",
            ' gets a new lower-case GUID.
            If Guid.TryParse(MsgID, tempGuid) Then
                m_MessageID = MsgID
            Else
                m_MessageID = Guid.NewGuid.ToString.ToLower
            End If
        End Sub
        Public ReadOnly Property MessageID As String
            Get
                Return m_MessageID
            End Get
        End Property

        Public Property Payload As String = ""
        Public Property IsTestMessage As Boolean = False
    End Class

    Private m_ClientID As String

    Private m_Disposed As Boolean
    Private m_MainLock As Object
    Private ReadOnly m_StartLock As New Object
    Private m_SettingsLock As Object
    Private m_ConnectMsg As String
    Private m_LastWillMsg As String

    Private m_WorkTask As Task
    Private m_SettingValues As MQTTSettings
    Private m_Client As ManagedMqttClient       'Thread safe version of the MQTT client
    Private m_SendSignal As ManualResetEvent
    Private m_RefreshSignal As AutoResetEvent
    Private m_StopSignal As StopSignal
    Private m_MsgQueue As Queue(Of BaseMQTTMsg)

    Private m_TestLock As Object
    Private m_TestItems As Dictionary(Of String, TaskTracker)

    Public Event SendMessageComplete As SendMessageCompleteEventHandler
    Public Property AllowSecure As Boolean = False
    Public Property RaiseFailedSendsOnly As Boolean = False
    Public Sub New()


        Try
            m_Disposed = False
            m_Client = Nothing
            m_WorkTask = Nothing
            m_MainLock = New Object
            m_TestLock = New Object
            m_SettingsLock = New Object
            m_ConnectMsg = String.Empty
            m_LastWillMsg = String.Empty

            ' The ID is made once per instance and reused by every StartClient. When CleanSession
            ' is False, the broker can resume the same session across reconnects and restarts.
            m_ClientID = Guid.NewGuid.ToString.ToLower

            m_SettingValues = New MQTTSettings
            m_SendSignal = New ManualResetEvent(False)
            m_RefreshSignal = New AutoResetEvent(False)
            m_StopSignal = New StopSignal()

            m_MsgQueue = New Queue(Of BaseMQTTMsg)
            m_TestItems = New Dictionary(Of String, TaskTracker)

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Public ReadOnly Property ConnectMsg As String
        Get
            Return m_ConnectMsg
        End Get
    End Property
    Public ReadOnly Property LastWillMsg As String
        Get
            Return m_LastWillMsg
        End Get
    End Property
    Public ReadOnly Property SettingValues As MQTTSettings
        Get
            Return m_SettingValues
        End Get
    End Property
    Public Function UpdateSettings(MainValues As MQTTSettings) As Boolean
        '*************************************************************************************
        'This will store the latest settings for the MQTT client
        'Thread Safety:
        '   This is an entry point method that can be called from the main thread
        '   The settings lock will be meet once to update the stored settings (if needed)
        'Parameters:
        '   MainValues - The latest connection settings
        'Returns:
        '   True = The settings were updated or False otherwise
        'Notes:
        '   The stored values are check first to see if they need to be updated
        '   The main work method can be refreshed with the current settings
        '   This method does not stop the MQTT client connection, the work method does
        '*************************************************************************************
        Try

            SyncLock m_SettingsLock
                If StoreNewSettings(MainValues) Then
                    UpdateSettings = True
                    ' The refresh signal is an AutoResetEvent. Several updates made before the
                    ' worker wakes collapse into one refresh, which reads the latest stored
                    ' values.
                    m_RefreshSignal.Set()
                End If
            End SyncLock

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    Public Function UpdateSettings(ConnectValue As String, LastWillValue As String) As Boolean
        '*************************************************************************************
        'This will store the latest messages for the MQTT client to send during connections
        'Thread Safety:
        '   This is an entry point method that can be called from the main thread
        '   The settings lock will be meet once to update the stored settings (if needed)
        'Parameters:
        '   ConnectValue - The latest connect message to send
        '   LastWillValue - The latest last will message to send during an unknown or normal client disconnect
        'Returns:
        '   True = The settings were updated or False otherwise
        'Notes:
        '   The stored messages are only updated if needed
        '   The main work method can be refreshed with the current settings
        '   This method does not stop the MQTT client connection, the work method does
        '*************************************************************************************
        Try

            SyncLock m_SettingsLock
                If StoreNewMessages(ConnectValue, LastWillValue) Then
                    UpdateSettings = True
                    m_RefreshSignal.Set()
                End If
            End SyncLock

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    Public Function UpdateSettings(MainValues As MQTTSettings, ConnectValue As String, LastWillValue As String) As Boolean
        '*************************************************************************************
        'This will store the latest settings and messages for the MQTT client
        'Thread Safety:
        '   This is an entry point method that can be called from the main thread
        '   The settings lock will be meet once to update the stored settings (if needed)
        'Parameters:
        '   MainValues - The latest connection settings
        '   ConnectValue - The latest connect message to send
        '   LastWillValue - The latest last will message to send during an unknown or normal client disconnect
        'Returns:
        '   True = The settings were updated or False otherwise
        'Notes:
        '   The stored messages and settings are only updated if needed
        '   The main work method can be refreshed with the current settings
        '   This method does not stop the MQTT client connection, the work method does
        '*************************************************************************************
        Try

            SyncLock m_SettingsLock
                ' Both stores always run, so settings and messages are saved in one call with at
                ' most one refresh.
                If StoreNewSettings(MainValues) Then UpdateSettings = True
                If StoreNewMessages(ConnectValue, LastWillValue) Then UpdateSettings = True
                If UpdateSettings Then
                    m_RefreshSignal.Set()
                End If
            End SyncLock

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    Private Function StoreNewMessages(ConnectValue As String, LastWillValue As String) As Boolean
        '*************************************************************************************
        'Compares the current messages with the stored message
        '   If different, then the stored messages will be updated
        'Thread Safety:
        '   This is a private method that is protected by a public caller
        'Parameters:
        '   ConnectValue - The latest connect message to send
        '   LastWillValue - The latest last will message to send during an unknown or normal client disconnect
        'Returns:
        '   True = The settings were updated or False otherwise
        '*************************************************************************************
        Try

            ' Blank or whitespace-only values become empty. "  " and "" then count as the same,
            ' and an empty last will means no will message and no last-will publish on stop.
            If String.IsNullOrWhiteSpace(ConnectValue) Then ConnectValue = String.Empty
            If String.IsNullOrWhiteSpace(LastWillValue) Then LastWillValue = String.Empty

            If StrComp(m_ConnectMsg, ConnectValue) <> 0 Then
                m_ConnectMsg = ConnectValue
                StoreNewMessages = True
            End If

            If StrComp(m_LastWillMsg, LastWillValue) <> 0 Then
                m_LastWillMsg = LastWillValue
                StoreNewMessages = True
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

    End Function
    Private Function StoreNewSettings(MainValues As MQTTSettings) As Boolean
        '*************************************************************************************
        'Compares the current settings with the stored settings
        '   If different, then the stored settings will be updated
        'Thread Safety:
        '   This is a private method that is protected by a public caller
        'Parameters:
        '   MainValues - The latest connection settings
        'Returns:
        '   True = The settings were updated or False otherwise
        '*************************************************************************************
        Try

            ' A null argument counts as default settings, and it only triggers a refresh when the
            ' stored settings differ from the defaults.
            If MainValues Is Nothing Then MainValues = New MQTTSettings

            ' Change detection depends on MQTTSettings.Equals. The worker only reconnects when
            ' ConnectSettingsMatch also reports a difference.
            If Not m_SettingValues.Equals(MainValues) Then
                'The user defined settings are different and need to be updated
                m_SettingValues = MainValues
                Return True
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
        Return False
    End Function

#Region " IDisposable Support "

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        Try

            If Not m_Disposed Then
                m_Disposed = True

                If disposing Then
                    'This signals all threads to exit
                    StopManager()

                    'Destroy any instances
                    DestroySignals()

                End If
            End If

        Catch ex As Exception
        End Try

    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose

        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
        End Try

    End Sub

#End Region
    Private Sub DestroyClient()
        '*************************************************************************************
        'Removes the MQTT client from memory - this will stop the work thread
        'Thread Safety:
        '   This is a private method that is protected by a public caller
        'Notes:
        '   This does not stop the MQTT client, only remove it from memory
        '   The StopManager() method will properly stop the MQTT client and close the connection
        '*************************************************************************************
        Try

            If m_Client IsNot Nothing Then
                m_Client.Dispose()
                m_Client = Nothing
            End If

        Catch ex As Exception
        End Try

    End Sub
    Private Sub DestroySignals()
        '*************************************************************************************
        'Removes all of the manual reset signals from memory to release all handles
        'Notes:
        '   This does not superceed the standard dispose - it is called during the dispose process
        '*************************************************************************************
        Try

            'The reset signal
            If m_RefreshSignal IsNot Nothing Then
                m_RefreshSignal.Dispose()
                m_RefreshSignal = Nothing
            End If

            'The send signal
            If m_SendSignal IsNot Nothing Then
                m_SendSignal.Dispose()
                m_SendSignal = Nothing
            End If

            'The stop signal
            If m_StopSignal IsNot Nothing Then
                m_StopSignal.Dispose()
                m_StopSignal = Nothing
            End If

        Catch ex As Exception
        End Try
    End Sub
    Public Function AddMsgToSend(BaseMsg As BaseMQTTMsg) As Boolean
        '*************************************************************************************
        'Adds a new message to the queue to send via MQTT
        'Thread Safety:
        '   This is an entry point method that can be called by any number of threads
        '   The main lock will be met once to add the message to the queue
        'Parameters:
        '   Message - The new message to send
        'Returns:
        '   True = The item was added to the queue or False otherwise
        '*************************************************************************************
        Try

            'Set the base return
            AddMsgToSend = False

            'Make sure a value was passed in
            If BaseMsg IsNot Nothing Then
                'Make sure the payload is not empty
                If Not String.IsNullOrWhiteSpace(BaseMsg.Payload) Then
                    SyncLock m_MainLock
                        ' Messages are accepted only while the worker runs and no stop is set.
                        ' Otherwise the message is dropped and False is returned.
                        If WorkTaskIsActive() AndAlso Not m_StopSignal.Stopped Then
                            'The task is active and the stop signal has not been set
                            m_MsgQueue.Enqueue(BaseMsg)
                            ' This wakes the worker. The signal stays set until the worker empties
                            ' the queue.
                            m_SendSignal.Set()
                            Return True
                        End If
                    End SyncLock
                End If
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    Public Sub CancelAllTests()
        '*************************************************************************************
        'Cancels any tests that are in progress
        '*************************************************************************************
        Try

            Dim TrackItem As TaskTracker
            SyncLock m_TestLock
                If m_TestItems.Count > 0 Then
                    ' Tokens are only cancelled here. Each test task removes its own entry when it
                    ' finishes, which can happen within Cancel (same thread), so a copy is walked.
                    For Each TrackItem In m_TestItems.Values.ToList()
                        If TrackItem IsNot Nothing Then
                            If TrackItem.CancelToken IsNot Nothing Then
                                TrackItem.CancelToken.Cancel()
                            End If
                        End If
                    Next
                End If
            End SyncLock

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    Public Sub CancelTestMessage(MessageID As String)
        '*************************************************************************************
        'Cancels a test message that has been requested
        'Parameters:
        '   MessageID - The ID of the message that will be cancelled
        '*************************************************************************************
        Dim FoundItem As TaskTracker = Nothing
        Try

            SyncLock m_TestLock
                If m_TestItems.TryGetValue(MessageID, FoundItem) Then
                    If FoundItem IsNot Nothing Then
                        If FoundItem.CancelToken IsNot Nothing Then
                            FoundItem.CancelToken.Cancel()
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    Public Function SendTestMessage(BaseMsg As BaseMQTTMsg, TestVals As MQTTSettings) As Boolean
        '*************************************************************************************
        'Sends a test MQTT accessed via a separate thread
        '*************************************************************************************
        Try

            If BaseMsg IsNot Nothing And TestVals IsNot Nothing Then
                Dim MessageID As String = BaseMsg.MessageID
                If Not String.IsNullOrWhiteSpace(MessageID) Then
                    SyncLock m_TestLock
                        ' A MessageID already under test is rejected with False until that test
                        ' finishes.
                        If Not m_TestItems.ContainsKey(MessageID) Then
                            ' No new tests start once a stop has been signalled.
                            If Not m_StopSignal.Stopped Then
                                Dim NewTask As New TaskTracker
                                NewTask.CancelToken = New CancellationTokenSource

                                'This creates a new thread that will start in the background (does not wait on this)
                                NewTask.TaskItem = System.Threading.Tasks.Task.Run(Of SendMQTTResult)(Function() PerformTestSend(TestVals, BaseMsg, NewTask.CancelToken.Token))
                                m_TestItems.Add(MessageID, NewTask)
                                Return True
                            End If
                        End If
                    End SyncLock
                End If
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function

    Public Function StartManager(StartFresh As Boolean) As Boolean
        '*************************************************************************************
        'Starts the MQTT client process that will send messages over MQTT
        'Thread Safety:
        '   This is an entry point method that can be called by any number of threads
        '   The main lock will be met once to dequeue a message, queue a message or 
        '   destroy the client
        'Parameters:
        '   StartFresh - If true, if the manager is running, the manager will be stopped 
        '       then started with a clean start (clears all internal queues)
        '       if false, if the manager is running, it will remain active but this method 
        '       will not clear any values (queues, etc...)
        'Returns:
        '   True = The manager was started (value is irrelevant if start fresh is used) 
        '       or False if it has already been started (start fresh = false)that it has already been started
        'Notes:
        '   Restarted is not set to true.
        '*************************************************************************************
        Dim ReturnVal As Boolean

        Try

            'Set the return value
            ReturnVal = True

            SyncLock m_StartLock
                'Check for a NULL task or if the process was never started or has exited
                Dim DoStart As Boolean = False
                ' A task that has ended must be cleaned up by StopManager before a new one is started.
                If m_WorkTask Is Nothing Then
                    DoStart = True
                ElseIf Not WorkTaskIsActive() Then
                    'The task exists, but has stopped - stop the manager so it can be started fresh
                    'The true was set to ensure the process has terminated
                    StopManager()
                    DoStart = True
                End If

                'Check if the process needs to be started or if the caller asked to start fresh
                If DoStart Or StartFresh Then
                    SyncLock m_MainLock
                        'Set to make sure it is clear
                        m_StopSignal.Reset()
                        ' A refresh left over from before the start is discarded. The new worker reads
                        ' current settings at startup anyway.
                        m_RefreshSignal.Reset()

                        'Clear the queues
                        ClearAllQueuedItems()
                    End SyncLock
                End If

                'Check to see if it is to be started
                If DoStart Then
                    ' Task.Run with a function returning Task unwraps it. m_WorkTask therefore
                    ' completes only when ProcessMQTT has fully finished, and the Wait in StopManager
                    ' relies on that.
                    m_WorkTask = System.Threading.Tasks.Task.Run(Function() ProcessMQTT())
                End If
            End SyncLock

            'Return result
            Return ReturnVal

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Public Sub StopManager()
        '*************************************************************************************
        'Sets the stop signal and checks the instance of the MQTT client
        '   - If the instance is active, it will be stopped
        '   - The hard stop priority will be checked for immediate disconnect if set
        'Thread Safety:
        '   This is the public entry point method that is not thread safe
        '   The main lock is met once near the end of the method to insure that any settings
        '   that could be accessed via multiple threads will exist in a stable state 
        'Notes:
        '   The queue tasks are canceled via the stop cancel signal (if set)
        '   Any running MQTT client is stopped (if set)
        '   Will wait for the sender thread to exit
        '   This method was made as public friend so that the caller can restart the MQTT client manager
        '*************************************************************************************
        Try

            'Set the stop signal and wait for the process to end
            m_StopSignal.SetSignal()

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

        'Wait until all test tasks have been properly canceled
        Try
            ' Tests are cancelled before waiting, otherwise WaitOnTestItems would wait for each
            ' test connection to finish on its own.
            CancelAllTests()
            WaitOnTestItems()
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

        'Wait for and cleanup the task
        Try

            If m_WorkTask IsNot Nothing Then
                m_WorkTask.Wait()
                m_WorkTask.Dispose()
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        Finally
            ' Cleared even if Wait throws, so the next StartManager sees Nothing and starts a new
            ' worker.
            m_WorkTask = Nothing
        End Try

        'Make sure the client is stopped and destroyed
        Try

            SyncLock m_MainLock
                ' The worker normally destroys the client itself, so this only matters when it did
                ' not. The queue is cleared so leftover messages are not sent after a restart.
                DestroyClient()
                ClearAllQueuedItems()
            End SyncLock

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    Private Function BuildMessage(Topic As String, Payload As String) As MqttApplicationMessage
        '*************************************************************************************
        'Builds the base client options so that only one instance of the main client code must be maintained
        'Thread Safety:
        '   This is a private method that can only be called while thread safety is maintained
        '   during the caller process
        'Parameters:
        '   Topic - The topic to post the message to
        '   Payload - The message payload
        'Returns:
        '   A valid data object used to build and publish new messages or Nothing on error
        'Notes:
        '   Will build all base options necessary to create a MQTT client and send a message
        '*************************************************************************************
        BuildMessage = Nothing
        Try

            'Make sure a message was passed in
            If Not String.IsNullOrWhiteSpace(Topic) AndAlso Not String.IsNullOrWhiteSpace(Payload) Then

                'Create the message and return it
                Dim MsgBuild As New MqttApplicationMessageBuilder
                MsgBuild.WithTopic(Topic)
                MsgBuild.WithPayload(Payload)
                ' Every message, including the will, uses QoS 2 (exactly once).
                MsgBuild.WithQualityOfServiceLevel(QOS_LEVEL)
                Return MsgBuild.Build
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    Private Function BuildBaseClientOptions(CurrSettings As MQTTSettings, LastWillPayload As String, ClientID As String, CleanSession As Boolean) As MQTTnet.Client.Options.MqttClientOptions
        '*************************************************************************************
        'Builds the base client options so that only one instance of the main client code must be maintained
        'Thread Safety:
        '   This is a private method that can only be called while thread safety is maintained
        '   during the caller process
        'Parameters:
        '   CurrSettings - The user defined settings used to create the client
        '   LastWillPayload - The last will message to display (can be empty)
        '   ClientID - The client ID value to use during the build process
        'Returns:
        '   A valid data object used to create a new MQTT client instance (if needed)
        'Notes:
        '   Will build all base options necessary to create a MQTT client
        '*************************************************************************************
        BuildBaseClientOptions = Nothing
        Try

            'Only build if publishing is enabled
            If CurrSettings.AllowPublish Then

                'Get or build the MQTT client options
                Dim ServerPort As Integer
                ' A port of 0 or less falls back to the standard MQTT port. For example, 0 with
                ' UseSecure gives 8883, and 0 without it gives 1883.
                If CurrSettings.ServerPort > 0 Then
                    'Use the user defined port
                    ServerPort = CurrSettings.ServerPort
                Else
                    'Auto pick the port based upon if secure connection or not
                    ServerPort = If(CurrSettings.UseSecure, MQTT_SECURE_PORT, MQTT_NORMAL_PORT)
                End If

                'Create the connection parameters
                Dim AppMsg As MqttApplicationMessage
                With New MqttClientOptionsBuilder
                    .WithClientId(ClientID)
                    .WithTcpServer(CurrSettings.ServerName, ServerPort)
                    ' Credentials are sent only when auth is required and both user name and
                    ' password are non-blank. Otherwise the connect is anonymous.
                    If CurrSettings.AuthRequired AndAlso
                                (Not String.IsNullOrWhiteSpace(CurrSettings.UserName) And
                                Not String.IsNullOrWhiteSpace(CurrSettings.Passwd)) Then
                        .WithCredentials(CurrSettings.UserName, CurrSettings.Passwd)
                    End If
                    If CleanSession Then .WithCleanSession()
                    ' The will message goes to the same topic as the status messages.
                    AppMsg = BuildMessage(CurrSettings.Topic, LastWillPayload)
                    If AppMsg IsNot Nothing Then .WithWillMessage(AppMsg)
                    ' TLS needs both the manager-level AllowSecure and the per-setting UseSecure.
                    If AllowSecure AndAlso CurrSettings.UseSecure Then .WithTls()
                    Return .Build
                End With
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    Private Function ClearAllQueuedItems() As Boolean
        '*************************************************************************************
        'Removes all instances of the old measurements
        '   If a new message is added after this call, the send signal will be set
        'Thread safety:
        '   This is a private method called by public methods that maintain thread safety
        'Notes:
        '   Used when starting or stopping the client
        'Returns:
        '   True = The values were cleared and the signal reset or False otherwise
        '*************************************************************************************
        Try

            'Cleanup
            m_MsgQueue.Clear()
            ' Resetting the send signal stops the worker from waking for messages that were just
            ' cleared. Only this class's queue is cleared.
            m_SendSignal.Reset()

            Return True

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function
    Private Sub RemoveTestItem(MessageID As String)
        '*************************************************************************************
        'Removes the item from the test tracker collection
        '*************************************************************************************
        Dim FoundItem As TaskTracker = Nothing
        Try
            If Not String.IsNullOrWhiteSpace(MessageID) Then
                SyncLock m_TestLock
                    If m_TestItems.TryGetValue(MessageID, FoundItem) Then
                        m_TestItems.Remove(MessageID)
                        If FoundItem IsNot Nothing Then


                            If FoundItem.CancelToken IsNot Nothing Then
                                'Cleanup the old cancellation token so that it releases the underlying objects
                                FoundItem.CancelToken.Dispose()
                                FoundItem.CancelToken = Nothing
                            End If

                        End If
                    End If
                End SyncLock
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    Public Sub WaitOnTestItems()
        '*************************************************************************************
        'This will wait until all of the TestItems are finished processing 
        '   (i.e. until their tasks are completed)
        'Note:
        '   The calling process must use a term to all running test before calling to 
        '   stop the waiting threads
        '*************************************************************************************

        Try

            Dim AllTasks() As Task = Nothing
            Dim Counter As Integer

            SyncLock m_TestLock
                If m_TestItems.Count > 0 Then
                    For Each TestItem As TaskTracker In m_TestItems.Values
                        If TestItem IsNot Nothing Then
                            If TestItem.TaskItem IsNot Nothing Then
                                ReDim Preserve AllTasks(Counter)
                                AllTasks(Counter) = TestItem.TaskItem
                                Counter += 1
                            End If
                        End If
                    Next
                End If
            End SyncLock

            If AllTasks IsNot Nothing AndAlso AllTasks.Length > 0 Then
                ' The task list is copied under the test lock but waited on outside it. Each test
                ' task calls RemoveTestItem, which takes m_TestLock, so waiting while holding the
                ' lock would deadlock.
                Task.WaitAll(AllTasks)
            End If


        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

    End Sub
    Private Function WorkTaskIsActive() As Boolean
        '*************************************************************************************
        'Determines if the work task is active
        'Thread Safety:
        '   This is a private method that can only be called while thread safety is maintained
        '   during the caller process
        '*************************************************************************************
        Try

            'Set the base value to false
            WorkTaskIsActive = False

            'If the task exists and the status is running, then the process has started
            If m_WorkTask IsNot Nothing Then
                ' Any state that is not canceled, faulted or completed counts as active, including
                ' a task that has not started running yet.
                If Not m_WorkTask.IsCanceled AndAlso Not m_WorkTask.IsFaulted AndAlso Not m_WorkTask.IsCompleted Then
                    Return True
                End If
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    Private Async Function ProcessMQTT() As Task
        '*************************************************************************************
        'Background thread used to send MQTT messages
        'Thread Safety:
        '   Created and started via the Start Process method so that it is protected
        '   The main method controls the correct locking of its entry points for thread safety
        'Notes:
        '   Started via the StartManager() method and stopped via the StopManager() method
        '   This is wrapped in an exception handler so that it can be run via a Task.Run and
        '       the Unobserved Exception Handler will always be called for fire and forget (i.e. not awaited)
        '   For more information regarding fire and forget method, see the following:
        '       https://bit.ly/2LyBcshSH
        '*************************************************************************************

        'Used for checking the last will message
        Dim LastWillPayload As String = String.Empty

        'Add all of the possible wait events
        'Wait Events length must be adjusted to accommodate the max conditions
        'Items that can wait are:
        '   1) stop event
        '   2) refresh event (same number of events and settings)
        '   3) queue event
        Dim WaitEvents(2) As WaitHandle
        Dim CurrMqttSetting As MQTTSettings = Nothing

        Try

            'The first event is always the stop event
            WaitEvents(0) = m_StopSignal.Signal
            WaitEvents(1) = m_RefreshSignal
            WaitEvents(2) = m_SendSignal

            'Assigns the main MQTT client
            SyncLock m_MainLock
                ' m_Client is created under the main lock because StopManager and DestroyClient
                ' touch it under that lock from other threads.
                m_Client = MqttFactoryExtensions.CreateManagedMqttClient(New MqttFactory)
                ' The handler is attached before StartClient, so the first connect is not missed.
                m_Client.ConnectedHandler = New MqttClientConnectedHandlerDelegate(AddressOf OnMQTTBrokerConnected)
            End SyncLock

            'The settings must be grabbed before checking if the stop signal is set otherwise a deadlock will occur
            '   This can occur in high load servers when attempting to start (grab the settings lock) then check the
            '   stop signal and then grab the main lock (already held)
            SyncLock m_SettingsLock
                LastWillPayload = m_LastWillMsg
                CurrMqttSetting = m_SettingValues.Clone
            End SyncLock

            'Connect on start?
            If CurrMqttSetting.AllowPublish Then
                'The last argument will make sure that a clean connection is made since this is the first connection
                Await StartClient(CurrMqttSetting, LastWillPayload, True)
            End If

            While Not m_StopSignal.Stopped
                Try

                    'Get the next event
                    Dim CurrEvent As Integer

                    Dim CurrMsg As BaseMQTTMsg = Nothing
                    Dim NewSetting As MQTTSettings = Nothing
                    Dim RestartClient As Boolean = False
                    Dim LastWillMsg As String

                    'Wait until its time to do something...
                    CurrEvent = WaitHandle.WaitAny(WaitEvents)

                    ' Stop is checked after every wake, not only for index 0, so no send or
                    ' restart starts once stopping has begun.
                    If m_StopSignal.Stopped Then
                        'Close the connection
                        Await StopClient(CurrMqttSetting, LastWillPayload)
                        ' This goes back to the While test, which now sees Stopped and leaves the
                        ' loop to the cleanup below.
                        Continue While
                    End If

                    If CurrEvent = 1 Then
                        'The updated settings have been modified
                        '   This or the last will have been modified and the connection must be restarted
                        SyncLock m_SettingsLock
                            LastWillMsg = m_LastWillMsg
                            NewSetting = m_SettingValues.Clone
                        End SyncLock
                        ' A changed last-will payload needs a reconnect because the will is fixed
                        ' in the connect options.
                        If StrComp(LastWillPayload, LastWillMsg) <> 0 Then
                            'The last will message is different
                            RestartClient = True
                        ElseIf Not NewSetting.ConnectSettingsMatch(CurrMqttSetting) Then
                            'The settings have been modified, restart the client so 
                            RestartClient = True
                        End If

                        Dim CleanSession As Boolean
                        ' The clean-session choice is only used when RestartClient is True. It
                        ' starts clean when publishing goes from disabled to enabled or when the
                        ' server changes.
                        If Not CurrMqttSetting.Enabled And NewSetting.Enabled Then
                            'When transitioning from disabled to enabled, start with a clean connection
                            CleanSession = True
                        ElseIf StrComp(CurrMqttSetting.ServerName, NewSetting.ServerName, CompareMethod.Text) <> 0 Then
                            'When the server names have changed force a clean connection start
                            CleanSession = True
                        Else
                            CleanSession = False
                        End If

                        If RestartClient Then
                            'Stop the client and a new client will be created below
                            Await StopClient(CurrMqttSetting, LastWillPayload)
                        End If

                        'Update the settings
                        LastWillPayload = LastWillMsg
                        ' The new settings are adopted even when no restart happens. A Topic or
                        ' AllowPublish change therefore applies to the next send without
                        ' reconnecting.
                        CurrMqttSetting = NewSetting

                        'Restart if => Publishing is enabled AND the restart flag was set
                        If RestartClient AndAlso CurrMqttSetting.AllowPublish AndAlso Not m_StopSignal.Stopped Then
                            Await StartClient(CurrMqttSetting, LastWillPayload, CleanSession)
                        End If

                    ElseIf CurrEvent = 2 Then
                        'New value to send
                        '   Exceptions are handled internally by MQTT client
                        '   Check for a new items to send
                        SyncLock m_MainLock
                            ' The dequeue and the signal update happen together under the main
                            ' lock. This keeps AddMsgToSend's Set and this Reset from leaving a
                            ' message queued with the signal cleared.
                            If m_MsgQueue.Count = 0 Then
                                'Nothing in the queue to dequeue
                                m_SendSignal.Reset()
                            Else
                                'Get next item to send
                                CurrMsg = m_MsgQueue.Dequeue
                                'Peek if there is another item in the queue
                                If m_MsgQueue.Count = 0 Then
                                    'Nothing is in the queue after dequeuing that items, reset the signal
                                    m_SendSignal.Reset()
                                Else
                                    'The signal will still be set if something is left over in the queue
                                    m_SendSignal.Set()
                                End If
                            End If
                        End SyncLock


                        If CurrMsg IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CurrMsg.Payload) Then
                            'Only send if allow publish is set
                            If CurrMqttSetting.AllowPublish AndAlso Not m_StopSignal.Stopped Then

                                'Create a results item for the SendMessageComplete event
                                Dim ReturnItem As New SendMQTTResult
                                ReturnItem.MessageID = CurrMsg.MessageID
                                ReturnItem.IsTestMessage = CurrMsg.IsTestMessage
                                Try

                                    ' IsStarted means StartClient has run, which needs
                                    ' AllowPublish and built options. Otherwise the message fails
                                    ' with the error below and is not retried.
                                    If m_Client.IsStarted Then
                                        'Get the payload and send
                                        Dim msg As MqttApplicationMessage = BuildMessage(CurrMqttSetting.Topic, CurrMsg.Payload)
                                        If msg IsNot Nothing Then
                                            Dim Result As MqttClientPublishResult = Await m_Client.PublishAsync(msg)

                                            If Result.ReasonCode = MqttClientPublishReasonCode.Success Then
                                                'The message was sent
                                                ReturnItem.SendResult = True
                                            Else
                                                Dim ErrorTmpl As String = "Publish Failure - {0}"
                                                If Not String.IsNullOrWhiteSpace(Result.ReasonString) Then
                                                    'Use the optional reason fail message
                                                    ReturnItem.ErrorMsg = String.Format(ErrorTmpl, Result.ReasonString)
                                                Else
                                                    'Use the default fail code
                                                    ReturnItem.ErrorMsg = String.Format(ErrorTmpl, Result.ReasonCode.ToString)
                                                End If
                                            End If

                                        End If

                                    Else
                                        ReturnItem.ErrorMsg = "MQTT client has not been started"
                                    End If

                                Catch ex As Exception
                                    Trace.WriteLine(ex.ToString)
                                Finally
                                    ' Test messages and failures are always reported. Successes
                                    ' are reported only when RaiseFailedSendsOnly is False. An
                                    ' exception leaves SendResult False, so it is reported as a
                                    ' failure.
                                    If ReturnItem.IsTestMessage Or Not ReturnItem.SendResult Or Not RaiseFailedSendsOnly Then
                                        'Only the message was sent, raise a message sent event via the main thread
                                        RaiseEvent SendMessageComplete(Me, ReturnItem)
                                    End If
                                End Try
                            End If
                        End If
                    End If

                Catch ex As Exception
                    System.Diagnostics.Trace.WriteLine(ex.ToString)
                End Try
            End While
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

        Try
            ' This runs on every exit from the loop, including after an exception, so the client
            ' is stopped and released by the worker itself.
            Await StopClient(CurrMqttSetting, LastWillPayload)
            SyncLock m_MainLock
                DestroyClient()
            End SyncLock
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Function
    Private Sub OnMQTTBrokerConnected()
        '*************************************************************************************
        'The event that is fired when the client connects to the broker
        Try

            ' The connect message goes through the normal queue on every broker connect, including
            ' automatic reconnects. It is sent after anything already queued. An empty connect
            ' message is rejected by AddMsgToSend, so nothing is sent.
            Dim NewMsg As New BaseMQTTMsg
            NewMsg.Payload = m_ConnectMsg
            AddMsgToSend(NewMsg)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Async Function PerformTestSend(CurrSettings As MQTTSettings, BaseMsg As BaseMQTTMsg, Token As CancellationToken) As Task(Of SendMQTTResult)
        '*************************************************************************************
        'Performs a test connection to the broker
        'Thread Safety - On a separate thread
        '   Access to the test items will be protected by the test item locks
        Dim ReturnItem As New SendMQTTResult
        Try

            'Mark this as a test message
            ReturnItem.IsTestMessage = True

            If BaseMsg IsNot Nothing Then
                ReturnItem.MessageID = BaseMsg.MessageID

                If CurrSettings IsNot Nothing Then

                    'Start the test process
                    Dim TempClientID As String
                    ' A separate random ID stops the test connection from clashing with the
                    ' managed client's m_ClientID. A broker drops an existing connection when
                    ' another connects with the same ID.
                    TempClientID = Guid.NewGuid.ToString.ToLower

                    Dim Options As MqttClientOptions
                    ' The empty last-will payload makes BuildMessage return Nothing, so the test
                    ' connection has no will. CleanSession True leaves no session on the broker.
                    Options = BuildBaseClientOptions(CurrSettings, String.Empty, TempClientID, True)

                    If Options IsNot Nothing Then

                        'Create a new MQTT client to handle the testing
                        Dim Client As IMqttClient = (New MqttFactory).CreateMqttClient

                        'Setup the connection
                        Dim ConnResult As MqttClientConnectResult

                        Try
                            'Attempt to connect and send the last will message
                            Try

                                ConnResult = Await Client.ConnectAsync(Options, Token)

                                'Check the return
                                If ConnResult.ResultCode <> MqttClientConnectResultCode.Success Then
                                    'Connection failure
                                    Dim ErrorTmpl As String = "Connect Failure - {0}"
                                    If Not String.IsNullOrWhiteSpace(ConnResult.ReasonString) Then
                                        'Use the optional reason fail message
                                        ReturnItem.ErrorMsg = String.Format(ErrorTmpl, ConnResult.ReasonString)
                                    Else
                                        'Use the default fail code
                                        ReturnItem.ErrorMsg = String.Format(ErrorTmpl, ConnResult.ResultCode.ToString)
                                    End If
                                    ' This skips the publish but still reaches the disconnect and
                                    ' the Dispose in Finally.
                                    GoTo CleanUpClient
                                End If

                                'Try to publish a message
                                Dim Msg As MqttApplicationMessage
                                Msg = BuildMessage(CurrSettings.Topic, BaseMsg.Payload)

                                If Msg IsNot Nothing Then
                                    Dim SendResult As MqttClientPublishResult = Await Client.PublishAsync(Msg, Token)
                                    If SendResult.ReasonCode = MqttClientPublishReasonCode.Success Then
                                        'The message was sent
                                        ReturnItem.SendResult = True
                                    Else
                                        Dim ErrorTmpl As String = "Publish Failure - {0}"
                                        If Not String.IsNullOrWhiteSpace(SendResult.ReasonString) Then
                                            'Use the optional reason fail message
                                            ReturnItem.ErrorMsg = String.Format(ErrorTmpl, SendResult.ReasonString)
                                        Else
                                            'Use the default fail code
                                            ReturnItem.ErrorMsg = String.Format(ErrorTmpl, SendResult.ReasonCode.ToString)
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                ' An error already set from a result code is kept. Otherwise the
                                ' inner exception message is used when there is one, since it
                                ' usually names the real cause.
                                If String.IsNullOrWhiteSpace(ReturnItem.ErrorMsg) Then
                                    If ex.InnerException Is Nothing Then
                                        ReturnItem.ErrorMsg = ex.Message
                                    Else
                                        ReturnItem.ErrorMsg = ex.InnerException.Message
                                    End If
                                End If
                            End Try

CleanUpClient:
                            'If less than a second, close the connection so it does not send the
                            '   last will message
                            If Client.IsConnected Then Await Client.DisconnectAsync()
                        Finally
                            If Client IsNot Nothing Then Client.Dispose()
                        End Try

                    End If
                End If
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        Finally

            'Remove the item from the tracking list
            RemoveTestItem(ReturnItem.MessageID)

            'Raise the event for the test
            RaiseEvent SendMessageComplete(Me, ReturnItem)

        End Try

        Return ReturnItem
    End Function
    Private Async Function StartClient(CurrSettings As MQTTSettings, LastWillPayload As String, CleanSession As Boolean) As Task(Of Boolean)
        '*************************************************************************************
        'This will start the current client
        'Thread Safety - On work thread only
        '   All access to the client instance will be protected by the main lock
        'Returns:
        '   True - If the client was started
        '   False - Is returned on error or if the client can not be started
        Dim ReturnVal As Boolean
        Try

            If CurrSettings.AllowPublish Then

                'Get or build the MQTT client options
                Dim ClientOptions As MqttClientOptions
                ClientOptions = BuildBaseClientOptions(CurrSettings, LastWillPayload, m_ClientID, CleanSession)

                'Start the client
                If ClientOptions IsNot Nothing Then

                    ' The managed client retries the connection every 10 seconds and holds up to
                    ' 1000 pending messages. When the 1001st arrives, the oldest pending one is
                    ' dropped.
                    Dim ManClientOptions As ManagedMqttClientOptions = New ManagedMqttClientOptionsBuilder() _
                                               .WithAutoReconnectDelay(TimeSpan.FromSeconds(AUTO_RECONNECT_SECS)) _
                                               .WithMaxPendingMessages(MAX_PENDING_MESSAGES) _
                                               .WithPendingMessagesOverflowStrategy(MQTTnet.Server.MqttPendingMessagesOverflowStrategy.DropOldestQueuedMessage) _
                                               .WithClientOptions(ClientOptions) _
                                               .Build

                    'Start the connection and wait for the process to complete
                    Await m_Client.StartAsync(ManClientOptions)
                    ReturnVal = True

                End If
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try

        Return ReturnVal
    End Function
    Private Async Function StopClient(CurrSettings As MQTTSettings, LastWillPayload As String) As Task(Of Boolean)
        '*************************************************************************************
        'This will stop the current client
        'Thread Safety - On work thread only
        '   All access to the client instance will be protected by the main lock
        'Returns:
        '   True - If the client was stopped or if it was already stopped 
        '   False - Is returned on error of if the client can not be stopped
        Dim ReturnVal As Boolean = True
        Try

            If CurrSettings IsNot Nothing AndAlso CurrSettings.AllowPublish Then
                Dim msg As MqttApplicationMessage = BuildMessage(CurrSettings.Topic, LastWillPayload)

                'Publish a last ill message on a normal disconnect
                If msg IsNot Nothing AndAlso m_Client IsNot Nothing AndAlso m_Client.IsConnected Then
                    ' A broker drops the will message on a normal DISCONNECT. The last-will
                    ' payload is published here so subscribers still see it on a planned stop. It
                    ' is skipped when the payload is empty, AllowPublish is off, or the client is
                    ' not connected.
                    Await m_Client.PublishAsync(msg)
                    ' This gives the managed client time to hand the publish to the broker before
                    ' StopAsync below ends the connection.
                    Thread.Sleep(500)
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Try

            'Allows for testing settings so an actual client may not exist
            If m_Client IsNot Nothing Then
                'Stop the client if it exists and it should be stopped
                Await m_Client.StopAsync
            End If

        Catch ex As Exception
            ReturnVal = False
            Trace.WriteLine(ex.ToString)
        End Try

        Return ReturnVal
    End Function
End Class
