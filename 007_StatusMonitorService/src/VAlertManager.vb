' Runs one background worker thread that turns queued alert messages into web sends through
' VAlertClient, batching them when the settings allow. Callers enqueue with AddMsgToSend or
' request a test with SendTestMessage, and each sets an event that wakes ProcessAlertQueue. For
' normal sends the worker moves messages from the main queue into a buffer queue while the buffer
' timer runs, then hands a batch to PerformSendAlertItems. After that send, SetSignalsAfterSend
' decides whether to wake the worker again and whether to arm the timer. The queues and timer are
' shared under m_MainLock and the pending test under m_TestLock; StartManager must run before
' messages are accepted, and Dispose stops the worker before destroying the wait handles it uses.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Collections.Generic
Imports System.Timers
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings

''' <summary>
''' Owns one worker thread, two queues, a buffer timer and four wait handles, so an instance must be
''' disposed to stop the thread and release the handles.
''' </summary>
Friend Class VAlertManager

    Implements IDisposable

#Region "Declarations"

    ''' <summary>
    ''' Milliseconds that StopManager waits for the worker to end on its own before aborting it.
    ''' </summary>
    Private Const STOP_TIMEOUT As Int32 = 5000

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised from the worker thread after a send attempt, so handlers run on that thread and a
    ''' slow handler delays the next send.
    ''' </summary>
    Public Event SendAlertComplete(ByVal sender As Object, ByVal e As SendVAlertResult)

#End Region

#Region "Properties"

#Region "Base Alert Msg"

    ''' <summary>
    ''' Base class.  See descendant class for additional functionality
    ''' </summary>
    Friend Class BaseAlertMsg

        ''' <summary>
        ''' Holds a GUID string after construction: either the one passed in or a freshly generated
        ''' lowercase one.
        ''' </summary>
        Private m_MessageID As String

        Public Sub New()
            Me.New(String.Empty)
        End Sub

        ''' <summary>
        ''' A MsgID that Guid.TryParse rejects, including the empty string from the parameterless
        ''' constructor, is replaced by a new GUID; a valid one is kept exactly as passed, so its
        ''' case and format are not normalized.
        ''' </summary>
        Public Sub New(ByVal MsgID As String)
            MyBase.New()
            m_MessageID = String.Empty

            Me.Body = String.Empty
            Me.SendAlone = False
            Dim ParsedID As Guid
            If Guid.TryParse(MsgID, ParsedID) Then
                m_MessageID = MsgID
            Else
                m_MessageID = Guid.NewGuid.ToString.ToLower
            End If

        End Sub

        Public ReadOnly Property MessageID() As String
            Get
                Return m_MessageID
            End Get
        End Property

        Public Property Body() As String
        ''' <summary>
        ''' When True, GetQueueItemsForSend sends the message in a batch of its own,
        ''' PrepareQueueItems leaves it in the main queue, and no buffer timer is armed after it.
        ''' </summary>
        Public Property SendAlone() As Boolean
        ''' <summary>
        ''' Set in UTC by AddMsgToSend and SendTestMessage; GetBufferTimeout measures queue age from
        ''' it.
        ''' </summary>
        Public Property TimeStamp() As Date

    End Class

#End Region

#Region "RaiseFailedSendOnly"

    ''' <summary>
    ''' Passed to each VAlertClient created for a send.
    ''' </summary>
    Public Property LocalIP As String = ""
    ''' <summary>
    ''' When True, successful normal sends raise no SendAlertComplete; failed sends and every test
    ''' send still raise it.
    ''' </summary>
    Public Property RaiseFailedSendsOnly As Boolean = False

#End Region

#Region "Alert Settings"

    ''' <summary>
    ''' The getter returns the live object; the worker clones it at each pass, so one send uses one
    ''' snapshot of the settings.
    ''' </summary>
    Public Property AlertValues() As VAlertSettings
        Get
            Return m_AlertValues
        End Get
        Set(ByVal value As VAlertSettings)
            Try
                SyncLock (m_SettingsLock)
                    ' A Nothing value is replaced by default settings, so later code never reads a
                    ' null m_AlertValues.
                    If (value Is Nothing) Then
                        m_AlertValues = New VAlertSettings
                    Else
                        m_AlertValues = value
                    End If
                    ' Turning buffering off stops the timer, which also sets the send signal so
                    ' anything already buffered goes out on the next pass.
                    If (Not m_AlertValues.BufferAllowed) Then
                        StopBufferTimer()
                    End If
                    SyncLock (m_MainLock)
                        ' Disabling alerts discards everything queued. Otherwise a running worker
                        ' is woken when the main queue has work or the buffer has reached the new
                        ' limit; for example, lowering BufferLimit from 10 to 3 with 4 buffered
                        ' messages wakes the worker, which sends three of them together.
                        If (Not m_AlertValues.Enabled) Then
                            ClearAllQueuedItems()
                        ElseIf ((m_WorkThread IsNot Nothing) AndAlso m_WorkThread.IsAlive) Then
                            If (m_MsgQueue.Count > 0) Then
                                m_SendSignal.Set()
                            ElseIf (m_BufferQueue.Count >= m_AlertValues.BufferLimit) Then
                                m_SendSignal.Set()
                            End If
                        End If
                    End SyncLock
                End SyncLock
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Set
    End Property

