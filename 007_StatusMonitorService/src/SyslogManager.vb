' Queues log messages and sends each one as a syslog text datagram over UDP to every address in
' the active settings list. Callers use SendMessage or SendAbsolute, which fill in defaults and
' add the message to a lock-protected queue, then set a manual-reset event. A single worker thread
' started by StartManager drains the queue, formats each message and sends it through one shared
' IPv4 socket. A one-shot timer closes that socket after the sends go idle. StartManager must run
' before anything is queued, and StopManager or Dispose signals the worker, waits for it and
' discards any pending messages.
Imports System.Text
Imports System.Threading
Imports StatusMonitor.Logging
Imports StatusMonitor.Settings
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports System.Net
Imports Nortavio.HelperFunctions
Imports StatusMonitor.Helpers
Imports StatusMonitor.Support
Imports System.Timers
Imports System.Globalization

Class SyslogManager : Implements IDisposable

    '******************************************************************
    '* A class for managing message syslog generation; syslog is a 
    '*  a remote log protocol
    '*
    '* Notes:
    '*  syslog is defined in RFC 5424
    '*  syslog reliable delivery is defined in RFC 3195
    '* 
    '* Synchronization model notes
    '*  See MSMQLogger.vb for documentation of model
    '******************************************************************

#Region "Private Constants and Enumerations"

    ''' <summary>
    ''' Every datagram goes to this port on each destination; the port cannot be set per
    ''' destination.
    ''' </summary>
    Private Const SYSLOG_PORT As Integer = 514        'UDP port
    ''' <summary>
    ''' Milliseconds StopManager waits for the worker thread to exit before it aborts the thread.
    ''' </summary>
    Private Const STOP_TIMEOUT As Integer = 2000
    ''' <summary>
    ''' Milliseconds per timer run. After the last send the timer runs twice before the socket
    ''' closes, so an idle socket lives about 30 seconds.
    ''' </summary>
    Private Const TIMER_INTERVAL As Integer = 15000 'Client process time
    'Socket error codes
    Private Const ADDRESS_NOT_VALID As Integer = 10049
    Private Const UNREACHABLE_HOST As Integer = 10065
    ''' <summary>
    ''' Passed unchanged to Socket.IOControl in InitializeSocket.
    ''' </summary>
    Private Const SIO_UDP_CONNRESET As Integer = -1744830452 'Networking IOControlCode
    ''' <summary>
    ''' Facility used when a caller passes Facilities.NONE, until DefaultFacility is changed.
    ''' </summary>
    Private Const DEF_FACILITY As Facilities = Facilities.local1

#End Region

#Region "Private Data Members"

    'State data members     
    Private m_Disposed As Boolean = False
    ''' <summary>
    ''' Copy of the settings' AnyActive result, refreshed only by the LogValues setter; SendMessage
    ''' does nothing while it is False.
    ''' </summary>
    Private m_AnyActive As Boolean = False
    ''' <summary>
    ''' Read by ClientElapsedEvent: True means restart the timer once more, False means close the
    ''' socket.
    ''' </summary>
    Private m_ResetTimer As Boolean = False

    'Synchronization objects
    Private m_QueueLock As Object = Nothing
    ''' <summary>
    ''' Guards m_Socket, m_ClientTimer and m_ResetTimer between the worker thread, timer callbacks
    ''' and StopManager.
    ''' </summary>
    Private m_ClientLock As Object = Nothing
    ''' <summary>
    ''' Guards replacement of m_LogValues and the m_AnyActive value derived from it.
    ''' </summary>
    Private m_SettingsLock As Object = Nothing

    'The status signal for thread
    Private m_StopSignal As StopSignal = Nothing

    'The thread processing signal; indicates that there are messages to process
    Private m_ProcessSignal As ManualResetEvent = Nothing

    'Log level settings
    Private m_LogValues As SyslogSettings = Nothing

    'The thread; singleton
    Private m_WorkThread As Thread = Nothing

    'Socket
    Private m_Socket As Socket = Nothing

    'Timer for socket client session
    Private m_ClientTimer As Timers.Timer = Nothing

    ''' <summary>
    ''' Process name with non-alphanumeric characters removed, cut to 32 characters; the last
    ''' fallback tag in AddMessageToQueue.
    ''' </summary>
    Private m_ProcessName As String = "" 'initial tag, i.e. name of process
    ''' <summary>
    ''' Updated whenever a DNS lookup succeeds in PerformSendMsg, so a later failed lookup can still
    ''' fill in a host name.
    ''' </summary>
    Private m_CachedLocalHost As String = "" 'Last known hostname; needed because hostname can change

    'Default facility
    Private m_DefaultFacility As Facilities = DEF_FACILITY

    'The message queue
    Private m_MsgQueue As Queue(Of SyslogMessage) = Nothing

#End Region

