' Drives a set of network relays over UDP from the relay state reported by a ServerStateManager.
' InitManager stores the local address and relay list, then either signals the running worker or
' restarts it through StartManager. StartManager binds a UDP socket, subscribes to
' RelayStateChanged and runs PerformRelayControl on its own thread. The worker waits on a stop
' event and a send event, resends the current state to every relay on each signal and every 15
' seconds, and sends GO_DEFAULT to relays dropped from the list, or to all of them at shutdown.
' StopManager sets the stop event, joins or aborts the worker and closes the socket; m_MainLock
' guards starting and stopping, while m_SettingsLock guards the settings handoff to the worker.
Imports System.Net
Imports System.Net.Sockets

Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.StateManager
Imports StatusMonitor.Support

''' <summary>
''' Owns one socket and at most one worker thread at a time; wherever both locks are held,
''' m_MainLock is taken before m_SettingsLock.
''' </summary>
Friend Class RelayManager
    Implements IDisposable

    ''' <summary>
    ''' Each control message goes to the same relay this many times, DELAY_BETWEEN_SENDS
    ''' milliseconds apart, so with 2 sends a message costs one 20 ms pause.
    ''' </summary>
    Private Const NUM_SENDS As Integer = 2
    Private Const DELAY_BETWEEN_SENDS As Integer = 20
    ''' <summary>
    ''' Every control message is a fixed 64-byte buffer: ASCII text from offset 0, the ID tag from
    ''' offset 32 and, for GO_NON_DEFAULT, a two-byte interval at offsets 56 and 57.
    ''' </summary>
    Private Const PACKET_SIZE As Integer = 64
    Private Const MAX_ID_LENGTH As Integer = 20
    Private Const ID_TAG As String = "STATUSMONITOR"

    ''' <summary>
    ''' Range for the resend-check value written into GO_NON_DEFAULT packets; RESEND_CHECK_SECS,
    ''' used for every packet, lies inside it.
    ''' </summary>
    Private Const MIN_RESEND_CHECK As Integer = 0
    Private Const MAX_RESEND_CHECK As Integer = 120
    Private Const RESEND_CHECK_SECS As Integer = 65

    Private Const RESEND_SECS As Integer = 15
    ''' <summary>
    ''' Timeout of the worker's wait, 15 * 1000 = 15000 ms, so the state is resent about every 15
    ''' seconds even without a signal.
    ''' </summary>
    Private Const RESEND_INTERVAL As Integer = RESEND_SECS * 1000

    Private Const PRIORITY_LO As Integer = 0
    Private Const PRIORITY_MED As Integer = 1
    Private Const PRIORITY_HIGH As Integer = 2

    ''' <summary>
    ''' Message types written first in the packet text; GO_DEFAULT is also what relays receive when
    ''' they leave the list or the worker shuts down.
    ''' </summary>
    Private Const GO_NON_DEFAULT As Integer = 7000
    Private Const GO_DEFAULT As Integer = 7001

    ''' <summary>
    ''' Milliseconds StopManager waits for the worker to exit before aborting it.
    ''' </summary>
    Private Const STOP_TIMEOUT As Integer = 5000

    ''' <summary>
    ''' Winsock error codes, compared with SocketException.ErrorCode, that SendPacket does not
    ''' trace.
    ''' </summary>
    Private Const ADDRESS_NOT_VALID As Integer = 10049
    Private Const UNREACHABLE_HOST As Integer = 10065

    ''' <summary>
    ''' IOCTL code passed to Socket.IOControl in InitializeSocket.
    ''' </summary>
    Private Const SIO_UDP_CONNRESET As Integer = -1744830452

    Private m_MainLock As Object = Nothing
    Private m_SettingsLock As Object = Nothing
    ''' <summary>
    ''' Set by InitManager when m_RelayValues changes, cleared by the worker when it takes the new
    ''' settings or by StopManager; always accessed under m_SettingsLock.
    ''' </summary>
    Private m_NewSettings As Boolean = False
    Private m_RelayValues As RelaySettings = Nothing
    Private m_State As ServerStateManager = Nothing
    Private m_LocalIP As String = ""
    ''' <summary>
    ''' True only from a successful StartManager to the next StopManager; InitManager uses it to
    ''' choose between signalling the running worker and restarting.
    ''' </summary>
    Private m_Active As Boolean = False
    ''' <summary>
    ''' While True the worker sends nothing, neither restore-to-default messages nor state;
    ''' StopManager sets it from its argument and SignalToSend clears it.
    ''' </summary>
    Private m_SkipSends As Boolean = False

    Private m_Disposed As Boolean = False

    Private m_Socket As Socket = Nothing
    Private m_WorkThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Its wait handle fills slot 0 of the worker's wait array; m_SendSignal fills slot 1 and,
    ''' being auto-reset, wakes the worker once per Set.
    ''' </summary>
    Private m_StopSignal As StopSignal = Nothing
    Private m_SendSignal As Threading.AutoResetEvent = Nothing

    ''' <summary>
    ''' The locks and both signals exist from construction; the socket and worker thread exist only
    ''' between StartManager and StopManager.
    ''' </summary>
    Public Sub New(ByVal StateObj As ServerStateManager)
        Try
            Me.m_State = StateObj
            Me.m_MainLock = New Object
            Me.m_SettingsLock = New Object
            Me.m_RelayValues = New RelaySettings
            Me.m_LocalIP = ""
            Me.m_Active = False
            Me.m_SkipSends = False
            Me.m_Disposed = False
            Me.m_NewSettings = False
            Me.m_Socket = Nothing
            Me.m_WorkThread = Nothing
            Me.m_StopSignal = New StopSignal
            Me.m_SendSignal = New Threading.AutoResetEvent(False)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property Active() As Boolean
        Get
            Return Me.m_Active
        End Get
    End Property

    Public ReadOnly Property LocalIP() As String
        Get
            Return Me.m_LocalIP
        End Get
    End Property

    ''' <summary>
    ''' True when the held settings contain at least one relay, the same test InitManager uses to
    ''' decide between starting and stopping.
    ''' </summary>
    Public ReadOnly Property ShouldBeEnabled() As Boolean
        Get
            SyncLock Me.m_MainLock
                If Me.m_RelayValues Is Nothing Then
                    Return False
                End If

                Return Me.m_RelayValues.HasRelays
            End SyncLock
        End Get
    End Property