#End Region

#End Region

#Region "BufferTimer"

    ''' <summary>
    ''' Elapsed handler. AutoReset is True, so the timer is disabled here to keep it from firing
    ''' again, and StopBufferTimer sets the send signal so the worker flushes the buffer queue.
    ''' </summary>
    Private Sub BufferTimerEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Kill timer before attempting to send
        Try
            Me.StopBufferTimer()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the timer disabled; only SetSignalsAfterSend arms it, with an interval computed
    ''' after each send.
    ''' </summary>
    Private Function CreateBufferTimer() As Boolean
        Dim Result As Boolean

        Try
            m_BufferTimer = New Timer
            m_BufferTimer.AutoReset = True
            m_BufferTimer.Enabled = False
            AddHandler m_BufferTimer.Elapsed, AddressOf BufferTimerEvent

            Result = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Detaches the handler before disposing, so a late Elapsed no longer reaches this instance;
    ''' only Dispose calls it.
    ''' </summary>
    Private Function DestroyBufferTimer() As Boolean
        Dim Result As Boolean

        Try
            SyncLock (m_MainLock)
                If (m_BufferTimer IsNot Nothing) Then
                    m_BufferTimer.Enabled = False
                    RemoveHandler m_BufferTimer.Elapsed, AddressOf BufferTimerEvent
                    m_BufferTimer.Dispose()
                    m_BufferTimer = Nothing
                End If
            End SyncLock

            Result = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Sets the send signal only when the timer was running, so a call with the timer already off
    ''' does not wake the worker.
    ''' </summary>
    Private Function StopBufferTimer() As Boolean
        Dim Result As Boolean

        Try
            SyncLock (m_MainLock)
                If ((m_BufferTimer IsNot Nothing) AndAlso m_BufferTimer.Enabled) Then
                    m_BufferTimer.Enabled = False
                    m_SendSignal.Set()
                End If
            End SyncLock

            Result = True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Result = False
        End Try

        Return Result
    End Function

#End Region

#Region "New, Finalize, Dispose"

    ''' <summary>
    ''' Create class instance passing API data to be used for sends.  Class must be disposed when done
    ''' </summary>
    ''' <param name="APIVals">Object containing API data to use for sending</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal APIVals As VAlertAPI)
        MyBase.New()

        Try
            ' Initialize objects and initialize timer
            m_Stopped = False
            m_Disposed = False
            m_WorkThread = Nothing
            m_MainLock = New Object
            m_TestLock = New Object
            m_SettingsLock = New Object

            m_AlertValues = New VAlertSettings
            ' One cookie container is passed to every web request, so cookies persist across
            ' sends.
            m_Cookies = New Net.CookieContainer
            ' A null APIVals falls back to a default VAlertAPI, and StartManager will not start
            ' the worker while its SendURL is blank.
            If (APIVals Is Nothing) Then
                m_AlertAPI = New VAlertAPI
            Else
                m_AlertAPI = APIVals
            End If

            ' The send and test events are auto-reset, so each Set wakes the worker for one pass;
            ' the stop and test-cancel events are manual-reset, so they stay set for every wait
            ' that checks them.
            m_TestSignal = New System.Threading.AutoResetEvent(False)
            m_TestCancel = New System.Threading.ManualResetEvent(False)
            m_SendSignal = New System.Threading.AutoResetEvent(False)
            m_StopSignal = New System.Threading.ManualResetEvent(False)
            m_MsgQueue = New Queue(Of BaseAlertMsg)
            m_BufferQueue = New Queue(Of BaseAlertMsg)
            CreateBufferTimer()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try
            If (Not m_Disposed) Then
                ' Marked first so a second Dispose does nothing; the worker is stopped before the
                ' signals are destroyed because it waits on them.
                m_Disposed = True
                If (disposing) Then
                    StopManager()
                    DestroyBufferTimer()
                    DestroySignals()
                End If
            End If
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    Private Sub DestroySignals()
        Try
            If (m_StopSignal IsNot Nothing) Then
                m_StopSignal.Dispose()
                m_StopSignal = Nothing
            End If
            If (m_SendSignal IsNot Nothing) Then
                m_SendSignal.Dispose()
                m_SendSignal = Nothing
            End If
            If (m_TestSignal IsNot Nothing) Then
                m_TestSignal.Dispose()
                m_TestSignal = Nothing
            End If
            If (m_TestCancel IsNot Nothing) Then
                m_TestCancel.Dispose()
                m_TestCancel = Nothing
            End If
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