#Region "Public Enumerations"

    ''' <summary>
    ''' The numeric values make up the facility part of the priority: NONE is -1, so kern is 0,
    ''' local0 is 16, local1 is 17 and local7 is 23.
    ''' </summary>
    Enum Facilities
        ''' <summary>
        ''' NONE marks "no facility chosen"; AddMessageToQueue replaces it with DefaultFacility, and
        ''' MsgFieldsValid rejects it.
        ''' </summary>
        NONE = -1 'As defined in RFC-5424
        kern
        user
        mail
        daemon
        auth
        syslog
        lpr
        news
        uucp
        cron
        authpriv
        ftp
        ntp
        logaudit
        logalert
        clock
        local0
        local1
        local2
        local3
        local4
        local5
        local6
        local7
    End Enum

#End Region

#Region "Private Class"

    ''' <summary>
    ''' Holds one queued message and turns it into the text sent on the wire; BuildMessage returns
    ''' an empty string whenever MsgFieldsValid fails or the priority is out of range.
    ''' </summary>
    Private Class SyslogMessage
        Implements ICloneable

#Region "Private Constants"

        ''' <summary>
        ''' Also applied by GetProcessNameForTag, so every tag source is cut to the same length.
        ''' </summary>
        Public Const MAX_TAG_LENGTH As Integer = 32 'Required by RFC 5424

        Private Const MIN_PRI As Integer = 0
        ''' <summary>
        ''' 191 is local7 (23) times 8 plus 7, the highest priority BuildMessage accepts.
        ''' </summary>
        Private Const MAX_PRI As Integer = 191

#End Region

#Region "Private Data Members"

        'The program name; when available, up to 32 characters
        ' Spaces are not allowed
        Private m_Tag As String = ""

        ''' <summary>
        ''' Starts as NONE, so a message is invalid until a real facility is assigned.
        ''' </summary>
        Private m_Facility As Facilities = Facilities.NONE

        'A log message Severity
        Private m_Severity As LogLevels = LogLevels.INFORMATION

        'The log message style
        Private m_LogStyle As LogStyles = LogStyles.NONE

#End Region

#Region "Constructor"

        ''' <summary>
        ''' LocalHost starts empty so that PerformSendMsg fills it in at send time when no host was
        ''' given.
        ''' </summary>
        Public Sub New()

            LocalHost = ""
            Content = ""
            DestAddrList = Nothing 'NEW 1/14/13

        End Sub

#End Region

#Region "Public Properties"

        'The message time stamp
        Public Property TimeStamp As DateTime

        'The last known hostname
        Public Property LocalHost As String

        'The log message
        Public Property Content As String

        ''' <summary>
        ''' Addresses that receive the datagram; only literal IP addresses are used, because
        ''' BuildIPEndpoint does not resolve names.
        ''' </summary>
        Public Property DestAddrList As List(Of String)

        'Log message Facility
        Public Property Facility() As Facilities
            Get
                Return m_Facility
            End Get
            Set(ByVal Value As Facilities)
                ' Undefined values are ignored and the previous facility is kept; the same rule
                ' holds for Severity and LogStyle below.
                If [Enum].IsDefined(GetType(Facilities), Value) Then
                    m_Facility = Value
                End If
            End Set
        End Property

        'Log message Severity
        Public Property Severity() As LogLevels
            Get
                Return m_Severity
            End Get
            Set(ByVal Value As LogLevels)
                If [Enum].IsDefined(GetType(LogLevels), Value) Then
                    m_Severity = Value
                End If
            End Set
        End Property

        'The log message style
        Public Property LogStyle() As LogStyles
            Get
                Return m_LogStyle
            End Get
            Set(ByVal Value As LogStyles)
                If [Enum].IsDefined(GetType(LogStyles), Value) Then
                    m_LogStyle = Value
                End If
            End Set
        End Property

        'The program name
        Public Property Tag() As String
            Get
                ' Both a missing and an empty tag are read back as "syslog", so a message always
                ' carries some tag.
                If m_Tag Is Nothing Then
                    Return "syslog"
                ElseIf m_Tag.Length = 0 Then
                    Return "syslog"
                Else
                    Return m_Tag
                End If
            End Get
            Set(ByVal Value As String)
                ' Trimmed and then cut to 32 characters; a 40-character value keeps only its first
                ' 32.
                Value = Trim(Value)
                If Value.Length > MAX_TAG_LENGTH Then
                    m_Tag = Mid(Value, 1, MAX_TAG_LENGTH)
                Else
                    m_Tag = Value
                End If
            End Set
        End Property

#End Region

#Region "Public Methods"

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone

            Return Clone()

        End Function

        Public Function Clone() As SyslogMessage

            ' MemberwiseClone makes a shallow copy, so the clone shares the same DestAddrList
            ' instance.
            Return DirectCast(MemberwiseClone(), SyslogMessage)

        End Function

        ''' <summary>
        ''' Produces "&lt;PRI&gt;Mmm dd HH:mm:ss host tag: content". For example, facility local1
        ''' (17) with a severity value of 3 gives 17*8+3 = 139, and the output is "&lt;139&gt;Jan  5
        ''' 14:03:09 host tag: text".
        ''' </summary>
        Public Function BuildMessage() As String

            Try

                Dim LogPriority As Integer
                Dim ContentString As String
                Dim MonthName As String
                Dim MsgBuffer As New StringBuilder(1024)

                If MsgFieldsValid() Then

                    LogPriority = (Facility * 8) + Severity

                    ' Out-of-range priorities produce an empty string, which PerformSendMsg treats
                    ' as "send nothing".
                    If LogPriority >= MIN_PRI And LogPriority <= MAX_PRI Then
                        MsgBuffer.Append("<")
                        MsgBuffer.Append(LogPriority)
                        MsgBuffer.Append(">")
                        ' Uses the invariant culture, so month names are always the English
                        ' abbreviations whatever the machine culture is.
                        MonthName = DateTimeFormatInfo.InvariantInfo.GetAbbreviatedMonthName(TimeStamp.Month)
                        MsgBuffer.Append(MonthName)
                        MsgBuffer.Append(" ")
                        ' The day is padded with a space, not a zero, to two characters, so the
                        ' 5th becomes " 5".
                        MsgBuffer.Append(CStr(TimeStamp.Day).PadLeft(2))
                        MsgBuffer.Append(" ")
                        MsgBuffer.Append(String.Format("{0:HH:mm:ss}", TimeStamp))
                        MsgBuffer.Append(" ")
                        MsgBuffer.Append(LocalHost)
                        MsgBuffer.Append(" ")
                        MsgBuffer.Append(Tag)
                        MsgBuffer.Append(": ")
                        ' The body comes from the shared BuildLogMessage helper, which formats
                        ' Content according to LogStyle.
                        ContentString = BuildLogMessage(LogStyle, Content)
                        MsgBuffer.Append(ContentString)
                    End If

                End If

                Return MsgBuffer.ToString()

            Catch ex As Exception

                Trace.WriteLine(ex.ToString())
                Return ""

            End Try

        End Function

        ''' <summary>
        ''' Host names with spaces are rejected, because spaces separate the header fields that
        ''' BuildMessage writes.
        ''' </summary>
        Public Function MsgFieldsValid() As Boolean

            Try

                If Facility = Facilities.NONE Then
                    Return False
                ElseIf Content Is Nothing Or Tag Is Nothing Or LocalHost Is Nothing Then
                    Return False
                ElseIf Content.Length = 0 Then
                    Return False
                ElseIf Tag.Length = 0 Then
                    Return False
                ElseIf LocalHost.Length = 0 Or LocalHost.Contains(" ") Then
                    Return False
                Else
                    Return True
                End If

            Catch ex As Exception

                Trace.WriteLine(ex.ToString)
                Return False

            End Try

        End Function