#Region "IDisposable Support"

    ''' <summary>
    ''' m_Disposed is set first so a second call does nothing; the manager is stopped before the
    ''' signals it waits on are disposed.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not Me.m_Disposed Then
                Me.m_Disposed = True

                If disposing Then
                    Me.StopManager()
                    Me.DestroySignals()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Try
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Each signal is disposed once and its field set to Nothing, so a repeated call skips it.
    ''' </summary>
    Private Sub DestroySignals()
        Try
            If Me.m_StopSignal IsNot Nothing Then
                Me.m_StopSignal.Dispose()
                Me.m_StopSignal = Nothing
            End If

            If Me.m_SendSignal IsNot Nothing Then
                Me.m_SendSignal.Dispose()
                Me.m_SendSignal = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Example: MsgType 7000, RelayNum 3 and priority 2 put the ASCII text 7000,0,3,2 in bytes 0-9,
    ''' STATUSMONITOR in bytes 32-44 and the clamped interval in bytes 56-57; all other bytes stay
    ''' zero. Returns Nothing if any step throws.
    ''' </summary>
    Private Function BuildCtrlMsg(ByVal MsgType As Integer, _
                                  ByVal RelayNum As Integer, _
                                  ByVal Priority As Integer, _
                                  ByVal ResendCheckInterval As Integer) As Byte()
        Dim Packet(PACKET_SIZE - 1) As Byte

        Try
            ' Text longer than 64 bytes would make Array.Copy throw, and the function then returns
            ' Nothing.
            Dim TextStr As String = String.Format("{0},0,{1},{2}", MsgType, RelayNum, Priority)
            Dim TextBuf As Byte() = Text.Encoding.ASCII.GetBytes(TextStr)
            Array.Copy(TextBuf, 0, Packet, 0, TextBuf.Length)

            Dim IDBuf As Byte() = Text.Encoding.ASCII.GetBytes(ID_TAG)
            ' The tag is cut to at most 20 bytes, so it ends by offset 51 and never reaches the
            ' interval bytes at 56.
            Dim IDLength As Integer = Math.Min(MAX_ID_LENGTH, IDBuf.Length)
            Array.Copy(IDBuf, 0, Packet, 32, IDLength)

            ' Only GO_NON_DEFAULT carries the interval; GO_DEFAULT packets leave bytes 56-57 zero.
            If MsgType = GO_NON_DEFAULT Then
                If ResendCheckInterval < 0 Then
                    ResendCheckInterval = 0
                ElseIf ResendCheckInterval > MAX_RESEND_CHECK Then
                    ResendCheckInterval = MAX_RESEND_CHECK
                End If

                ' High byte first: 65 gives Packet(56) = 0 and Packet(57) = 65.
                Packet(56) = CByte(ResendCheckInterval \ 256)
                Packet(57) = CByte(ResendCheckInterval Mod 256)
            End If

            Return Packet
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for a null, empty or unparsable address, and SendMessageToItem then skips
    ''' that relay.
    ''' </summary>
    Private Function BuildIPEndpoint(ByVal IPAddr As String, _
                                     ByVal Port As Integer) As IPEndPoint
        Dim Address As IPAddress = Nothing
        Dim ReturnEndPoint As IPEndPoint = Nothing

        Try
            If (IPAddr IsNot Nothing) AndAlso _
               (IPAddr.Length > 0) AndAlso _
               Net.IPAddress.TryParse(IPAddr, Address) Then
                ReturnEndPoint = New IPEndPoint(Address, Port)
            End If

            Return ReturnEndPoint
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only wakes the worker, which reads the state itself through GetRelayStateEventArgs, so the
    ''' event arguments are unused.
    ''' </summary>
    Private Sub HandleRelayStateChanged(ByVal sender As Object, _
                                        ByVal e As RelayStateEventArgs)
        Try
            SyncLock Me.m_MainLock
                ' Checked under m_MainLock, which StopManager holds throughout, so no signal is
                ' raised after a stop; this also keeps SignalToSend from clearing the m_SkipSends
                ' value StopManager set.
                If (Me.m_Active And (Not Me.m_StopSignal.Stopped)) Then
                    Me.SignalToSend()
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' m_Socket is set to Nothing in Finally, so even a failing Close leaves room for a new socket.
    ''' </summary>
    Private Sub DestroySocket()
        Try
            If Me.m_Socket IsNot Nothing Then
                Me.m_Socket.Close()
                Me.m_Socket.Dispose()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Me.m_Socket = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Ensures m_Socket is a UDP socket bound to LocalIP. A socket bound to another address is
    ''' replaced; one bound to the same address is kept. A new socket is bound to port 0, so the
    ''' system picks the local port. Returns False when LocalIP does not parse or creation or
    ''' binding throws.
    ''' </summary>
    Private Function InitializeSocket() As Boolean
        Dim SIO_UDP_CONNRESET_IN As Byte() = New Byte(3) {}
        Dim SIO_UDP_CONNRESET_OUT As Byte() = New Byte(3) {}

        Try
            Dim Local As String = Me.LocalIP()

            If Me.m_Socket IsNot Nothing Then
                If CType(Me.m_Socket.LocalEndPoint, IPEndPoint).Address.ToString <> Local Then
                    Me.DestroySocket()
                End If
            End If

            If Me.m_Socket Is Nothing Then
                Dim LocalAddress As IPAddress = Nothing

                If Not Net.IPAddress.TryParse(Local, LocalAddress) Then
                    Return False
                End If

                ' The result is set right after binding, before IOControl, so a socket that
                ' rejects SIO_UDP_CONNRESET still counts as ready; if creation or binding throws,
                ' the result stays False.
                Try
                    ' Create socket
                    Me.m_Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

                    ' Bind socket
                    Me.m_Socket.Bind(New IPEndPoint(LocalAddress, 0))

                    ' Return successful
                    InitializeSocket = True

                    Try
                        Me.m_Socket.IOControl(SIO_UDP_CONNRESET, SIO_UDP_CONNRESET_IN, SIO_UDP_CONNRESET_OUT)
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try
            Else
                Return True
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when SendTo returned without an exception; False stops the repeat loop in
    ''' SendMessageToItem.
    ''' </summary>
    Private Function SendPacket(ByVal Packet As Byte(),
                                ByVal RemoteIPEndPoint As IPEndPoint) As Boolean
        Dim BytesSent As Boolean = False

        Try
            BytesSent = False

            ' Needs a non-empty packet, an endpoint and a socket; otherwise nothing is sent and
            ' False is returned.
            If (Packet IsNot Nothing) And (RemoteIPEndPoint IsNot Nothing) AndAlso
                (Packet.Length > 0) AndAlso
                (Me.m_Socket IsNot Nothing) Then
                Me.m_Socket.SendTo(Packet,
                                   Packet.Length,
                                   SocketFlags.None,
                                   RemoteIPEndPoint)
                BytesSent = True
            End If

            Return BytesSent
        Catch ex As Threading.ThreadAbortException
            Return BytesSent
        Catch ex As SocketException
            ' Unreachable-host and invalid-address errors still return False but are not traced,
            ' so an offline relay on the resend schedule does not log each attempt.
            If (ex.ErrorCode <> UNREACHABLE_HOST) And
               (ex.ErrorCode <> ADDRESS_NOT_VALID) Then
                Trace.WriteLine(ex.ToString)
            End If
            Return BytesSent
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return BytesSent
        End Try
    End Function

    ''' <summary>
    ''' Worker thread body. Each pass waits up to RESEND_INTERVAL for the stop or send signal. A
    ''' stop ends the loop and sends GO_DEFAULT to every active relay. Otherwise, if InitManager
    ''' flagged new settings, they are swapped in and relays no longer listed get GO_DEFAULT. Every
    ''' pass that does not stop, a timeout included, then sends the current state to all active
    ''' relays unless m_SkipSends is set.
    ''' </summary>
    Private Sub PerformRelayControl()
        Dim ShutdownThread As Boolean
        Dim ShiftEvent As Boolean
        Dim WaitHandles(1) As Threading.WaitHandle

        Try
            ShutdownThread = False

            'Wait handle array fo check
            WaitHandles(0) = Me.m_StopSignal.Signal
            WaitHandles(1) = Me.m_SendSignal

            ' StartManager's StopManager call cleared m_NewSettings just before this thread
            ' started, so this snapshot is the starting set and later changes arrive only through
            ' that flag.
            Dim ActiveSettings As RelaySettings = Me.GetRelaySettings
            Dim OldSettings As RelaySettings
            Dim NewSettings As RelaySettings

            While Not ShutdownThread
                ShiftEvent = False
                OldSettings = Nothing
                NewSettings = Nothing

                'Wait for response to handles
                If (Threading.WaitHandle.WaitAny(WaitHandles, RESEND_INTERVAL) = 0) Or Me.m_StopSignal.Stopped Then
                    ShutdownThread = True
                    ShiftEvent = True
                    ' NewSettings stays Nothing here, so RestoreOldToDefault sends GO_DEFAULT to
                    ' every relay in the active set.
                    OldSettings = ActiveSettings.Clone
                Else
                    SyncLock Me.m_SettingsLock
                        If Me.m_NewSettings Then
                            ShiftEvent = True
                            Me.m_NewSettings = False
                            ' Both sets are taken inside m_SettingsLock so InitManager cannot
                            ' replace m_RelayValues between clearing the flag and reading it.
                            OldSettings = ActiveSettings.Clone
                            NewSettings = Me.m_RelayValues.Clone
                            ActiveSettings = NewSettings
                        End If
                    End SyncLock
                End If

                ' StopManager sets m_SkipSends before signalling stop, so a restart for a new
                ' local address alone ends the worker without default messages.
                If ShiftEvent And Not Me.m_SkipSends Then
                    Me.RestoreOldToDefault(OldSettings, NewSettings)
                End If

                ' Stopped is checked again because StopManager may have signalled while the
                ' restore sends ran.
                If Not ShutdownThread And Not Me.m_SkipSends And Not Me.m_StopSignal.Stopped Then
                    Me.SendRelayState(ActiveSettings)
                End If
            End While

            Threading.Thread.Sleep(300)
        Catch ex1 As Threading.ThreadAbortException
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Relays are matched by Signature. Example: old relays A and B with new relay B sends
    ''' GO_DEFAULT to A only; with NewSettings Nothing, as at shutdown, both A and B get it.
    ''' </summary>
    Private Sub RestoreOldToDefault(ByVal OldSettings As RelaySettings,
                                    ByVal NewSettings As RelaySettings)
        Try
            If (OldSettings IsNot Nothing) AndAlso (OldSettings.HasRelays) Then
                Dim IDTable As New HashSet(Of String)

                If (NewSettings IsNot Nothing) AndAlso (NewSettings.HasRelays) Then
                    For Each Item As RelayItem In NewSettings.Items
                        IDTable.Add(Item.Signature)
                    Next
                End If

                For Each Item As RelayItem In OldSettings.Items
                    If Not IDTable.Contains(Item.Signature) Then
                        Me.SendMessageToItem(Item, GO_DEFAULT)
                    End If
                Next
            End If
        Catch ex1 As Threading.ThreadAbortException
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The state is read from m_State on each call, so a timed resend carries the state at send
    ''' time.
    ''' </summary>
    Private Sub SendRelayState(ByVal ActiveSettings As RelaySettings)
        Try
            If (ActiveSettings IsNot Nothing) AndAlso (ActiveSettings.HasRelays) Then
                Dim MustReset As Boolean = False
                Dim EventArgs As RelayStateEventArgs = Me.m_State.GetRelayStateEventArgs
                Dim MsgType As Integer

                ' MustReset counts only when RelayManual is set; a reset forces GO_DEFAULT,
                ' otherwise RelayState True gives GO_NON_DEFAULT and False gives GO_DEFAULT.
                If EventArgs.RelayManual Then
                    MustReset = EventArgs.MustReset
                End If

                If MustReset Then
                    MsgType = GO_DEFAULT
                Else
                    MsgType = If(EventArgs.RelayState, GO_NON_DEFAULT, GO_DEFAULT)
                End If

                For Each Item As RelayItem In ActiveSettings.Items
                    ' Checked per relay so a stop request cuts a long list short; each relay
                    ' otherwise costs up to NUM_SENDS datagrams and a 20 ms pause.
                    If Not Me.m_StopSignal.Stopped Then
                        Me.SendMessageToItem(Item, MsgType)
                    End If
                Next
            End If
        Catch ex1 As Threading.ThreadAbortException
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' One packet is built per relay from its RelayNum, always at PRIORITY_HIGH with
    ''' RESEND_CHECK_SECS.
    ''' </summary>
    Private Sub SendMessageToItem(ByVal Item As RelayItem,
                                  ByVal MsgType As Integer)
        Try
            If Item IsNot Nothing Then
                Dim IPAddr As String = Item.IPAddr
                Dim Port As Integer = Item.Port
                Dim Destination As IPEndPoint = Me.BuildIPEndpoint(IPAddr, Port)

                If Destination IsNot Nothing Then
                    Dim Packet As Byte() = BuildCtrlMsg(MsgType, Item.RelayNum, PRIORITY_HIGH, RESEND_CHECK_SECS)

                    If Packet IsNot Nothing Then
                        For Send As Integer = 1 To NUM_SENDS
                            ' A failed send ends the repeats for this relay only; the next relay
                            ' is still tried.
                            If Not Me.SendPacket(Packet, Destination) Then
                                Exit For
                            End If

                            ' No pause follows the last send, so NUM_SENDS sends take NUM_SENDS -
                            ' 1 pauses.
                            If Send < NUM_SENDS Then
                                Threading.Thread.Sleep(DELAY_BETWEEN_SENDS)
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex1 As Threading.ThreadAbortException
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Function GetRelaySettings() As RelaySettings
        SyncLock Me.m_SettingsLock
            If Me.m_RelayValues Is Nothing Then
                Return New RelaySettings
            Else
                Return Me.m_RelayValues.Clone
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Each shorter overload fills the missing argument from the current field and delegates to the
    ''' two-argument form; SyncLock is reentrant on one thread, so the nested lock does not block.
    ''' </summary>
    Public Function InitManager() As Boolean
        SyncLock Me.m_MainLock
            Return Me.InitManager(Me.m_LocalIP,
                                  Me.m_RelayValues)
        End SyncLock
    End Function

    Public Function InitManager(ByVal IPAddr As String) As Boolean
        SyncLock Me.m_MainLock
            Return Me.InitManager(IPAddr,
                                  Me.m_RelayValues)
        End SyncLock
    End Function

    Public Function InitManager(ByVal values As RelaySettings) As Boolean
        SyncLock Me.m_MainLock
            Return Me.InitManager(Me.m_LocalIP, values)
        End SyncLock
    End Function

    ''' <summary>
    ''' A changed address alone restarts the worker with sends skipped; changed settings are flagged
    ''' for the worker, which is merely signalled if active on the same address and otherwise
    ''' restarted. An empty relay list stops the manager. Returns False only when StartManager fails
    ''' or an exception is thrown.
    ''' </summary>
    Public Function InitManager(ByVal IPAddr As String,
                                ByVal values As RelaySettings) As Boolean
        Dim Enable As Boolean
        Dim Result As Boolean = False
        Dim EndThread As Boolean = False
        Dim NewIP As Boolean

        Try
            SyncLock Me.m_MainLock
                SyncLock Me.m_SettingsLock
                    If Me.m_LocalIP <> IPAddr Then
                        Me.m_LocalIP = IPAddr
                        NewIP = True
                        EndThread = True
                    End If

                    ' Nothing counts as an empty list, which leads to StopManager below.
                    If values Is Nothing Then
                        values = New RelaySettings
                    End If

                    ' A settings change clears EndThread, so a worker stopped for the restart
                    ' still sends GO_DEFAULT to its active relays even if the address changed too.
                    If Not values.Equals(Me.m_RelayValues) Then
                        EndThread = False
                        Me.m_RelayValues = values
                        Me.m_NewSettings = True
                    End If

                    Enable = Me.m_RelayValues.HasRelays
                End SyncLock

                If Enable Then
                    ' An active manager on an unchanged address keeps its thread and socket; the
                    ' signal makes it take any flagged settings and resend at once.
                    If Me.m_Active And Not NewIP Then
                        Me.SignalToSend()
                        Result = True
                    ElseIf Me.StartManager(EndThread) Then
                        Result = True
                    End If
                Else
                    Me.StopManager()
                    Result = True
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' m_SkipSends is cleared before the worker wakes so the sends this triggers are not
    ''' suppressed.
    ''' </summary>
    Private Sub SignalToSend()
        Try
            Me.m_SkipSends = False
            Me.m_SendSignal.Set()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Function StartManager() As Boolean
        SyncLock Me.m_MainLock
            Return Me.StartManager(False)
        End SyncLock
    End Function

    ''' <summary>
    ''' StopManager first ends any previous worker and socket, passing SkipSends on. On failure,
    ''' Finally calls StopManager again, so m_Active becomes True only when the worker thread was
    ''' started.
    ''' </summary>
    Private Function StartManager(ByVal SkipSends As Boolean) As Boolean
        Dim Result As Boolean = True

        SyncLock Me.m_MainLock
            Try
                Me.StopManager(SkipSends)

                'Reset stopsignal
                If Result Then
                    If Not Me.m_StopSignal.Reset Then
                        Result = False
                    End If
                End If

                'Reset sendsignal
                If Result Then
                    If Not Me.m_SendSignal.Reset Then
                        Result = False
                    End If
                End If

                'Initialize Socket
                If Result Then
                    If Not Me.InitializeSocket Then
                        Result = False
                    End If
                End If

                ' Setting the send signal before the thread starts makes its first wait return at
                ' once, so relays get the state immediately, not after 15 seconds.
                If Result Then
                    'Test by forcing new sends
                    Me.SignalToSend()

                    'Set handler for route changed event
                    AddHandler Me.m_State.RelayStateChanged, AddressOf HandleRelayStateChanged

                    ' Create thread
                    Me.m_WorkThread = New Threading.Thread(AddressOf PerformRelayControl)
                    Me.m_WorkThread.Start()
                End If
            Catch ex As Exception
                Result = False
                Trace.WriteLine(ex.ToString)
            Finally
                If Result Then
                    Me.m_Active = True
                Else
                    Me.StopManager()
                End If
            End Try
        End SyncLock

        Return Result
    End Function

    Public Sub StopManager()
        Me.StopManager(False)
    End Sub

    ''' <summary>
    ''' The handler is removed before stop is signalled, and m_MainLock is held for the whole stop,
    ''' including the join, so InitManager and the event handler wait until it finishes.
    ''' </summary>
    Public Sub StopManager(ByVal SkipSends As Boolean)
        SyncLock Me.m_MainLock
            Try
                Me.m_Active = False
                RemoveHandler Me.m_State.RelayStateChanged, AddressOf HandleRelayStateChanged
                Me.m_SkipSends = SkipSends

                SyncLock Me.m_SettingsLock
                    Me.m_NewSettings = False
                End SyncLock

                Me.m_StopSignal.SetSignal()
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Try
                ' Only a worker still alive after a 5000 ms Join is aborted; the field is cleared
                ' either way.
                If (Me.m_WorkThread IsNot Nothing) AndAlso
                   Me.m_WorkThread.IsAlive AndAlso
                   (Not Me.m_WorkThread.Join(STOP_TIMEOUT)) Then
                    Me.m_WorkThread.Abort()
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            Finally
                Me.m_WorkThread = Nothing
            End Try

            Try
                ' The socket is closed only after the worker has ended or been aborted, so its
                ' final GO_DEFAULT sends can still use it.
                Me.DestroySocket()
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End SyncLock
    End Sub

End Class