#End Region

#Region "Process Main Queue"

    ''' <summary>
    ''' Accepts a message only while the worker thread is alive and returns False otherwise, so
    ''' messages added before StartManager or after StopManager are dropped. The timestamp is
    ''' overwritten with the enqueue time in UTC.
    ''' </summary>
    Public Function AddMsgToSend(ByVal BaseMsg As BaseAlertMsg) As Boolean
        Dim Result As Boolean

        Try
            Result = False
            If (BaseMsg IsNot Nothing) Then
                SyncLock (m_MainLock)
                    If ((m_WorkThread IsNot Nothing) AndAlso m_WorkThread.IsAlive) Then
                        BaseMsg.TimeStamp = DateTime.UtcNow
                        m_MsgQueue.Enqueue(BaseMsg)
                        m_SendSignal.Set()
                        Result = True
                    End If
                End SyncLock
            End If

            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' Joins the non-blank bodies of ItemList into one text and pairs it with the settings'
    ''' non-blank channels. It fails, leaving AlertMsg Nothing and MessageID empty, when settings or
    ''' list are Nothing, the list is empty, every body is blank or no channel is usable. For bodies
    ''' A, an empty one and B, the text is A, then "; " and a line feed, then B.
    ''' </summary>
    Private Function BuildMsgForItems(ByVal CurrSettings As VAlertSettings, _
                                      ByVal ItemList As List(Of BaseAlertMsg), _
                                      ByRef AlertMsg As VAlertMsg, _
                                      ByRef MessageID As String) As Boolean
        Dim Result As Boolean
        Dim Msg As BaseAlertMsg
        Dim strChannel As String
        Dim strMsgID As String

        Try
            Result = True
            AlertMsg = Nothing
            MessageID = String.Empty
            strMsgID = String.Empty

            If ((CurrSettings Is Nothing) Or (ItemList Is Nothing)) Then
                Result = False
            ElseIf (ItemList.Count = 0) Then
                Result = False
            End If

            ' Create list of channels to send to
            Dim lstChannels As New List(Of String)
            Dim sb As New System.Text.StringBuilder(5000)

            If (Result) Then
                For Each Msg In ItemList
                    If (Not String.IsNullOrWhiteSpace(Msg.Body)) Then
                        ' Add to string builder
                        If (sb.Length > 0) Then
                            sb.Append("; ")
                            sb.Append(vbLf)
                        End If
                        sb.Append(Msg.Body)

                        ' If MessageID not assigned, set it
                        If (String.IsNullOrWhiteSpace(strMsgID)) Then
                            If (Not String.IsNullOrWhiteSpace(Msg.MessageID)) Then
                                strMsgID = Msg.MessageID
                            End If
                        End If
                    End If
                Next
                If (sb.Length = 0) Then
                    Result = False
                End If
            End If

            If (Result) Then
                ' Create list of channels
                For Each strChannel In CurrSettings.Channels
                    If (Not String.IsNullOrWhiteSpace(strChannel)) Then
                        lstChannels.Add(strChannel)
                    End If
                Next
                If (lstChannels.Count = 0) Then
                    Result = False
                End If
            End If


            If (Result) Then
                ' Create alert object
                MessageID = strMsgID
                AlertMsg = New VAlertMsg(sb.ToString, lstChannels.ToArray)
            End If

            Return Result
        Catch ex As Threading.ThreadAbortException
            Result = False
            Return False
        Catch ex As Exception
            Result = False
            Trace.WriteLine(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Empties both queues, turns the timer off without signaling, and resets the send event so the
    ''' worker does not wake for work that is gone. Every caller in this class already holds
    ''' m_MainLock.
    ''' </summary>
    Private Function ClearAllQueuedItems() As Boolean
        Dim Result As Boolean

        Try
            m_MsgQueue.Clear()
            m_BufferQueue.Clear()
            Me.m_BufferTimer.Enabled = False
            m_SendSignal.Reset()
            Result = True
        Catch ex As Threading.ThreadAbortException
            Result = False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the seconds to wait before the buffer is flushed: NormalTimeout minus the age of the
    ''' oldest queued message, checking the buffer queue first and then the main queue. With
    ''' NormalTimeout 60 and the oldest message stamped 15 seconds ago the result is 45. At 60 or
    ''' more seconds the result is 1, and with nothing queued it is 60.
    ''' </summary>
    Private Function GetBufferTimeout(ByVal NormalTimeout As Int32) As Int32
        Dim Result As Int32
        Dim Msg As BaseAlertMsg = Nothing
        Dim TimeDiff As Int64

        Try
            ' In case of error, set to normal timeout
            Result = NormalTimeout

            ' Get oldest message
            SyncLock (m_MainLock)
                If (m_BufferQueue.Count > 0) Then
                    Msg = m_BufferQueue.Peek
                ElseIf (m_MsgQueue.Count > 0) Then
                    Msg = m_MsgQueue.Peek
                End If
            End SyncLock

            ' Keep here in case of check in future
            If (Msg IsNot Nothing) Then
                ' Math.Abs keeps a timestamp later than now from producing a negative age.
                TimeDiff = Math.Abs(DateDiff(Interval:=DateInterval.Second, _
                                             Date1:=Msg.TimeStamp, _
                                             Date2:=DateTime.UtcNow))
                If (TimeDiff >= NormalTimeout) Then
                    Result = 1
                Else
                    Result = CInt(NormalTimeout - TimeDiff)
                End If
            End If

        Catch ex As Exception
            ' Do nothing else
        Finally
            ' Clamps the result to at least 1, so a NormalTimeout of 0 yields 1 and the timer
            ' never gets a zero interval.
            Result = Math.Max(Result, 1)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Picks the next batch under m_MainLock after PrepareQueueItems has moved messages into the
    ''' buffer. With the timer off and the buffer empty, a BufferLimit of 3 and a main queue of X, Y
    ''' and a SendAlone Z gives X and Y; the next pass gives Z alone. A limit of 0 or less still
    ''' yields one message per pass, because the count check comes after each add.
    ''' </summary>
    Private Function GetQueueItemsForSend(ByVal CurrSettings As VAlertSettings) As List(Of BaseAlertMsg)
        Dim Result As New List(Of BaseAlertMsg)
        Dim MsgAdded As Boolean
        Dim QueueSize As Int32
        Dim Msg As BaseAlertMsg

        Try
            SyncLock (m_MainLock)
                ' Prepare queue
                PrepareQueueItems(CurrSettings)

                ' Get queue buffer size needed for sending, if any
                QueueSize = CurrSettings.BufferLimit

                ' If stop signal set but signaled function did not exit, stop
                ' trying to get more items
                If (Not m_Stopped) Then

                    ' Clear the buffer queue items if any
                    If ((m_BufferQueue.Count > 0) And ((Not m_BufferTimer.Enabled) Or (m_BufferQueue.Count >= QueueSize))) Then
                        ' The buffer is drained only when the timer is off or the buffer has
                        ' reached BufferLimit, taking at most BufferLimit messages; while the
                        ' timer runs below the limit, this pass returns an empty list.
                        While ((m_BufferQueue.Count > 0) And (Not MsgAdded))
                            Msg = m_BufferQueue.Dequeue
                            Result.Add(Msg)
                            If (Result.Count >= QueueSize) Then
                                MsgAdded = True
                            End If
                        End While
                    ElseIf ((m_MsgQueue.Count > 0) And (Not MsgAdded)) Then
                        ' Takes main-queue messages in order up to the limit and stops before a
                        ' SendAlone message unless it is first, in which case it is taken on its
                        ' own.
                        While ((m_MsgQueue.Count > 0) And (Not MsgAdded))
                            Msg = m_MsgQueue.Peek
                            If (Msg.SendAlone) Then
                                MsgAdded = True
                                If (Result.Count = 0) Then
                                    Msg = m_MsgQueue.Dequeue
                                    Result.Add(Msg)
                                End If
                            Else
                                Msg = m_MsgQueue.Dequeue
                                Result.Add(Msg)
                                If (Result.Count >= QueueSize) Then
                                    MsgAdded = True
                                End If
                            End If
                        End While
                    End If
                End If
            End SyncLock

        Catch ex As Threading.ThreadAbortException
            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Result
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Moves messages from the head of the main queue into the buffer queue while buffering is
    ''' allowed and a buffer window is open, meaning the timer is running or the buffer already
    ''' holds messages. It stops at the first SendAlone message so that message keeps its place and
    ''' is sent alone. When alerts are disabled it clears every queue instead.
    ''' </summary>
    Private Sub PrepareQueueItems(ByVal CurrSettings As VAlertSettings)
        Dim Msg As BaseAlertMsg

        Try
            Dim bolPrepDone As Boolean = False
            While (Not bolPrepDone)
                ' If messages are disabled, empty all queues.
                If (Not CurrSettings.Enabled) Then
                    ClearAllQueuedItems()
                    bolPrepDone = True

                ElseIf (m_MsgQueue.Count = 0) Then
                    ' If no messages in main queue, process is done
                    bolPrepDone = True

                Else
                    ' Get value to see if send alone
                    Msg = m_MsgQueue.Peek
                    If (Msg.SendAlone) Then
                        ' If send alone, done
                        bolPrepDone = True

                    ElseIf ((CurrSettings.BufferAllowed) And (m_BufferTimer.Enabled Or (m_BufferQueue.Count > 0))) Then
                        ' Send can buffer messages

                        ' We know a message or more is in the queue.  We also know
                        ' the buffer queue can accept messages at this point.  If we
                        ' have a current message, move it to the buffer queue
                        Msg = m_MsgQueue.Dequeue
                        m_BufferQueue.Enqueue(Msg)

                    Else
                        ' All other cases, done
                        bolPrepDone = True

                    End If

                End If
            End While

        Catch ex As Threading.ThreadAbortException
            Return
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Builds and sends one alert for ItemList and returns whether the client reported success.
    ''' Nothing is sent and no event is raised when stopped or when the settings or list are missing
    ''' or empty. A build failure raises SendAlertComplete with a failure result. Otherwise the
    ''' event follows the attempt, unless the send succeeded, was not a test and
    ''' RaiseFailedSendsOnly is set.
    ''' </summary>
    Private Function PerformSendAlertItems(ByVal CurrSettings As VAlertSettings, _
                                           ByVal ItemList As List(Of BaseAlertMsg), _
                                           ByVal IsTestMessage As Boolean) As Boolean
        Dim Result As Boolean
        Dim AlertMsg As VAlertMsg = Nothing
        Dim MessageID As String = ""

        Try
            Result = False
            If (Not m_Stopped And (CurrSettings IsNot Nothing) And (ItemList IsNot Nothing) AndAlso (Not ItemList.Count = 0)) Then
                Dim MsgResult As SendVAlertResult
                Dim WaitHandles() As System.Threading.WaitHandle

                ' Using disposes the client after each call, so every send gets a fresh client and
                ' web request.
                Using alertClients As New VAlertClient(Me.LocalIP)
                    If (Not BuildMsgForItems(CurrSettings, ItemList, AlertMsg, MessageID)) Then
                        ' Do not perform send, cannot build message.  Values may be invalid.
                        alertClients.SetResult(False, "Unable to build alert message.  Settings may be invalid.")
                        RaiseEvent SendAlertComplete(Me, alertClients.GetLastResult(IsTestMessage, MessageID))
                    Else
                        If (Not m_Stopped And AlertMsg IsNot Nothing) Then
                            Try
                                ' Create web request and start the message send
                                If (alertClients.CreateWebRequest(CurrSettings, m_AlertAPI.SendURL, m_Cookies)) Then
                                    If (alertClients.StartSendMsg(AlertMsg)) Then
                                        ' Wait for finish, force closure after certain time 
                                        If (IsTestMessage) Then
                                            ' A test send also waits on m_TestCancel, so
                                            ' CancelTestMessage or a newer SendTestMessage can end
                                            ' it.
                                            ReDim WaitHandles(2)
                                            WaitHandles(2) = m_TestCancel
                                        Else
                                            ReDim WaitHandles(1)
                                        End If
                                        WaitHandles(0) = m_StopSignal
                                        WaitHandles(1) = alertClients.DoneSignal
                                        ' WaitAny returns the index of the handle that was set, so
                                        ' only 1, the client's DoneSignal, means the send
                                        ' finished; stop (0), test cancel (2) or the timeout all
                                        ' cancel it. SendTimeout is in seconds, so 30 waits 30000
                                        ' ms.
                                        If (System.Threading.WaitHandle.WaitAny(WaitHandles, CurrSettings.SendTimeout * 1000) <> 1) Then
                                            ' Either stop called or timeout:
                                            alertClients.CancelSend("Attempt to send alert timed out or was canceled.")
                                        End If
                                    End If
                                End If

                            Catch ex As Threading.ThreadAbortException
                                ' Do nothing
                            Catch ex As Exception
                                Trace.WriteLine(ex.ToString)
                            Finally
                                ' Destroy web request
                                alertClients.DestroyWebRequest()

                                ' Raise event.  As send was performed, set the result as test
                                ' message so ALL test events are raised
                                MsgResult = alertClients.GetLastResult(IsTestMessage, MessageID)
                                ' Read in the Finally, so the result is reported after every
                                ' attempt that reached this point, including ones where creating
                                ' or starting the request failed.
                                Result = MsgResult.SendResult
                                If (IsTestMessage) Or (Not Result) Or (Not Me.RaiseFailedSendsOnly) Then
                                    RaiseEvent SendAlertComplete(Me, MsgResult)
                                End If
                            End Try
                        End If
                    End If
                End Using
            End If

            Return Result
        Catch ex As Threading.ThreadAbortException
            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' Runs after each normal send to schedule the next pass. It wakes the worker again when the
    ''' buffer queue is due or the main queue has messages. It arms the buffer timer only after a
    ''' successful send that was not SendAlone, while buffering is allowed and the buffer is below
    ''' its limit. So the first message goes out at once and later ones collect in the buffer until
    ''' the timer fires or the limit is reached; after a failed send the timer is not armed.
    ''' </summary>
    Private Sub SetSignalsAfterSend(ByVal SendResult As Boolean, ByVal SendAlone As Boolean)
        Dim CurrSettings As VAlertSettings
        Dim BufferLimit As Int32
        Dim BufferTimeout As Int32

        Try
            SyncLock (m_MainLock)
                ' If we are stopping, we are done
                If (Not m_Stopped) Then
                    ' Make new set of current settings in case they have changed
                    CurrSettings = Me.m_AlertValues.Clone

                    ' Get buffer limit if changed
                    If (Not CurrSettings Is Nothing) Then
                        BufferLimit = CurrSettings.BufferLimit

                        ' If messages are disabled, clear all queues
                        If (Not CurrSettings.Enabled) Then
                            ' Disabled settings discard queued messages here too, as in the
                            ' AlertValues setter.
                            ClearAllQueuedItems()

                        Else
                            ' If items in buffer queue and buffer is not enabled or it is at the buffer limit, set signal
                            ' to send it at the next go around.
                            If ((m_BufferQueue.Count > 0) And ((Not m_BufferTimer.Enabled) Or (m_BufferQueue.Count >= BufferLimit))) Then
                                ' A due buffer is sent first; otherwise a waiting main queue is
                                ' signaled, so a message that arrived during the send is not left
                                ' idle.
                                m_SendSignal.Set()

                            ElseIf (m_MsgQueue.Count > 0) Then
                                m_SendSignal.Set()

                            End If

                            ' See if we have to set buffer timer based on results of send.
                            If ((CurrSettings.BufferAllowed) AndAlso SendResult And (Not SendAlone) AndAlso (Not m_BufferQueue.Count >= BufferLimit)) Then
                                ' Reload current timeout and set timer
                                m_BufferTimer.Enabled = False
                                ' The timer is disabled before Interval changes and enabled again,
                                ' so the countdown restarts from the new value.
                                BufferTimeout = GetBufferTimeout(CurrSettings.BufferTimeout)
                                ' GetBufferTimeout returns seconds and the timer takes
                                ' milliseconds, so 45 becomes 45000.
                                m_BufferTimer.Interval = CDbl(BufferTimeout * 1000)
                                m_BufferTimer.Enabled = True
                            End If

                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Threading.ThreadAbortException
            Return
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

