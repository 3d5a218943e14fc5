' Runs a UDP heartbeat check against a set of remote items and reports each item as Passed,
' Failed, NotConnected or Unknown to the shared server state manager. StartClient binds a UDP
' socket to a local address and control port and starts a background thread that reads replies and
' marks the matching test items as answered. A one-second timer re-syncs the item list from the
' state manager, staggers send times after a fresh start, sends request packets and turns missing
' replies into failures. m_MainSettings is written by callers under m_MainLock, and the timer
' reads its own cloned snapshot, m_TimerSettings. The timer shuts itself off after several idle
' ticks and is turned back on by state-manager events or by a later StartClient call.
Option Strict On
Option Explicit On

Imports StatusMonitor.DataItems
Imports Settings = StatusMonitor.Settings
Imports StatusMonitor.StateManager

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Timers
Imports System.Threading

Imports StatusMonitor.Support

Friend Class HBManager
Implements IDisposable

   Private Const LOCAL_TEST_METHOD As Enums.TestMethods = Enums.TestMethods.Heartbeat
   Private Const HB_REQUEST As String = "900"
   Private Const HB_REPLY As String = "490"
   Private Const HEADER_SIZE As Integer = 64
   Private Const DATA_SIZE As Integer = 64
   ''' <summary>
   ''' Packet layout is 160 bytes: a 64-byte ASCII header at offset 0, then 32 bytes that stay zero,
   ''' then a 64-byte item ID area from 96 to 159 (64 + 32 = 96, 96 + 64 = 160).
   ''' </summary>
   Private Const DATA_OFFSET As Integer = 96
   Private Const PACKET_SIZE As Integer = 160
   ''' <summary>
   ''' Receive buffer size; it is larger than PACKET_SIZE so longer datagrams can still be read
   ''' whole.
   ''' </summary>
   Private Const BUFFER_SIZE As Integer = 4096
   ''' <summary>
   ''' After every 10 sends in one pass, the sender sleeps 1 ms so a large item list is not sent in
   ''' one burst.
   ''' </summary>
   Private Const SEND_SLEEP_COUNT As Integer = 10
   ''' <summary>
   ''' Number of consecutive idle ticks (about 5 seconds at the 1000 ms interval) after which the
   ''' timer disables itself.
   ''' </summary>
   Private Const STOP_TICKS As Integer = 5
   ''' <summary>
   ''' Milliseconds StopClient waits for the receive thread to exit before aborting it.
   ''' </summary>
   Private Const STOP_TIMEOUT As Integer = 2000
   Private Const SIO_UDP_CONNRESET As Integer = -1744830452

   ''' <summary>
   ''' True only while a socket is bound and the receive thread is running with heartbeat enabled;
   ''' set in the Finally of StartClient and cleared by StopClient.
   ''' </summary>
   Private m_Active As Boolean = False
   Private m_Disposed As Boolean = False
   ''' <summary>
   ''' Set when caller settings are copied into m_MainSettings; the timer thread then re-clones them
   ''' on its next tick.
   ''' </summary>
   Private m_NewSettings As Boolean = False
   ''' <summary>
   ''' One-shot request to restagger and reset all test items; consumed and cleared by
   ''' PrepareForFreshStart.
   ''' </summary>
   Private m_FreshStartAll As Boolean = False

   ''' <summary>
   ''' Guards settings, socket, timer and state transitions; SyncLock is re-entrant on the same
   ''' thread, so nested calls such as StartClient into HBState or GetPortStateEventArgs do not
   ''' deadlock.
   ''' </summary>
   Private m_MainLock As Object
   ''' <summary>
   ''' Counts consecutive ticks with nothing to do (inactive, no items, or paused); it reaches
   ''' STOP_TICKS before the timer stops and is reset by ResetTimer.
   ''' </summary>
   Private m_StopCount As Integer = 0
   ''' <summary>
   ''' Reentry counter for HandleTimerEvent; only the caller that raises it from 0 to 1 does any
   ''' work.
   ''' </summary>
   Private m_TickCount As Integer = 0
   Private m_LocalIP As String = ""
   ''' <summary>
   ''' Last HeartbeatID taken from the state manager; a binary mismatch with the current value
   ''' triggers a resync of m_TestItems.
   ''' </summary>
   Private m_HeartbeatID As String = ""
   ''' <summary>
   ''' Reused request packet: the header is filled once by InitSendPacket, and each send overwrites
   ''' only the item ID area before transmitting.
   ''' </summary>
   Private m_SendPacket As Byte()
   Private m_Client As Socket
   Private m_ReceiveThread As Thread

   Private m_State As ServerStateManager
   Private m_Timer As System.Timers.Timer
   ''' <summary>
   ''' Live settings written by StartClient under m_MainLock.
   ''' </summary>
   Private m_MainSettings As Settings.HeartbeatSettings
   ''' <summary>
   ''' Snapshot cloned from m_MainSettings by the timer thread; it is Nothing until the first tick,
   ''' which forces the first clone.
   ''' </summary>
   Private m_TimerSettings As Settings.HeartbeatSettings
   Private m_StopSignal As StopSignal
   ''' <summary>
   ''' Items keyed by item ID; add and remove are wrapped in SyncLock m_TestItems because the
   ''' receive thread looks up items under that same lock.
   ''' </summary>
   Private m_TestItems As Dictionary(Of String, HeartbeatTest)

   Public Event StartFailure(ByVal sender As Object, ByVal e As PortStateEventArgs)
   Public Event StateChanged(ByVal sender As Object, ByVal e As PortStateEventArgs)

   ''' <summary>
   ''' Builds the reusable send packet and the timer, and hooks the state-manager events; the timer
   ''' is left disabled until StartClient or an event enables it. A failure in either step is traced
   ''' and reported as one error log entry.
   ''' </summary>
   Public Sub New(ByVal StateObj As ServerStateManager)
      Dim NoErrors As Boolean = True

      Try
         m_State = StateObj
         m_MainLock = New Object
         m_TimerSettings = Nothing
         m_MainSettings = New Settings.HeartbeatSettings
         m_StopSignal = New StopSignal
         m_TestItems = New Dictionary(Of String, HeartbeatTest)

         If Not InitSendPacket() Then NoErrors = False
         If Not CreateTimer() Then NoErrors = False

      Catch ex As Exception
         NoErrors = False
         Trace.WriteLine(ex.ToString)
      Finally
         If (Not NoErrors) Then Common.RaiseLog(Me, New LogEventArgs(Enums.LogLevels.Error, Enums.LogStyles.Error, "Unexpected errors creating heartbeat manager"))
      End Try
   End Sub

   Public ReadOnly Property Active() As Boolean
      Get
         Return m_Active
      End Get
   End Property

   Public ReadOnly Property HBPort() As Integer
      Get
         Dim intRVal As Integer

         SyncLock m_MainLock
            intRVal = m_MainSettings.ControlPort
         End SyncLock

         Return intRVal
      End Get
   End Property

   ''' <summary>
   ''' Derived state: heartbeat enabled and bound gives Active, enabled but not bound gives
   ''' FailedStart, disabled with items present gives Testing, otherwise None.
   ''' </summary>
   Public ReadOnly Property HBState As Enums.PortStates
      Get
         Dim enmRVal As Enums.PortStates = Enums.PortStates.None

         SyncLock m_MainLock
            If (m_MainSettings.EnableHB) Then
               If (m_Active) Then
                  enmRVal = Enums.PortStates.Active
               Else
                  enmRVal = Enums.PortStates.FailedStart
               End If
            Else
               If (m_TestItems.Count > 0) Then
                  enmRVal = Enums.PortStates.Testing
               Else
                  enmRVal = Enums.PortStates.None
               End If
            End If
         End SyncLock

         Return enmRVal
      End Get
   End Property

   Public ReadOnly Property LocalIP As String
      Get
         Return m_LocalIP
      End Get
   End Property

   Public ReadOnly Property ShouldBeEnabled As Boolean
      Get
         Dim blnRVal As Boolean

         SyncLock m_MainLock
            blnRVal = m_MainSettings.EnableHB
         End SyncLock

         Return blnRVal
      End Get
   End Property