#End Region

    End Class

#End Region

#Region "Constructors"

    Public Sub New()

        Try

            ' These flags are reset so the object starts from the same state each time it is
            ' constructed.
            m_Disposed = False    'Reset for service restart
            m_AnyActive = False   'Reset for service restart
            m_ResetTimer = False  'Reset for service restart

            'Create synchronization objects; must be done before called routine
            m_QueueLock = New Object
            m_ClientLock = New Object
            m_SettingsLock = New Object

            'Status objects
            m_StopSignal = New StopSignal
            m_ProcessSignal = New ManualResetEvent(False)
            m_LogValues = New SyslogSettings

            'Set default tag value to process name
            m_ProcessName = GetProcessNameForTag()

            'This is the fastest way to get the hot host information
            m_CachedLocalHost = GetLocalHost()

            ' The queue is created under the same lock that AddMessageToQueue and ProcessMessages
            ' use to reach it.
            SyncLock m_QueueLock
                m_MsgQueue = New Queue(Of SyslogMessage)()
            End SyncLock

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

        End Try

    End Sub

#End Region

#Region "Public Properties"

    Public ReadOnly Property AnyActive() As Boolean
        Get
            Return m_AnyActive
        End Get
    End Property

    Public Property LocalIP() As String = ""
    Public Property DefaultTag() As String = ""
    Public Property DefaultLocalHost() As String = ""

    Public Property DefaultFacility() As Facilities
        Get
            Return m_DefaultFacility
        End Get
        Set(ByVal Value As Facilities)
            If [Enum].IsDefined(GetType(Facilities), Value) Then
                m_DefaultFacility = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter swaps the whole settings object at once under m_SettingsLock; a Nothing value
    ''' becomes a fresh default SyslogSettings.
    ''' </summary>
    Public Property LogValues() As SyslogSettings
        Get

            Dim v As SyslogSettings

            SyncLock m_SettingsLock
                v = m_LogValues
            End SyncLock

            Return v

        End Get
        Set(ByVal Value As SyslogSettings)

            Try

                SyncLock m_SettingsLock

                    If Value Is Nothing Then
                        m_LogValues = New SyslogSettings()
                    Else
                        m_LogValues = Value
                    End If

                    ' Recomputed on every assignment, so replacing the settings immediately turns
                    ' sending on or off.
                    m_AnyActive = m_LogValues.AnyActive()

                End SyncLock

            Catch ex As Exception

                Trace.WriteLine(ex.ToString)

            End Try
        End Set
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' m_Disposed is set first, so a second call does nothing; StopManager runs before the wait
    ''' handles are disposed, because the worker thread waits on them.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)

        Try

            If Not Me.m_Disposed Then

                m_Disposed = True

                If disposing Then

                    StopManager()

                    If m_ProcessSignal IsNot Nothing Then
                        m_ProcessSignal.Dispose()
                        m_ProcessSignal = Nothing
                    End If

                    If m_StopSignal IsNot Nothing Then
                        m_StopSignal.Dispose()
                        m_StopSignal = Nothing
                    End If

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

    ''' <summary>
    ''' Returns an empty string when the lookup fails; PerformSendMsg then falls back on the cached
    ''' host name or "UNKNOWNHOST".
    ''' </summary>
    Private Function GetLocalHost() As String

        Try

            Return Dns.GetHostName()

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)
            Return "" 'Just don't worry about it; use the cached local host

        End Try

    End Function

    ''' <summary>
    ''' For example, "Status Monitor_1" becomes "StatusMonitor1", which has no spaces and so is a
    ''' usable tag.
    ''' </summary>
    Private Function GetProcessNameForTag() As String

        Try

            Dim s As String = ""

            s = Process.GetCurrentProcess.ProcessName

            'Remove invalid characters
            s = Regex.Replace(s, "[^A-Za-z0-9]+", "")

            'Truncate if needed
            If s.Length > SyslogMessage.MAX_TAG_LENGTH Then
                s = Mid(s, 1, SyslogMessage.MAX_TAG_LENGTH)
            End If

            Return s

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing for a null, empty or unparseable address, and the caller then skips that
    ''' destination.
    ''' </summary>
    Private Function BuildIPEndpoint(ByVal IPAddr As String, ByVal Port As Integer) As IPEndPoint

        Dim TmpIP As IPAddress = Nothing
        Dim TmpEndpoint As IPEndPoint = Nothing

        Try

            If IPAddr IsNot Nothing AndAlso _
               IPAddr.Length > 0 AndAlso _
               IPAddress.TryParse(IPAddr, TmpIP) Then

                TmpEndpoint = New IPEndPoint(TmpIP, Port)

            End If

            Return TmpEndpoint

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs only on the worker thread. It fills in a missing host name, formats the message once as
    ''' ASCII, and sends the same bytes to each destination while holding m_ClientLock.
    ''' </summary>
    Private Sub PerformSendMsg(ByVal msg As SyslogMessage)

      Dim CreateLocalHost As Boolean
      Dim DestAddr As String
      Dim bActive As Boolean
      Dim MsgStr As String
      Dim MsgData() As Byte = Nothing
      Dim NewEndPoint As IPEndPoint

      Try

         ' Messages with no destinations are dropped without any output.
         If msg IsNot Nothing AndAlso msg.DestAddrList IsNot Nothing AndAlso msg.DestAddrList.Count > 0 Then

            'Create the origin host name if not already defined
            CreateLocalHost = False

            If msg.LocalHost Is Nothing Then
               CreateLocalHost = True
            ElseIf msg.LocalHost.Length = 0 Then
               CreateLocalHost = True
            End If

            If CreateLocalHost Then
               msg.LocalHost = GetLocalHost()
               If msg.LocalHost.Length > 0 Then
                  'Cache this for use in case getting host is unavailable
                  m_CachedLocalHost = msg.LocalHost
               ElseIf m_CachedLocalHost.Length > 0 Then
                  msg.LocalHost = m_CachedLocalHost
               Else
                  msg.LocalHost = "UNKNOWNHOST"
               End If
            End If

            MsgStr = msg.BuildMessage()

            If MsgStr.Length > 0 Then

               ' ASCII encoding turns any character outside ASCII into "?".
               MsgData = Encoding.ASCII.GetBytes(MsgStr)

               If MsgData.Length > 0 Then

                  ' Holding the client lock for the whole send stops ClientElapsedEvent or
                  ' StopManager from closing the socket in the middle of a send.
                  SyncLock m_ClientLock

                     Try

                        ' The idle timer is stopped first, so it cannot expire while the socket is
                        ' in use.
                        StopClientTimer()

                        If Not m_StopSignal.Stopped Then

                           bActive = InitializeSocket()

                           If bActive Then

                              'What a pain: Each client must be sent a separate datagram
                              For Each DestAddr In msg.DestAddrList
                                 NewEndPoint = BuildIPEndpoint(DestAddr, SYSLOG_PORT)
                                 If NewEndPoint IsNot Nothing Then
                                    SendPacket(MsgData, NewEndPoint)
                                 End If
                              Next

                           End If
                        End If

                     Catch ex As Exception

                        Trace.WriteLine(ex.ToString)

                     Finally

                        ' After a successful setup the idle countdown restarts with the reset flag
                        ' set. Otherwise the socket is discarded so the next message tries a fresh
                        ' one.
                        If bActive Then
                           ResetClientTimer(True)
                        Else
                           DestroySocket()
                        End If

                     End Try
                  End SyncLock

               End If
            End If

         End If

      Catch ex As Exception

         Trace.WriteLine(ex.ToString)

      End Try

    End Sub

    ''' <summary>
    ''' Worker thread loop: it wakes on either handle and, for the process signal, dequeues and
    ''' sends messages until the queue is empty or a stop is signalled.
    ''' </summary>
    Private Sub ProcessMessages()

        Dim bDone As Boolean
        Dim WaitHandles(0 To 1) As WaitHandle

        Try

            'The signaling array of wait handles
            WaitHandles(0) = m_StopSignal.Signal
            WaitHandles(1) = m_ProcessSignal

            While Not m_StopSignal.Stopped

                bDone = False

                ' When both handles are signalled, WaitAny returns the lowest index, so the stop
                ' signal at index 0 wins over pending work.
                If WaitHandle.WaitAny(WaitHandles) = 1 Then

                    If Not m_StopSignal.Stopped Then

                        'Not stopped; we're working on the queue

                        While Not bDone

                            Dim msg As SyslogMessage = Nothing

                            'Get the oldest item off the queue
                            SyncLock m_QueueLock
                                If m_MsgQueue.Count = 0 Then
                                    ' The signal is reset under the same lock that
                                    ' AddMessageToQueue holds when it enqueues and sets it. This
                                    ' way a message added between the empty check and the reset
                                    ' cannot be missed.
                                    m_ProcessSignal.Reset()
                                    bDone = True
                                Else
                                    msg = m_MsgQueue.Dequeue()
                                End If
                            End SyncLock

                            If Not bDone Then
                                If msg IsNot Nothing Then
                                    'Process and send the message to its destinations
                                    If Not m_StopSignal.Stopped Then
                                        PerformSendMsg(msg)
                                    End If
                                End If

                                ' Stop is checked after each message, so a long queue does not
                                ' delay shutdown by more than one send.
                                If m_StopSignal.Stopped Then
                                    bDone = True
                                End If
                            End If

                        End While

                    Else

                        'Else stopped; just exit

                    End If

                End If

            End While

        Catch ex As ThreadAbortException

            'Do nothing

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Replaces any existing timer with a fresh one-shot timer that is created stopped;
    ''' StartManager treats a False result as a failed start.
    ''' </summary>
    Private Function CreateClientTimer() As Boolean

        Dim Ret As Boolean = False

        Try

            m_ResetTimer = False

            If m_ClientTimer IsNot Nothing Then
                DestroyClientTimer()
            End If

            If m_ClientTimer Is Nothing Then

                m_ClientTimer = New Timers.Timer(TIMER_INTERVAL)
                ' With AutoReset False, each Start raises Elapsed once; the timer only runs again
                ' when ResetClientTimer starts it.
                m_ClientTimer.AutoReset = False
                m_ClientTimer.Enabled = False
                AddHandler m_ClientTimer.Elapsed, AddressOf Me.ClientElapsedEvent

                Ret = True
            End If

            Return Ret

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)
            Return Ret
        End Try

    End Function

    ''' <summary>
    ''' Runs on a timer thread. The first expiry after a send only rearms the timer with the flag
    ''' cleared, and the second expiry closes the socket.
    ''' </summary>
    Private Sub ClientElapsedEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Try

            SyncLock m_ClientLock

                If m_ResetTimer Then
                    ResetClientTimer(False)
                Else
                    DestroySocket()
                End If

            End SyncLock

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' m_ResetTimer is cleared even if disposal fails, so a later timer never rearms from an old
    ''' value.
    ''' </summary>
    Private Sub DestroyClientTimer()

        Try

            If m_ClientTimer IsNot Nothing Then
                m_ClientTimer.Stop()
                RemoveHandler m_ClientTimer.Elapsed, AddressOf Me.ClientElapsedEvent
                m_ClientTimer.Dispose()
                m_ClientTimer = Nothing
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            m_ResetTimer = False
        End Try

    End Sub

  Private Sub DestroySocket()

    'Be sure to first call: 'SyncLock m_ClientLock' before called

    Try

      If m_Socket IsNot Nothing Then
        m_Socket.Close()
        m_Socket.Dispose()
      End If

    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    Finally
      ' Cleared in Finally so that InitializeSocket builds a new socket next time, even if Close
      ' threw.
      m_Socket = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Reuses the current socket while it is still bound to LocalIP; otherwise it creates an IPv4 UDP
  ''' socket bound to LocalIP. LocalIP must hold a parseable address, and the default empty value
  ''' creates no socket, so nothing is sent.
  ''' </summary>
  Private Function InitializeSocket() As Boolean

    'Be sure to first call: 'SyncLock m_ClientLock' before calling
    '   unless otherwise indicated

    'We need to handle socket close errors on 10054 windows errors (closed by remote side)
    '  This only applies to UDP connections
    Dim Ret As Boolean
    Dim SIOUDPConnReset(3) As Byte
    Dim SIOUDPInBuffer(3) As Byte
    Dim IPAddr As IPAddress = Nothing
    Dim AppLocalIP As String

    Try

      AppLocalIP = LocalIP

      ' If LocalIP changes between sends, the next send rebinds the socket to the new address.
      If m_Socket IsNot Nothing AndAlso CType(m_Socket.LocalEndPoint, IPEndPoint).Address.ToString() <> AppLocalIP Then
        'Local IP address changed
        DestroySocket()
      End If

      If m_Socket IsNot Nothing Then
        Ret = True
      ElseIf IPAddress.TryParse(AppLocalIP, IPAddr) Then
        Try
          m_Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
          ' Port 0 lets the operating system pick the local port; only the local address is fixed.
          m_Socket.Bind(New IPEndPoint(IPAddr, 0))
          Ret = True
          Try
            'Ignore Errors
            m_Socket.IOControl(CType(SIO_UDP_CONNRESET, System.Net.Sockets.IOControlCode), SIOUDPConnReset, SIOUDPInBuffer)
          Catch ex As Exception
            'Ignore any exceptions
          End Try
        Catch ex As Exception
          'Ignore any exceptions
        End Try
      End If

    Catch ex As Exception
      'Ignore errors
    End Try

    Return Ret

  End Function

  ''' <summary>
  ''' Does nothing once the object is disposed or stopped, so a late send or timer callback cannot
  ''' restart the countdown during shutdown.
  ''' </summary>
  Private Sub ResetClientTimer(ByVal [Reset] As Boolean)

    Try
      If Not m_Disposed And Not m_StopSignal.Stopped Then
        m_ResetTimer = [Reset]
        If m_ClientTimer IsNot Nothing Then
          m_ClientTimer.Start()
        End If
      End If
    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try

  End Sub

  ''' <summary>
  ''' Caller must hold m_ClientLock. It returns False without sending when stopped, when given empty
  ''' input, or when there is no socket.
  ''' </summary>
  Private Function SendPacket(ByVal Packet() As Byte, ByVal RemoteIPEndPoint As IPEndPoint) As Boolean

    'Be sure to first call: 'SyncLock m_ClientLock' before called

    Dim ret As Boolean

    Try

      ret = False

      If Not m_StopSignal.Stopped AndAlso _
         (Packet IsNot Nothing And RemoteIPEndPoint IsNot Nothing) AndAlso _
         Packet.Length > 0 AndAlso _
         m_Socket IsNot Nothing AndAlso
         Not m_StopSignal.Stopped Then

        m_Socket.SendTo(Packet, Packet.Length, SocketFlags.None, RemoteIPEndPoint)

        ret = True

      End If

      Return ret

    Catch ex As System.Net.Sockets.SocketException
      ' Unreachable-host and invalid-address errors are left out of the trace output, so an
      ' unreachable destination does not write a trace on every send.
      If ex.ErrorCode <> UNREACHABLE_HOST And Not ex.ErrorCode = ADDRESS_NOT_VALID Then
        Trace.WriteLine(ex.ToString)
      End If
      Return ret
    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return ret

    End Try


  End Function

  ''' <summary>
  ''' Only pauses the timer; it stays allocated so that ResetClientTimer can start it again.
  ''' </summary>
  Private Sub StopClientTimer()

    Try

      If m_ClientTimer IsNot Nothing Then
        m_ClientTimer.Stop()
      End If

    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try

  End Sub

#End Region

#Region "Private Functions"

  ''' <summary>
  ''' Builds a SyslogMessage with defaults filled in and queues it, but only while the manager is
  ''' running. True means queued, not delivered.
  ''' </summary>
  Private Function AddMessageToQueue(ByVal Severity As LogLevels, _
                                     ByVal LogStyle As LogStyles, _
                                     ByVal Content As String, _
                                     ByVal TimeStamp As DateTime, _
                                     ByVal Facility As Facilities, _
                                     ByVal Tag As String, _
                                     ByVal LocalHost As String, _
                                     ByVal DestAddrList As List(Of String)) As Boolean

    Dim HasItem As Boolean
    Dim Ret As Boolean

    Try

      Ret = False

      ' Null or empty content or destination lists are rejected here, before a message object is
      ' built.
      If DestAddrList IsNot Nothing And Content IsNot Nothing Then

        If DestAddrList.Count > 0 And Content.Length > 0 Then

          Dim syslogmsg As New SyslogMessage()

          ' The list is stored by reference, not copied.
          syslogmsg.DestAddrList = DestAddrList
          syslogmsg.Content = Content
          syslogmsg.Severity = Severity
          syslogmsg.LogStyle = LogStyle
          syslogmsg.TimeStamp = TimeStamp

          ' For example, SendMessage passes Facilities.NONE, so with no other change the message
          ' gets local1.
          If Facility = Facilities.NONE Then
            syslogmsg.Facility = DefaultFacility
          Else
            syslogmsg.Facility = Facility
          End If

          'Set default if value not provided
          HasItem = False
          If Not HasItem Then
            If Tag IsNot Nothing AndAlso Tag.Length > 0 Then
              syslogmsg.Tag = Tag
              HasItem = True
            End If
          End If
          If Not HasItem Then
            If DefaultTag IsNot Nothing AndAlso DefaultTag.Length > 0 Then
              syslogmsg.Tag = DefaultTag
              HasItem = True
            End If
          End If
          If Not HasItem Then
            syslogmsg.Tag = m_ProcessName
          End If

          'Set default if value not provided
          HasItem = False
          If Not HasItem Then
            If LocalHost IsNot Nothing AndAlso LocalHost.Length > 0 Then
              syslogmsg.LocalHost = LocalHost
              HasItem = True
            End If
          End If
          If Not HasItem Then
            If DefaultLocalHost IsNot Nothing AndAlso DefaultLocalHost.Length > 0 Then
              syslogmsg.LocalHost = DefaultLocalHost
              HasItem = True
            End If
          End If

          SyncLock m_QueueLock
            'The next step is to send the message
            If ManagerRunning() Then
              m_MsgQueue.Enqueue(syslogmsg)
              ' Wakes the worker thread; the event stays set until the worker finds the queue
              ' empty.
              m_ProcessSignal.Set()
              Ret = True
            End If
          End SyncLock

        End If

      End If

      Return Ret

    Catch ex As Exception

      Trace.WriteLine(ex.ToString)
      Return Ret

    End Try

  End Function

#End Region

#Region "Public Methods"

  ''' <summary>
  ''' Passes levels numerically at or below the configured level; with a configured value of 3,
  ''' levels 0 to 3 pass. Any failure means "do not log".
  ''' </summary>
  Public Function CanLogLevel(ByVal LogLevel As LogLevels) As Boolean

    Try

      Return (LogLevel <= LogValues.LogLevel)

    Catch ex As Exception

      Return False

    End Try

  End Function

  ''' <summary>
  ''' True only while the worker thread exists, is alive, and no stop has been signalled.
  ''' </summary>
  Public Function ManagerRunning() As Boolean

    Dim bRunning As Boolean

    Try

      bRunning = False

      If m_WorkThread IsNot Nothing Then
        If m_WorkThread.IsAlive Then
          If Not m_StopSignal.Stopped Then
            bRunning = True
          End If
        End If
      End If

      Return bRunning

    Catch ex As Exception

      Trace.WriteLine(ex.ToString())
      Return bRunning

    End Try

  End Function

  ''' <summary>
  ''' Always stops first, so calling it twice leaves one worker thread and one timer. Any failed
  ''' step runs StopManager again through the Finally block.
  ''' </summary>
  Public Function StartManager() As Boolean

    Dim ret As Boolean

    Try

      ret = True

      'Stop it if already started
      StopManager()

      ' The stop signal is cleared before the thread starts; otherwise the new worker would see
      ' Stopped and exit at once.
      If ret AndAlso Not m_StopSignal.Reset() Then
        ret = False
      End If

      If ret AndAlso Not CreateClientTimer() Then
        ret = False
      End If

      If ret Then
        m_WorkThread = New Thread(AddressOf ProcessMessages)
        m_WorkThread.Start()
      End If

      Return ret

    Catch ex As Exception

      ret = False
      Trace.WriteLine(ex.ToString)
      Return False

    Finally

      If Not ret Then
        StopManager()
      End If

    End Try

  End Function

  ''' <summary>
  ''' The stop is signalled before anything is torn down, so the worker loop, PerformSendMsg and
  ''' SendPacket all see Stopped and stop starting new sends.
  ''' </summary>
  Public Sub StopManager()

    '* When called, all objects are destroyed,
    '* queued messages are cleared and
    '* all client connections are terminated

    Try
      If m_StopSignal IsNot Nothing Then
        m_StopSignal.SetSignal()
      End If
    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try

    Try

      SyncLock m_ClientLock
        DestroySocket()
      End SyncLock

    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try

    Try

      If m_WorkThread IsNot Nothing Then
        If m_WorkThread.IsAlive Then
          ' Waits up to STOP_TIMEOUT (2000 ms) and aborts the thread if it has not exited;
          ' ProcessMessages catches ThreadAbortException.
          If Not m_WorkThread.Join(STOP_TIMEOUT) Then
            m_WorkThread.Abort()
          End If
        End If
        m_WorkThread = Nothing
      End If

    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try

    Try

      ' Socket and timer are cleaned up again after the worker is gone, covering any send that was
      ' still running during the first cleanup.
      SyncLock m_ClientLock
        DestroySocket()
        DestroyClientTimer()
      End SyncLock

    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try

    Try
      ' Messages still queued are discarded, not sent.
      ClearQueue()
    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try

  End Sub

  ''' <summary>
  ''' Drops pending messages without sending them; a message already taken off the queue by the
  ''' worker can still be sent.
  ''' </summary>
  Public Sub ClearQueue()

    Try

      SyncLock m_QueueLock
        If m_MsgQueue IsNot Nothing Then
          m_MsgQueue.Clear()
        End If
      End SyncLock

    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try

  End Sub

  ''' <summary>
  ''' Sends to the destinations of the given settings instead of the current LogValues, skipping the
  ''' AnyActive check and the level check. It still requires a running manager.
  ''' </summary>
  Public Function SendAbsolute(ByVal Severity As LogLevels, _
                               ByVal LogStyle As LogStyles, _
                               ByVal Content As String, _
                               ByVal TimeStamp As DateTime, _
                               ByVal Facility As Facilities, _
                               ByVal Tag As String, _
                               ByVal LocalHost As String, _
                               ByVal AbsLogValues As SyslogSettings) As Boolean

    Dim ret As Boolean

    Try

      ret = False

      If AbsLogValues IsNot Nothing Then

        Dim templist As List(Of String) = AbsLogValues.GetActiveList()

        If templist IsNot Nothing AndAlso templist.Count > 0 Then

          If ManagerRunning() Then
            ret = AddMessageToQueue(Severity, LogStyle, Content, TimeStamp, Facility, Tag, LocalHost, templist)
          End If

        End If

      End If

      Return ret

    Catch ex As Exception

      Trace.WriteLine(ex.ToString)
      Return ret

    End Try

  End Function

  Public Function SendMessage(ByVal Severity As LogLevels, _
                              ByVal Content As String) As Boolean

    Dim ret As Boolean

    Try

      ' Uses the current time, the default facility and the default tag and host, and applies the
      ' level filter.
      ret = SendMessage(Severity, LogStyles.NONE, Content, Date.Now, Facilities.NONE, "", "", False)

      Return ret

    Catch ex As Exception

      Trace.WriteLine(ex.ToString)
      Return ret

    End Try

  End Function

  Public Function SendMessage(ByVal Severity As LogLevels, _
                              ByVal LogStyle As LogStyles, _
                              ByVal Content As String) As Boolean

    Dim ret As Boolean

    Try

      ret = SendMessage(Severity, LogStyle, Content, Date.Now, Facilities.NONE, "", "", False)

      Return ret

    Catch ex As Exception

      Trace.WriteLine(ex.ToString)
      Return ret

    End Try

  End Function

  Public Function SendMessage(ByVal Severity As LogLevels, _
                              ByVal LogStyle As LogStyles, _
                              ByVal Content As String, _
                              ByVal ForceSend As Boolean) As Boolean

    Dim ret As Boolean

    Try

      ' ForceSend True skips the CanLogLevel filter but still needs at least one active
      ' destination.
      ret = SendMessage(Severity, LogStyle, Content, Date.Now, Facilities.NONE, "", "", ForceSend)

      Return ret

    Catch ex As Exception

      Trace.WriteLine(ex.ToString)
      Return ret

    End Try

  End Function

  Public Function SendMessage(ByVal Severity As LogLevels, _
                              ByVal LogStyle As LogStyles, _
                              ByVal Content As String, _
                              ByVal TimeStamp As DateTime, _
                              ByVal Facility As Facilities, _
                              ByVal Tag As String, _
                              ByVal LocalHost As String, _
                              ByVal ForceSend As Boolean) As Boolean

    Dim ret As Boolean

    Dim bSend As Boolean
    Dim List As List(Of String)

    Try

      ret = False

      ' With no active destinations in the current settings, nothing is queued, even when
      ' ForceSend is set.
      If m_AnyActive Then
        If ForceSend Then
          bSend = True
        Else
          bSend = CanLogLevel(Severity)
        End If

        If bSend Then

          ' The destination list is read when the message is queued, so a later settings change
          ' does not redirect messages already in the queue.
          List = LogValues.GetActiveList
          If List IsNot Nothing AndAlso List.Count > 0 Then
            If ManagerRunning() Then
              ret = AddMessageToQueue(Severity, LogStyle, Content, TimeStamp, Facility, Tag, LocalHost, List)
            End If
          End If

        End If

      End If

      Return ret

    Catch ex As Exception

      Trace.WriteLine(ex.ToString)
      Return ret

    End Try

  End Function

#End Region

End Class