#Region "Test Message"

    ''' <summary>
    ''' The manual-reset event stays set until the next SendTestMessage resets it, so a test send
    ''' that is currently waiting ends early.
    ''' </summary>
    Public Sub CancelTestMessage()
        ' Simply set the cancel signal
        Try
            SyncLock (m_TestLock)
                m_TestCancel.Set()
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Hands one test send with its own settings to the worker, using MessageID when it parses as a
    ''' GUID. It returns False while an earlier test still waits for the worker, when TestVals is
    ''' Nothing, or when the worker is not running. The test message is SendAlone and goes through
    ''' the worker's test path, which bypasses both queues and the buffer timer.
    ''' </summary>
    Public Function SendTestMessage(ByVal MessageID As String, ByVal TestVals As VAlertSettings) As Boolean
        Dim Result As Boolean
        Dim TestMsg As BaseAlertMsg

        Try
            Result = False
            SyncLock (m_TestLock)
                If ((m_TestMsg Is Nothing) AndAlso (Not TestVals Is Nothing) AndAlso (m_WorkThread IsNot Nothing) AndAlso (m_WorkThread.IsAlive)) Then
                    ' Cancel any test send in progress
                    Me.m_TestCancel.Set()

                    ' Create the test message to send
                    TestMsg = New BaseAlertMsg(MessageID)
                    TestMsg.TimeStamp = DateTime.UtcNow
                    TestMsg.SendAlone = True
                    TestMsg.Body = "This is a test message from '" & My.Application.Info.Title & "' to verify alert settings."

                    ' Set the thread signals
                    Try
                        ' Cancel is reset before the test signal is set, so the new test send does
                        ' not find m_TestCancel already set and cancel itself at once.
                        m_TestMsg = TestMsg
                        m_TestSettings = TestVals
                        Me.m_TestCancel.Reset()
                        Me.m_TestSignal.Set()
                        Result = True
                    Catch ex As Exception
                        m_TestMsg = Nothing
                        m_TestSettings = Nothing
                    End Try

                End If
            End SyncLock

            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Result
        End Try

    End Function