#Region "IDisposable Support"

   ''' <summary>
   ''' Sets the disposed flag first, so the timer handler and the item loops bail out, then tears
   ''' down the timer and event hooks, the socket and thread, and finally the stop signal. Errors
   ''' are swallowed so Dispose never throws.
   ''' </summary>
   Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
      Try
         If (Not Me.m_Disposed) Then
            m_Disposed = True

            If (disposing) Then
               SyncLock m_MainLock
                  DestroyTimer()
                  ' StopClient is called without hiding events, so disposing an active manager can
                  ' still raise StateChanged.
                  StopClient()
                  DestroyStopSignal()
               End SyncLock
            End If
         End If
      Catch ex As Exception

      End Try
   End Sub

   Public Overloads Sub Dispose() Implements IDisposable.Dispose
      Try
         Dispose(True)
         GC.SuppressFinalize(Me)
      Catch ex As Exception

      End Try
   End Sub

   Private Sub DestroyStopSignal()
      Try
         If (m_StopSignal IsNot Nothing) Then
            Call m_StopSignal.Dispose()
            m_StopSignal = Nothing
         End If
      Catch ex As Exception

      End Try
   End Sub

#End Region

   ''' <summary>
   ''' Snapshots state, local IP and port under one lock so the three values agree with each other.
   ''' </summary>
   Public Function GetPortStateEventArgs() As PortStateEventArgs
      Dim PortArgsObj As PortStateEventArgs

      SyncLock m_MainLock
         PortArgsObj = New PortStateEventArgs(HBState, LocalIP, HBPort)
      End SyncLock

      Return PortArgsObj
   End Function

   ''' <summary>
   ''' These overloads fill in the missing argument from the current local IP or the current
   ''' settings and defer to the full overload under the lock.
   ''' </summary>
   Public Function StartClient() As Boolean
      Dim blnRVal As Boolean

      SyncLock m_MainLock
         blnRVal = StartClient(m_LocalIP, m_MainSettings)
      End SyncLock

      Return blnRVal
   End Function

   Public Function StartClient(ByVal IPAddr As String) As Boolean
      Dim blnRVal As Boolean

      SyncLock m_MainLock
         blnRVal = StartClient(IPAddr, m_MainSettings)
      End SyncLock

      Return blnRVal
   End Function

   Public Function StartClient(ByVal HBValues As Settings.HeartbeatSettings) As Boolean
      Dim blnRVal As Boolean

      SyncLock m_MainLock
         blnRVal = StartClient(m_LocalIP, HBValues)
      End SyncLock

      Return blnRVal
   End Function

   ''' <summary>
   ''' Applies new settings and rebuilds the socket only when heartbeat is enabled and the port or
   ''' interface changed or the client is not active. Returns False for null settings, a failed
   ''' settings copy, a blank or unparsable address, or a bind error. Heartbeat being disabled
   ''' leaves the result True but still stops any running client.
   ''' </summary>
   Public Function StartClient(ByVal IPAddr As String, _
                               ByVal HBValues As Settings.HeartbeatSettings) As Boolean
      Dim blnSuccess As Boolean
      Dim blnRebuild As Boolean
      Dim enmOldState As Enums.PortStates
      Dim intOldPort As Integer
      Dim strOldIntf As String = ""
      Dim intNewPort As Integer
      Dim ipTemp As IPAddress = Nothing
      Dim ioptValIn As Byte() = New Byte(3) {}
      Dim ioptValOut As Byte() = New Byte(3) {}

      SyncLock m_MainLock
         blnSuccess = True
         If (HBValues Is Nothing) Then
            blnSuccess = False
         Else
            Try
               enmOldState = HBState
               intOldPort = HBPort         'Last used control port for heartbeat
               strOldIntf = m_LocalIP      'Last interface on which we received packets
               intNewPort = HBValues.ControlPort 'Port should equal intOldPort unless we failed the start

               ' The local IP is recorded before validation, so a rejected address is still
               ' reported by LocalIP and in the events.
               m_LocalIP = IPAddr

               'Update the main settings if anything has changed
               If (Not m_MainSettings.Equals(HBValues)) Then
                  If (m_MainSettings.CopyProperties(HBValues)) Then
                     m_NewSettings = True
                  Else
                     blnSuccess = False
                  End If
               End If

               If (blnSuccess) Then
                  If (String.IsNullOrWhiteSpace(IPAddr)) Then
                     blnSuccess = False
                  Else
                     ' Example: port 5000 to 5000, same interface, already active gives no
                     ' rebuild; changing only the port to 5001 rebuilds the socket and receive
                     ' thread.
                     If (m_MainSettings.EnableHB AndAlso ((intNewPort <> intOldPort) Or _
                         (IPAddr <> strOldIntf) Or (Not m_Active))) Then
                        blnRebuild = True
                        ' The old socket and thread must be gone before binding, because the new
                        ' bind may reuse the same address and port; events are hidden here and
                        ' raised once in the Finally instead.
                        StopClient(True)
                        ' Clears the stop flag left set by StopClient; without this, the new
                        ' receive thread would exit at once.
                        Call m_StopSignal.Reset()

                        If (Not IPAddress.TryParse(IPAddr, ipTemp)) Then
                           blnSuccess = False
                           ipTemp = Nothing
                        End If

                        If (blnSuccess) Then
                           Try
                              m_Client = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                              Call m_Client.Bind(New IPEndPoint(ipTemp, intNewPort))
                              Try
                                 ' Failure of this socket control call is ignored, so binding
                                 ' still counts as success.
                                 Call m_Client.IOControl(SIO_UDP_CONNRESET, ioptValIn, ioptValOut)
                              Catch ex As Exception

                              End Try
                           Catch ex As Exception
                              blnSuccess = False
                           End Try
                        End If

                        If (blnSuccess) Then
                           m_ReceiveThread = New Thread(AddressOf ReceivePackets)
                           Call m_ReceiveThread.Start()
                        End If
                     End If
                  End If
               End If
            Catch ex As Exception
               blnSuccess = False
               Trace.WriteLine(ex.ToString)
            Finally
               ' Any failure path, and also a disabled heartbeat, ends with the client stopped;
               ' StartFailure is raised only when heartbeat was meant to be enabled.
               If (blnSuccess And m_MainSettings.EnableHB) Then
                  m_Active = True
               Else
                  StopClient(True)
                  blnRebuild = False
                  If (m_MainSettings.EnableHB) Then RaiseEvent StartFailure(Me, GetPortStateEventArgs())
               End If

               Dim args As PortStateEventArgs = GetPortStateEventArgs()
               ' StateChanged fires only if state, interface or port actually differs from the
               ' values captured at entry.
               If (args.State <> enmOldState) Or _
                  (args.LocalIP <> strOldIntf) Or _
                  (args.Port <> intOldPort) Then RaiseEvent StateChanged(Me, args)

               ' Always re-enables the timer; a socket rebuild also asks for a fresh start of all
               ' items so they are restaggered from the new socket.
               ResetTimer(True, blnRebuild)
            End Try
         End If
      End SyncLock

      Return blnSuccess
   End Function

   Public Sub StopClient()
      Call StopClient(False)
   End Sub

   ''' <summary>
   ''' Marks the client inactive and signals the receive loop, then closes the socket so a blocking
   ''' Receive returns, then waits for the thread, and only after that disposes the socket.
   ''' HideEvents lets StartClient suppress the intermediate StateChanged.
   ''' </summary>
   Public Sub StopClient(ByVal HideEvents As Boolean)
      Dim enmOldState As Enums.PortStates
      Dim args As PortStateEventArgs

      SyncLock m_MainLock
         Try
            enmOldState = HBState
            m_Active = False
            m_StopSignal.SetSignal()
         Catch ex As Exception
            Trace.WriteLine(ex.ToString)
         Finally
            If (Not HideEvents) Then
               args = GetPortStateEventArgs()
               ' Only a change of the derived port state is reported here; IP and port are
               ' unchanged by stopping.
               If (args.State <> enmOldState) Then RaiseEvent StateChanged(Me, args)
            End If
         End Try

         Try
            If (m_Client IsNot Nothing) Then Call m_Client.Close()
         Catch ex As Exception
            Trace.WriteLine(ex.ToString)
         End Try

         Try
            If (m_ReceiveThread IsNot Nothing) Then
               If (m_ReceiveThread.IsAlive) Then
                  ' Waits up to STOP_TIMEOUT for the receive loop to see the stop signal; a thread
                  ' still running after that is aborted.
                  If (Not m_ReceiveThread.Join(STOP_TIMEOUT)) Then
                     m_ReceiveThread.Abort()
                  End If
               End If
               m_ReceiveThread = Nothing
            End If
         Catch ex As Exception
            Trace.WriteLine(ex.ToString)
         End Try

         Try
            If (m_Client IsNot Nothing) Then
               Call m_Client.Dispose()
               m_Client = Nothing
            End If
         Catch ex As Exception
            Trace.WriteLine(ex.ToString)
         End Try
      End SyncLock
   End Sub

   ''' <summary>
   ''' Creates a 1-second auto-reset timer that starts disabled, and subscribes to the three
   ''' state-manager events. It returns False when a timer already exists, so it takes effect only
   ''' once per instance.
   ''' </summary>
   Private Function CreateTimer() As Boolean
      Dim blnSuccess As Boolean

      Try
         blnSuccess = True
         SyncLock m_MainLock
            If (m_Timer IsNot Nothing) Then
               blnSuccess = False
            Else
               m_Timer = New System.Timers.Timer
               m_Timer.AutoReset = True
               m_Timer.Interval = 1000
               AddHandler m_Timer.Elapsed, AddressOf HandleTimerEvent
               AddHandler m_State.PausedStateChanged, AddressOf HandlePausedStateChanged
               AddHandler m_State.TestItemNowRequested, AddressOf HandleTestItemNowRequested
               AddHandler m_State.HeartbeatItemsChanged, AddressOf HandleHeartbeatItemsChanged
            End If
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         blnSuccess = False
      End Try

      Return blnSuccess
   End Function

   ''' <summary>
   ''' Disables the timer first so no new ticks start, then detaches every handler added by
   ''' CreateTimer before disposing it.
   ''' </summary>
   Private Sub DestroyTimer()
      Try
         SyncLock m_MainLock
            If (m_Timer IsNot Nothing) Then
               m_Timer.Enabled = False
               RemoveHandler m_State.HeartbeatItemsChanged, AddressOf HandleHeartbeatItemsChanged
               RemoveHandler m_State.TestItemNowRequested, AddressOf HandleTestItemNowRequested
               RemoveHandler m_State.PausedStateChanged, AddressOf HandlePausedStateChanged
               RemoveHandler m_Timer.Elapsed, AddressOf HandleTimerEvent
               Call m_Timer.Dispose()
               m_Timer = Nothing
            End If
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' An item-list change restarts the timer; the resync itself happens in SynchTestList on the
   ''' next tick, when the HeartbeatID differs.
   ''' </summary>
   Private Sub HandleHeartbeatItemsChanged(ByVal sender As Object, ByVal e As ItemsChangedEventArgs)
      Try
         ResetTimer(True, e.FreshStartAll)
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Resuming from pause forces every item to be restaggered and reset; pausing itself is handled
   ''' by the tick code.
   ''' </summary>
   Private Sub HandlePausedStateChanged(ByVal sender As Object, ByVal e As PausedEventArgs)
      Try
         If (Not e.Paused) Then
            ResetTimer(True, True)
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Requests for IDs not in m_TestItems are ignored; a known item is sent on the next tick
   ''' regardless of its interval.
   ''' </summary>
   Private Sub HandleTestItemNowRequested(ByVal sender As Object, ByVal e As TestItemEventArgs)
      Dim TestItemObj As HeartbeatTest = Nothing

      Try
         If (m_TestItems.TryGetValue(e.ItemID, TestItemObj)) Then
            TestItemObj.TestNow = True
            ResetTimer(True)
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Each tick refreshes the settings snapshot if needed, updates the idle counter, resyncs the
   ''' item list, optionally restaggers all items, processes sends and results, and finally may
   ''' disable the timer. Overlapping ticks do nothing because only the first increment of
   ''' m_TickCount proceeds.
   ''' </summary>
   Private Sub HandleTimerEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
      'Prevent reentry because this routine can overrun the timer interval
      If (m_Disposed) Then Exit Sub
      Try
         If (Interlocked.Increment(m_TickCount) = 1) Then
            If (m_NewSettings Or (m_TimerSettings Is Nothing)) Then
               'Update the copy of Heartbeat settings values (will only occur once per change)
               SyncLock m_MainLock
                  m_NewSettings = False
                  If (m_TimerSettings IsNot Nothing) Then
                     ' A changed send interval means the old staggered LastSend times no longer
                     ' fit, so a full fresh start is queued.
                     If (m_TimerSettings.SendInterval <> m_MainSettings.SendInterval) Then
                        m_FreshStartAll = True
                     End If
                  End If
                  m_TimerSettings = m_MainSettings.Clone()
               End SyncLock
            End If

            'Reset the stop counter to zero if Heartbeat is active, otherwise increment it
            If (m_Active AndAlso (m_TestItems.Count > 0) AndAlso (Not m_State.Paused)) Then
               Call Interlocked.Exchange(m_StopCount, 0)
            Else
               Call Interlocked.Increment(m_StopCount)
            End If
            ' The resync runs before the fresh start and the processing, so new or changed items
            ' are handled in this same tick.
            Call SynchTestList()

            'Do a one-time reset of the testing queues if requested (this will force an
            'immediate performance of all active tests in the following code sections)
            If (m_FreshStartAll) Then
               Call PrepareForFreshStart()
            End If

            'Go through each test item and check if something should happen for it
            Call ProcessTestItems()

            'Once we've reached the threshold, shut off the timer until something happens
            If (m_StopCount >= STOP_TICKS) Then
               SyncLock m_MainLock
                  ' The condition is checked again under the lock, since a StartClient or event on
                  ' another thread may have reset the counter or activated the client in between.
                  If (m_StopCount >= STOP_TICKS) Then
                     If (Not m_Active OrElse (m_TestItems.Count = 0) OrElse (m_State.Paused)) Then
                        ResetTimer(False)
                     End If
                  End If
               End SyncLock
            End If
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      Finally
         ' Decremented in the Finally so an exception in a tick never blocks every later tick.
         Call Interlocked.Decrement(m_TickCount)
      End Try
   End Sub

   Private Sub ResetTimer(ByVal Enabled As Boolean)
      Call ResetTimer(Enabled, False)
   End Sub

   ''' <summary>
   ''' Enabling or disabling both zero the idle counter. The fresh-start request is recorded only
   ''' when enabling, so a disable call never queues a restagger.
   ''' </summary>
   Private Sub ResetTimer(ByVal Enabled As Boolean, ByVal FreshStartAll As Boolean)
      Try
         SyncLock m_MainLock
            If (Not m_Disposed) Then
               Call Interlocked.Exchange(m_StopCount, 0)
               If (Enabled) Then
                  If (FreshStartAll) Then m_FreshStartAll = True
               End If
               If (m_Timer IsNot Nothing) Then
                  m_Timer.Enabled = Enabled
               End If
            End If
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Reads at most the first 64 header bytes as ASCII, cuts them at the first NUL, and returns the
   ''' first comma-separated field trimmed. Example: "490,0,0,128,0" followed by NULs gives "490".
   ''' Empty or null input gives "".
   ''' </summary>
   Private Function ExtractPacketID(ByRef buffer() As Byte, _
                                    ByVal NumBytes As Integer) As String
      Dim intNumChars As Integer
      Dim strTemp As String
      Dim strParts() As String
      Dim strPacketID As String = ""

      Try
         If (buffer IsNot Nothing) AndAlso ((NumBytes > 0) And (buffer.Length > 0)) Then
            intNumChars = Math.Min(NumBytes, buffer.Length)
            intNumChars = Math.Min(intNumChars, HEADER_SIZE)
            strTemp = Encoding.ASCII.GetString(buffer, 0, intNumChars)
            strTemp = TrimToNull(strTemp)
            If (strTemp.Length > 0) Then
               strParts = Split(strTemp, ",")
               If (strParts.Length >= 1) Then
                  strPacketID = Trim(strParts(0))
               End If
            End If
         End If
      Catch ex As ThreadAbortException
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      Return strPacketID
   End Function

   ''' <summary>
   ''' Builds the 160-byte request packet: the comma-separated header with a trailing NUL is
   ''' zero-padded to exactly 64 bytes and copied to offset 0. The rest stays zero until each send
   ''' fills in the item ID.
   ''' </summary>
   Private Function InitSendPacket() As Boolean
      Dim blnSuccess As Boolean

      Try
         ReDim Preserve m_SendPacket(PACKET_SIZE - 1)
         Dim strTemp As String = "900,0,0,128,0" & Chr(0)
         Dim bytHeader As Byte() = Encoding.ASCII.GetBytes(strTemp)
         ReDim Preserve bytHeader(HEADER_SIZE - 1)
         Array.Copy(bytHeader, 0, m_SendPacket, 0, HEADER_SIZE)
         blnSuccess = True
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         blnSuccess = False
      End Try

      Return blnSuccess
   End Function

   Private Sub PrepareForFreshStart()
      Call PrepareForFreshStart(Nothing)
   End Sub

   ''' <summary>
   ''' Resets runtime counters and spaces LastSend times so items fall due one after another rather
   ''' than together. Nothing restricts it when a full fresh start is pending or no set is given;
   ''' otherwise only IDs in SpecificItems are touched.
   ''' </summary>
   Private Sub PrepareForFreshStart(ByVal SpecificItems As HashSet(Of String))
      Dim intDataIndex As Integer = 0
      Dim strIDVal As String
      Dim objTestItem As HeartbeatTest
      Dim intSendInterval As Integer
      Dim intTotalMilliseconds As Integer
      Dim blnDoFresh As Boolean
      Dim intTotalPackets As Integer
      Dim intTotalProcessed As Integer = 0
      Dim dtmPrevDiff As DateTime
      Dim blnTestThis As Boolean
      Dim CommonResult As BaseTestResult
      Dim blnSendUpdates As Boolean = False

      Try
         blnDoFresh = m_FreshStartAll
         intTotalPackets = m_TestItems.Count
         If (intTotalPackets > 0) And Not (m_Disposed) Then
            intSendInterval = m_TimerSettings.SendInterval
            ' Example: a 10 s interval and 4 items give 2500 ms spacing; with 20000 items the
            ' integer result is 0 and is raised to 1 ms.
            intTotalMilliseconds = (intSendInterval * 1000) \ intTotalPackets
            intTotalMilliseconds = Math.Max(intTotalMilliseconds, 1)

            dtmPrevDiff = DateTime.UtcNow()
            ' Starting one full interval in the past makes item index 0 due immediately, index 1
            ' due 2.5 s later, and so on in the example above.
            dtmPrevDiff = dtmPrevDiff.AddSeconds(-intSendInterval)

            Dim enmTestItems As Dictionary(Of String, HeartbeatTest).Enumerator = m_TestItems.GetEnumerator()
            While (enmTestItems.MoveNext And Not (m_Disposed))
               Try
                  blnTestThis = True
                  strIDVal = enmTestItems.Current.Key
                  objTestItem = enmTestItems.Current.Value
                  If (Not blnDoFresh AndAlso SpecificItems IsNot Nothing AndAlso SpecificItems.Count > 0) Then
                     If (Not SpecificItems.Contains(strIDVal)) Then blnTestThis = False
                  End If
                  If (blnTestThis) Then
                     objTestItem.InitRuntime()
                     ' The index counts every item, including skipped ones, so a partial restagger
                     ' keeps each item at its slot in the full sequence.
                     objTestItem.LastSend = dtmPrevDiff.AddMilliseconds(intDataIndex * intTotalMilliseconds)
                     intTotalProcessed += 1

                     ' A NotConnected item is moved to Unknown once heartbeat is live and
                     ' unpaused, so the reported result reflects that testing has resumed.
                     If (m_Active And Not m_State.Paused And _
                         objTestItem.Result = Enums.TestResults.NotConnected) Then
                        CommonResult = New BaseTestResult(strIDVal, LOCAL_TEST_METHOD, Enums.TestResults.Unknown)
                        objTestItem.Result = CommonResult.Result
                        If (m_State.AddTestResult(CommonResult)) Then blnSendUpdates = True
                     End If
                  End If
               Catch ex As Exception
                  Trace.WriteLine(ex.ToString)
               Finally
                  intDataIndex += 1
               End Try
            End While
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      Finally
         If (blnSendUpdates And Not m_Disposed) Then m_State.NotifyForTestResults()

         ' VB evaluates And before Or, so the flag clears when a full start was requested, or when
         ' a non-empty list had every item processed.
         If (blnDoFresh Or (intTotalPackets > 0) And (intTotalPackets = intTotalProcessed)) Then
            SyncLock m_MainLock
               m_FreshStartAll = False
            End SyncLock
         End If
      End Try
   End Sub

   ''' <summary>
   ''' Accepts only replies of at least 160 bytes, reads the item ID from the 64-byte area at offset
   ''' 96, cuts it at the first NUL, and marks that item as answered. Unknown IDs and short packets
   ''' are dropped silently.
   ''' </summary>
   Private Sub ProcessResponse(ByRef buffer() As Byte, _
                               ByVal NumBytes As Integer)
      Dim strItemID As String
      Dim objTestItem As HeartbeatTest = Nothing

      Try
         If (buffer IsNot Nothing) AndAlso ((NumBytes >= PACKET_SIZE) And (buffer.Length >= PACKET_SIZE)) Then
            strItemID = Encoding.ASCII.GetString(buffer, DATA_OFFSET, DATA_SIZE)
            strItemID = TrimToNull(strItemID)
            ' Locked on m_TestItems because this runs on the receive thread while the timer thread
            ' may add or remove items.
            SyncLock m_TestItems
               If (m_TestItems.TryGetValue(strItemID, objTestItem)) Then
                  If (objTestItem IsNot Nothing) Then
                     objTestItem.GotResponse = True
                  End If
               End If
            End SyncLock
         End If
      Catch ex As ThreadAbortException
      Catch ex As Exception
      End Try
   End Sub

   ''' <summary>
   ''' Walks every item once per tick using the settings snapshot. Paused clears runtime state.
   ''' Disabled heartbeat reports Unknown with ping fallback and otherwise NotConnected. An unbound
   ''' client reports Failed after STOP_TICKS idle ticks. An active client passes answered items and
   ''' sends due requests.
   ''' </summary>
   Private Sub ProcessTestItems()
      Dim intDataIndex As Integer = 0
      Dim strIDVal As String
      Dim intSecondsSince As Long
      Dim ipTestSource As IPAddress
      Dim ipeTestDest As IPEndPoint
      Dim objTestItem As HeartbeatTest
      Dim blnEnableHB As Boolean
      Dim blnEnablePF As Boolean
      Dim intControlPort As Integer
      Dim intSendInterval As Integer
      Dim intFailThreshold As Integer
      Dim intCurrStopCount As Integer
      Dim CommonResult As BaseTestResult
      Dim blnSendUpdate As Boolean = False

      Try
         If (m_TestItems.Count > 0) Then
            blnEnableHB = m_TimerSettings.EnableHB
            blnEnablePF = m_TimerSettings.PingFallback
            intControlPort = m_TimerSettings.ControlPort
            intSendInterval = m_TimerSettings.SendInterval
            intFailThreshold = m_TimerSettings.FailThreshold
            Dim enmTestItems As Dictionary(Of String, HeartbeatTest).Enumerator = m_TestItems.GetEnumerator()
            ipeTestDest = New IPEndPoint(IPAddress.Any, intControlPort)
            While (enmTestItems.MoveNext) And Not (m_Disposed)
               Try
                  ' The idle count is read per item because the timer thread can see it reset by
                  ' another thread during the loop.
                  intCurrStopCount = m_StopCount
                  strIDVal = enmTestItems.Current.Key
                  objTestItem = enmTestItems.Current.Value
                  If (m_State.Paused) Then
                     objTestItem.InitRuntime()
                  Else
                     If (Not blnEnableHB) Then
                        If (blnEnablePF) Then
                           objTestItem.InitRuntime(Enums.TestResults.Unknown)
                        Else
                           ' NotConnected is recorded on the first idle tick and again on every
                           ' tick from STOP_TICKS on; the ticks in between are skipped.
                           If ((intCurrStopCount = 1) Or (intCurrStopCount >= STOP_TICKS)) Then
                              CommonResult = New BaseTestResult(strIDVal, LOCAL_TEST_METHOD, Enums.TestResults.NotConnected)
                              objTestItem.InitRuntime(CommonResult.Result)
                              If (m_State.AddTestResult(CommonResult)) Then blnSendUpdate = True
                           End If
                        End If
                     Else
                        If (Not m_Active) Then
                           If (intCurrStopCount >= STOP_TICKS) Then
                              CommonResult = New BaseTestResult(strIDVal, LOCAL_TEST_METHOD, Enums.TestResults.Failed, True)
                              objTestItem.InitRuntime(CommonResult.Result)
                              If (m_State.AddTestResult(CommonResult)) Then blnSendUpdate = True
                           End If
                        Else
                           ' A reply since the last check gives Passed and resets SendCount, so
                           ' the failure count restarts after every answered request.
                           If (objTestItem.GotResponse) Then
                              CommonResult = New BaseTestResult(strIDVal, LOCAL_TEST_METHOD, Enums.TestResults.Passed)
                              objTestItem.InitRuntime(CommonResult.Result)
                              If (m_State.AddTestResult(CommonResult, True)) Then blnSendUpdate = True
                           End If
                           Try
                              intSecondsSince = Math.Abs(DateDiff(DateInterval.Second, objTestItem.LastSend, DateTime.UtcNow))
                           Catch ex As Exception
                              intSecondsSince = intSendInterval
                           End Try
                           ' Due when at least SendInterval whole seconds passed since the last
                           ' send, or when an immediate test was requested; TestNow also zeroes
                           ' the counters first.
                           If (intSecondsSince >= intSendInterval) Or (objTestItem.TestNow) Then
                              If (objTestItem.TestNow) Then objTestItem.InitRuntime()
                              ' Example with FailThreshold 3: three unanswered sends raise
                              ' SendCount to 3, and the fourth due send records Failed instead.
                              ' SendCount is not reset, so Failed is recorded on each later due
                              ' send until a reply arrives.
                              If (objTestItem.SendCount < intFailThreshold) Then
                                 Call Interlocked.Increment(objTestItem.SendCount)
                              Else
                                 CommonResult = New BaseTestResult(strIDVal, LOCAL_TEST_METHOD, Enums.TestResults.Failed)
                                 objTestItem.Result = CommonResult.Result
                                 If (m_State.AddTestResult(CommonResult, True)) Then blnSendUpdate = True
                              End If
                              ' LastSend is updated even when the item has no valid remote
                              ' address, so such items are only re-evaluated once per interval.
                              objTestItem.LastSend = DateTime.UtcNow()
                              ipTestSource = objTestItem.RemoteIP
                              If (ipTestSource IsNot Nothing) Then
                                 ipeTestDest.Address = ipTestSource
                                 ' Only the item ID area of the shared packet changes per send;
                                 ' the header stays as built by InitSendPacket.
                                 Array.Copy(objTestItem.DataBytes, 0, m_SendPacket, DATA_OFFSET, DATA_SIZE)
                                 If (intDataIndex >= SEND_SLEEP_COUNT) Then
                                    intDataIndex = 0
                                    Thread.Sleep(1)
                                 End If
                                 ' Re-checked just before sending because StopClient on another
                                 ' thread may have closed the socket during this pass.
                                 If (m_Active) Then
                                    intDataIndex += 1
                                    Call m_Client.SendTo(m_SendPacket, PACKET_SIZE, SocketFlags.None, ipeTestDest)
                                 End If
                              End If
                           End If
                        End If
                     End If
                  End If
               Catch ex As Exception

               End Try
            End While
            If (blnSendUpdate And Not m_Disposed) Then m_State.NotifyForTestResults()
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Blocking receive loop run on its own thread until the stop signal is set. The buffer is
   ''' zeroed before every read so bytes from an earlier, longer datagram cannot show up in the
   ''' NUL-trimmed ID fields. Receive errors, including those from StopClient closing the socket,
   ''' are swallowed and the loop re-checks the stop signal.
   ''' </summary>
   Private Sub ReceivePackets()
      Dim intNumBytes As Integer
      Dim buffer(BUFFER_SIZE - 1) As Byte

      Try
         While (Not m_StopSignal.Stopped)
            Try
               intNumBytes = 0
               Array.Clear(buffer, 0, BUFFER_SIZE)
               intNumBytes = m_Client.Receive(buffer)
            Catch ex As SocketException
            Catch ex As Exception

            End Try

            ' Only packets whose first header field equals the reply ID are passed on; the stop
            ' check drops anything read while shutting down.
            If ((Not m_StopSignal.Stopped) And (intNumBytes > 0)) AndAlso (ExtractPacketID(buffer, intNumBytes) = HB_REPLY) Then
               ProcessResponse(buffer, intNumBytes)
            End If
         End While
      Catch ex As ThreadAbortException
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   ''' <summary>
   ''' Resyncs m_TestItems with the state manager only when its HeartbeatID has changed. It removes
   ''' missing items, updates changed addresses, and adds new items, which are then restaggered on
   ''' their own. Returns False if any step failed.
   ''' </summary>
   Private Function SynchTestList() As Boolean
      Dim strKey As String
      Dim strNewAddr As String
      Dim strNewString As String
      Dim blnSuccess As Boolean
      Dim blnChanged As Boolean
      Dim enmOldState As Enums.PortStates
      Dim TestObj As HeartbeatTest
      Dim args As PortStateEventArgs
      Dim lstRemoved As List(Of String)
      Dim hsFresh As HashSet(Of String)
      Dim dictCurrent As Dictionary(Of String, NetworkItem)
      Dim detCurrentItems As Dictionary(Of String, NetworkItem).Enumerator
      Dim detTestItems As Dictionary(Of String, HeartbeatTest).Enumerator
      Dim TestEvent As KeyValuePair(Of String, HeartbeatTest)

      Try
         blnSuccess = True
         strNewString = m_State.HeartbeatID
         If ((StrComp(m_HeartbeatID, strNewString, CompareMethod.Binary) <> 0) AndAlso Not m_Disposed) Then
            blnChanged = False
            enmOldState = HBState
            dictCurrent = m_State.GetHeartbeatItems()
            hsFresh = New HashSet(Of String)
            If (Not m_Disposed) Then
               Try
                  If (m_TestItems.Count > 0) Then
                     lstRemoved = New List(Of String)
                     ' Removals are collected first and applied afterwards, because removing from
                     ' a Dictionary while enumerating it would invalidate the enumerator.
                     detTestItems = m_TestItems.GetEnumerator()
                     While (detTestItems.MoveNext And Not m_Disposed)
                        TestEvent = detTestItems.Current
                        strKey = TestEvent.Key
                        If (Not dictCurrent.ContainsKey(strKey)) Then lstRemoved.Add(strKey)
                     End While
                     For Each strKey In lstRemoved
                        SyncLock m_TestItems
                           If (m_TestItems.Remove(strKey)) Then blnChanged = True
                        End SyncLock
                     Next
                  End If

                  If (dictCurrent.Count > 0) Then
                     detCurrentItems = dictCurrent.GetEnumerator()
                     While (detCurrentItems.MoveNext And Not m_Disposed)
                        Try
                           With detCurrentItems.Current.Value
                              strKey = .ItemID
                              strNewAddr = .IPAddr
                           End With
                           TestObj = Nothing
                           If (Not String.IsNullOrWhiteSpace(strKey)) Then
                              If (m_TestItems.TryGetValue(strKey, TestObj)) Then
                                 ' A changed address resets the item and sets its result to
                                 ' Unknown, since earlier results belonged to the old address.
                                 If (TestObj.IPAddr <> strNewAddr) Then
                                    TestObj.IPAddr = strNewAddr
                                    TestObj.InitRuntime(Enums.TestResults.Unknown)
                                    blnChanged = True
                                 End If
                              Else
                                 ' The new item builds its 64-byte ID payload and parses its
                                 ' address in its constructor; an invalid address leaves RemoteIP
                                 ' Nothing, so it is never sent.
                                 TestObj = New HeartbeatTest(strKey, strNewAddr)
                                 SyncLock m_TestItems
                                    m_TestItems.Add(strKey, TestObj)
                                 End SyncLock
                                 hsFresh.Add(strKey)
                                 blnChanged = True
                              End If
                           End If
                        Catch ex As Exception
                           blnSuccess = False
                           Trace.WriteLine(ex.ToString)
                        End Try
                     End While
                  End If
               Catch ex As Exception
                  blnSuccess = False
                  Trace.WriteLine(ex.ToString)
               Finally
                  ' The new HeartbeatID is stored only on full success, so a failed resync is
                  ' retried on the next tick.
                  If (blnSuccess) Then m_HeartbeatID = strNewString
                  If (blnChanged) Then
                     args = GetPortStateEventArgs()
                     If (Not (m_Disposed)) And (args.State <> enmOldState) Then
                        RaiseEvent StateChanged(Me, args)
                     End If
                  End If
                  ' Only newly added items are restaggered here, unless a full fresh start is
                  ' already pending.
                  If (hsFresh.Count > 0) Then PrepareForFreshStart(hsFresh)
               End Try
            End If
         End If
      Catch ex As Exception
         blnSuccess = False
         Trace.WriteLine(ex.ToString)
      End Try

      Return blnSuccess
   End Function

   ''' <summary>
   ''' Returns the text before the first NUL. Example: "abc" + NUL + "def" gives "abc"; a leading
   ''' NUL or an empty input gives ""; a string with no NUL is returned whole.
   ''' </summary>
   Private Function TrimToNull(ByVal SourceStr As String) As String
      Dim intNullPos As Integer
      Dim strRVal As String = ""

      If Not (String.IsNullOrEmpty(SourceStr)) Then
         intNullPos = InStr(SourceStr, ControlChars.NullChar)
         If (intNullPos = 0) Then
            strRVal = SourceStr
         ElseIf (intNullPos > 1) Then
            strRVal = Mid(SourceStr, 1, intNullPos - 1)
         End If
      End If

      Return strRVal
   End Function

   ''' <summary>
   ''' Per-item runtime state: identity, parsed remote address, the fixed 64-byte ID payload sent in
   ''' each request, and counters that the timer and receive threads update.
   ''' </summary>
   Private Class HeartbeatTest
      Private m_ItemID As String = ""
      Private m_RemoteIP As IPAddress = Nothing
      Private m_DataBytes(DATA_SIZE - 1) As Byte

      Public Property LastSend As DateTime
      Public Property SendCount As Integer = 0
      Public Property TestNow As Boolean = False
      Public Property GotResponse As Boolean = False
      Public Property Result As Enums.TestResults = Enums.TestResults.Unknown

      Public Sub New()
      End Sub

      Public Sub New(ByVal IDVal As String, _
                     ByVal AddrVal As String)
         ItemID = IDVal
         IPAddr = AddrVal
      End Sub

      Public ReadOnly Property DataBytes As Byte()
         Get
            Return m_DataBytes
         End Get
      End Property

      Public ReadOnly Property RemoteIP As IPAddress
         Get
            Return m_RemoteIP
         End Get
      End Property

      Public Property IPAddr As String
         Get
            Dim strRVal As String

            If (m_RemoteIP Is Nothing) Then
               strRVal = String.Empty
            Else
               strRVal = m_RemoteIP.ToString()
            End If

            Return strRVal
         End Get
         Set(ByVal value As String)
            Dim ipTemp As IPAddress = Nothing

            If Not (Validation.ValidIPSyntax(value)) Then
               m_RemoteIP = Nothing
            Else
               If (IPAddress.TryParse(value, ipTemp)) Then
                  m_RemoteIP = ipTemp
               Else
                  m_RemoteIP = Nothing
               End If
            End If
         End Set
      End Property

      Public Property ItemID As String
         Get
            Return m_ItemID
         End Get
         Set(ByVal value As String)
            Dim ConvertedID As Byte()

            m_ItemID = value
            ReDim m_DataBytes(DATA_SIZE - 1)

            If Not (String.IsNullOrWhiteSpace(value)) Then
               ConvertedID = Encoding.ASCII.GetBytes(value)
               Array.Copy(ConvertedID, 0, m_DataBytes, 0, Math.Min(ConvertedID.Length, DATA_SIZE))
            End If
         End Set
      End Property

      ''' <summary>
      ''' Clears the send counter, immediate-test request and reply flag while keeping the last
      ''' result; the overload below also replaces the result.
      ''' </summary>
      Public Sub InitRuntime()
         SendCount = 0
         TestNow = False
         GotResponse = False
      End Sub

      Public Sub InitRuntime(ByVal ResultVal As Enums.TestResults)
         SendCount = 0
         TestNow = False
         GotResponse = False
         Result = ResultVal
      End Sub
   End Class

End Class