#End Region

#Region "Thread Functions"

    ''' <summary>
    ''' Starts the worker if none exists, or if the previous one has died, after StopManager cleans
    ''' it up. Starting, or StartFresh on a live worker, clears the stop state and every queued
    ''' message. The thread is not started while SendURL is blank, yet the function still returns
    ''' True; it returns False only when an exception is traced.
    ''' </summary>
    Public Function StartManager(ByVal StartFresh As Boolean) As Boolean
        Dim Result As Boolean = True
        Dim StartThread As Boolean = False

        Try
            If (m_WorkThread Is Nothing) Then
                StartThread = True
            ElseIf (Not m_WorkThread.IsAlive) Then
                Me.StopManager()
                StartThread = True
            End If

            If (StartThread Or (StartFresh)) Then
                SyncLock (m_MainLock)
                    m_Stopped = False
                    m_StopSignal.Reset()
                    ClearAllQueuedItems()
                End SyncLock
            End If

            ' Do not start without a send URL
            If (StartThread AndAlso String.IsNullOrWhiteSpace(m_AlertAPI.SendURL)) Then StartThread = False

            ' Start thread
            If (StartThread) Then
                m_WorkThread = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.ProcessAlertQueue))
                m_WorkThread.Start()
            End If

            Return Result
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets the stop flag and event first so the worker leaves its wait, then waits up to
    ''' STOP_TIMEOUT for it to end and aborts it otherwise. Each step has its own Try, so a failure
    ''' in one does not skip the rest, and the queues are cleared last.
    ''' </summary>
    Public Sub StopManager()
        ' Just set the stop, the dispose will make sure things are closed.
        Try
            m_Stopped = True
            m_StopSignal.Set()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Try
            ' Stop the buffer timer.
            StopBufferTimer()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Try
            ' Check the thread.  If alive, give it some time to die
            If (m_WorkThread IsNot Nothing) Then
                ' Join returns False when the worker is still running after STOP_TIMEOUT
                ' milliseconds.
                If ((m_WorkThread.IsAlive) AndAlso (Not m_WorkThread.Join(STOP_TIMEOUT))) Then
                    m_WorkThread.Abort()
                End If
                m_WorkThread = Nothing
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Try
            ' Make sure to clear all items
            SyncLock (m_MainLock)
                ClearAllQueuedItems()
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#Region "Thread Function"

    ''' <summary>
    ''' Worker loop. WaitAny returns the lowest index among handles that are set, so a stop beats a
    ''' test and a test beats a normal send; an auto-reset send event that was also set stays set
    ''' and is handled on the next pass. m_Stopped is checked before and after each wait and in the
    ''' Finally, so a stop ends the loop without another send.
    ''' </summary>
    Private Sub ProcessAlertQueue()
        Dim NormalExit As Boolean
        Dim sigPos As Int32
        Dim Signals(2) As System.Threading.WaitHandle
        Dim ResetBuffer As Boolean
        Dim SendAlone As Boolean

        Try
            ' Set up the signals to wait on
            NormalExit = False
            Signals(0) = m_StopSignal
            Signals(1) = m_TestSignal
            Signals(2) = m_SendSignal

            While (Not NormalExit)
                Try
                    If (Me.m_Stopped) Then
                        ' Stop ordered after processing
                        NormalExit = True
                        Exit While
                    End If

                    Dim CurrSettings As VAlertSettings
                    Dim MsgList As List(Of BaseAlertMsg) = Nothing

                    ResetBuffer = False
                    SendAlone = False
                    CurrSettings = Nothing

                    ' Wait for signal from first to continue
                    sigPos = System.Threading.WaitHandle.WaitAny(Signals)
                    If (Me.m_Stopped) Then
                        ' Stop has been called or in queue
                        NormalExit = True
                        Exit While
                    ElseIf (sigPos = 1) Then
                        ' Process test message and settings
                        SyncLock (m_TestLock)
                            ' The pending test is taken and the shared fields are cleared under
                            ' m_TestLock, so SendTestMessage can accept a new request once this
                            ' one is picked up. If no test is pending, MsgList stays Nothing and
                            ' the send call returns False at once.
                            If (m_TestMsg IsNot Nothing) Then
                                Try
                                    MsgList = New List(Of BaseAlertMsg)
                                    MsgList.Add(m_TestMsg)
                                    CurrSettings = m_TestSettings.Clone
                                Catch ex As Threading.ThreadAbortException
                                    NormalExit = True
                                    Exit While
                                Catch ex As Exception
                                    Trace.WriteLine(ex.ToString)
                                Finally
                                    m_TestMsg = Nothing
                                    m_TestSettings = Nothing
                                End Try
                            End If
                        End SyncLock

                        ' If we have a message and settings, proceed with send
                        If (Not NormalExit) Then
                            ' Perform send
                            ResetBuffer = PerformSendAlertItems(CurrSettings, MsgList, True)
                        End If
                    Else
                        ' Get the current settings
                        CurrSettings = m_AlertValues.Clone

                        ' Get a list of current message items, but not to exceed the buffer size given
                        MsgList = GetQueueItemsForSend(CurrSettings)

                        ' If there is only one item in the list, set the alone value based
                        ' on whether it will be sent alone or not.  The very fact that it is the only
                        ' item in the list and the buffer limit is at least 1 says it can go alone or not.
                        If ((MsgList IsNot Nothing) AndAlso (MsgList.Count = 1)) Then
                            ' SendAlone is reported only for a one-message batch, and
                            ' SetSignalsAfterSend uses it to skip arming the timer. A test send
                            ' never reaches SetSignalsAfterSend, so it leaves the timer and queues
                            ' as they were.
                            SendAlone = MsgList(0).SendAlone
                        End If

                        ' I have the items, now send
                        ResetBuffer = PerformSendAlertItems(CurrSettings, MsgList, False)

                        ' Adjust the timers and flags so that the next go around
                        ' will process what needs to go next.
                        SetSignalsAfterSend(ResetBuffer, SendAlone)
                    End If

                Catch ex As Threading.ThreadAbortException
                    NormalExit = True
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    If (Me.m_Stopped) Then NormalExit = True
                End Try

            End While

        Catch ex As Threading.ThreadAbortException
            Return
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region
#End Region

#Region "Private Declarations"

#Region "Thread Items"

    ''' <summary>
    ''' Set by StopManager and cleared by StartManager; the worker checks it at each step, so a stop
    ''' takes effect between sends.
    ''' </summary>
    Private m_Stopped As Boolean
    Private m_Disposed As Boolean
    Private m_WorkThread As System.Threading.Thread
    ''' <summary>
    ''' Guards both queues and the buffer timer, which are used by callers, the worker and the timer
    ''' callback.
    ''' </summary>
    Private m_MainLock As Object
    ''' <summary>
    ''' Serializes AlertValues assignments and is taken before m_MainLock in the setter.
    ''' </summary>
    Private m_SettingsLock As Object

#End Region

    Private m_Cookies As Net.CookieContainer
    Private m_AlertAPI As VAlertAPI
    Private m_AlertValues As VAlertSettings

    Private m_SendSignal As System.Threading.AutoResetEvent
    Private m_StopSignal As System.Threading.ManualResetEvent

    ' Normal message queue and buffer message queue
    Private m_MsgQueue As Queue(Of BaseAlertMsg)
    ''' <summary>
    ''' Holds messages collected while the buffer window is open; they are sent together when the
    ''' timer fires or BufferLimit is reached.
    ''' </summary>
    Private m_BufferQueue As Queue(Of BaseAlertMsg)
    Private m_BufferTimer As Timers.Timer

#Region "Test Message Settings"

    ''' <summary>
    ''' Guards m_TestMsg and m_TestSettings, which SendTestMessage hands to the worker.
    ''' </summary>
    Private m_TestLock As Object
    Private m_TestSettings As VAlertSettings
    Private m_TestSignal As System.Threading.AutoResetEvent
    Private m_TestCancel As System.Threading.ManualResetEvent
    ''' <summary>
    ''' Not Nothing only while a test request waits for the worker to pick it up.
    ''' </summary>
    Private m_TestMsg As BaseAlertMsg = Nothing

#End Region

#End Region

End Class
