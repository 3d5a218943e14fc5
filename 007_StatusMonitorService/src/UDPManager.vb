Imports System.Threading
Imports System.ServiceModel
Imports StatusMonitor.Support

' *************************************************************************************************
' * UDP manager class
' *      CLASS REWRITE FOR SERVICE ARCHITECTURE
' *************************************************************************************************

Friend Class UDPManager
    Implements IDisposable

   Private Const STATUS_MONITOR_REQUEST As String = "15000"                          ' Packet type ID for status monitor request
   Private Const STATUS_MONITOR_RESPONSE As String = "15001"                         ' Packet type ID for status monitor response
   Private Const EXTERNAL_SUPER_REQUEST As String = "15002"                          ' Packet type ID for request for external super item info
   Private Const EXTERNAL_SUPER_RESPONSE As String = "15003"                         ' Packet type ID for response for external super item info
   Private Const EXTERNAL_SUPER_CLEAR As String = "15004"                            ' Packet type ID for clear for external super flags

   Private Const BUFFER_SIZE As Integer = 4096                                       ' Max buffer size for receiving a UDP message
   Private Const STOP_TIMEOUT As Integer = 2000                                      ' Timeout value in ms for stop methods
   Private Const DEF_REQUEST_TIMEOUT As Integer = 5000                               ' Default timeout in ms for a request message
   Private Const ADDRESS_NOT_VALID As Integer = 10049                                ' Socket error number
   Private Const UNREACHABLE_HOST As Integer = 10065                                 ' Socket error number
   Private Const SIO_UDP_CONNRESET As Integer = -1744830452
   Private Const MAX_CALL_ATTEMPTS As Integer = 500                                  ' Max number of key gen attempts in the response class call ID generator

   Private Const DEF_HOP_COUNTER As Integer = 128                                    ' Default hop counter value
   Private Const HEADER_SIZE As Integer = 64                                         ' Size in bytes for a maximum length message header
   Private Const NUM_HEADER_ITEMS As Integer = 5                                     ' Number of items expected in extracted header array
   Private Const MONITOR_RESPONSE_DATA_COUNT As Integer = 8                          ' Number of data items expected in the response messages

' ==================================================================================================================================
' 
'    INNER CLASS DEFINITIONS
'
' ==================================================================================================================================

   Friend Class SendArguments
      Property IPAddr As String = ""
      Property Port As Integer = 0
      Property TimeoutMS As Integer = DEF_REQUEST_TIMEOUT
      Property AbortSignal As ManualResetEvent = Nothing

      Public Sub New()
         MyBase.New()
         _IPAddr = ""
         _Port = 0
         _TimeoutMS = DEF_REQUEST_TIMEOUT
         _AbortSignal = Nothing
      End Sub

      Public Sub New(IP As String, PortVal As Integer, TimeMS As Integer, AbortObj As ManualResetEvent)
         MyBase.New()
         _IPAddr = IP
         _Port = PortVal
         _TimeoutMS = If(TimeMS > 0, TimeMS, DEF_REQUEST_TIMEOUT)
         _AbortSignal = AbortObj
      End Sub

   End Class


   Friend Class RequestEventArgs
      Inherits EventArgs
      Property CallID As String = ""
      Property IPAddr As String = ""
      Property Port As Integer = 0

      Public Sub New(ID As String, IP As String, PortVal As Integer)
         Try
            _CallID = ID
            _IPAddr = IP
            _Port = PortVal
         Catch ex As Exception
            Trace.WriteLine(ex.ToString)
         End Try
      End Sub

   End Class


' ==================================================================================================================================

   Public Event UDPStartFailure(sender As Object, e As DataItems.PortStateEventArgs)
   Public Event UDPStateChanged(sender As Object, e As DataItems.PortStateEventArgs)
   Public Event MonitorStatusRequested(sender As Object, e As RequestEventArgs)

   Private m_LocalIP As String = ""                                               ' IP address on which to open the UDP listen port
   Private m_LocalPort As Integer = CTRL_DEF_UDP_PORT                             ' Port number on which to open the UDP listen port

   Private m_Active As Boolean = False
   Private m_StopFlag As Boolean = False
   Private m_Disposed As Boolean = False

   Private m_Client As Net.Sockets.Socket = Nothing                               ' UDP socket for message reception
   Private m_ClientLock As Object = Nothing                                       ' Lock for accesses to the UDP socket
   Private m_ControlLock As Object = Nothing                                      ' Lock for accesses to socket control methods

   Private m_ReceiveThread As Threading.Thread = Nothing
   Private m_RequestThread As Threading.Thread = Nothing

   Private m_RequestStore As RequestStore = Nothing
   Private m_ResponseStore As ResponseStore = Nothing

   Private m_StopSignal As ManualResetEvent = Nothing                                ' Set to signal shutdown in wait loops with receive thread

Public Sub New(IPAddr As String, Port As Integer)
   MyBase.New()

   Try
      Initialize(IPAddr, Port)
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
   End Try

End Sub

' =============================================================================
'  Summary:   Initialize class level structures
'  In:        n/a
'  Out:       Boolean:  True if successful
' =============================================================================

Private Function Initialize(IPAddr As String, Port As Integer) As Boolean

   Try
      m_Disposed = False
      m_Active = False
      m_StopFlag = False
      m_Client = Nothing
      m_ReceiveThread = Nothing
      m_RequestThread = Nothing

      m_ClientLock = New Object
      m_ControlLock = New Object

      m_RequestStore = New RequestStore
      m_ResponseStore = New ResponseStore
      m_StopSignal = New ManualResetEvent(False)

      m_LocalIP = IPAddr
      If PortRange.ValidNormPort(Port) Then m_LocalPort = Port

      Return True
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return False
   End Try

End Function

Public ReadOnly Property Active As Boolean
   Get
      Return m_Active
   End Get
End Property

Public ReadOnly Property LocalIP As String
   Get
      Return m_LocalIP
   End Get
End Property

Public ReadOnly Property LocalPort As Integer
   Get
      Return m_LocalPort
   End Get
End Property

' =============================================================================
'  Summary:   Report the state of the UDP thread in a PortStates value
' =============================================================================

Public ReadOnly Property UDPState As Enums.PortStates
   Get
      If m_Active Then
         Return Enums.PortStates.Open
      Else
         Return Enums.PortStates.Closed
      End If
   End Get
End Property

' =============================================================================
'  Summary:   Dispose of this object
'  In:        Disposing:  (Flag) Target for managed resources
' =============================================================================

Protected Overridable Sub Dispose(disposing As Boolean)

   Try
      If Not m_Disposed Then
         m_Disposed = True
         If disposing Then
            StopClient()       ' Kill any spawned threads
            m_StopSignal.Close()
            m_RequestStore.CloseSignals()
         End If
      End If
   Catch ex As Exception

   End Try

End Sub
' =============================================================================
'  Summary:  Dispose of this object
' =============================================================================

Public Sub Dispose() Implements IDisposable.Dispose

   Try
      Dispose(True)
      GC.SuppressFinalize(Me)
   Catch ex As Exception

   End Try

End Sub

' =============================================================================
'  Summary:  Returns a port state event args object for current state
' =============================================================================

Public Function GetPortStateEventArgs() As DataItems.PortStateEventArgs

   SyncLock m_ControlLock
      Return New DataItems.PortStateEventArgs(Me.UDPState, m_LocalIP, m_LocalPort)
   End SyncLock

End Function

' =============================================================================
'  Summary:  Overload with no args uses local IP and port
' =============================================================================

Public Function StartClient() As Boolean

   SyncLock m_ControlLock
      Return StartClient(m_LocalIP, m_LocalPort)
   End SyncLock

End Function

' =============================================================================
'  Summary:  Overload with just an IP uses current local port
' =============================================================================

Public Function StartClient(IPAddr As String) As Boolean

   SyncLock m_ControlLock
      Return StartClient(IPAddr, m_LocalPort)
   End SyncLock

End Function

' =============================================================================
'  Summary:  Overload with just a port uses current local IP
' =============================================================================

Public Function StartClient(Port As Integer) As Boolean

   SyncLock m_ControlLock
      Return StartClient(m_LocalIP, Port)
   End SyncLock

End Function


' =============================================================================
'  Summary:     Start the UDP receive/request threads
'                   If an error occurs, fire the error event and leave this
'                   object in a stopped state.
'  Parameters:  IPAddr -- Address on which to open a UDP socket
'               Port -- Port number for the UDP socket
'  Returns:     A flag indicating success
' =============================================================================

Public Function StartClient(IPAddr As String, Port As Integer) As Boolean

   Dim bCont As Boolean, bOrigActive As Boolean, iOrigPort As Integer
   Dim strOrigIP As String = ""
   Dim theAddr As System.Net.IPAddress = Nothing
   Dim InBytes() As Byte = New Byte(3) {}
   Dim OutBytes() As Byte = New Byte(3) {}

   SyncLock m_ControlLock
      Try
         ' Save current info, then populate new UDP listen info
         bCont = True
         bOrigActive = m_Active
         strOrigIP = m_LocalIP
         iOrigPort = m_LocalPort
         If Not PortRange.ValidNormPort(Port) Then Port = m_LocalPort

         ' Do we need to stop and restart the current receive thread?
         If (IPAddr <> m_LocalIP) Or (Port <> m_LocalPort) Or (Not m_Active) Then
            StopClient(True)     ' don't empty the event
            m_LocalIP = IPAddr
            m_LocalPort = Port
            m_StopFlag = False
            m_StopSignal.Reset()

            ' Initialize request store wait loop
            If Not m_RequestStore.InitializeWait() Then bCont = False

            ' Parse the socket address
            If Not Net.IPAddress.TryParse(IPAddr, theAddr) Then
               bCont = False
               theAddr = Nothing
            End If

            ' Create the socket and listen
            If bCont Then
               SyncLock m_ClientLock
                  Try
                     m_Client = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp)
                     m_Client.Bind(New Net.IPEndPoint(theAddr, m_LocalPort))

                     ' prevent ICMP port-in-use forced connection resets to UDP port from breaking receive requests
                     Try
                        m_Client.IOControl(SIO_UDP_CONNRESET, InBytes, OutBytes)
                     Catch
                        ' ignore failure as it simply means this code is not running on Windows
                     End Try

                  Catch ex As Exception
                     bCont = False
                  End Try
               End SyncLock
            End If

            ' Create the request processing thread
            If bCont Then
               m_RequestThread = New Thread(AddressOf ProcessRequests)
               m_RequestThread.Start()
            End If

            ' Create the receive thread
            If bCont Then
               m_ReceiveThread = New Thread(AddressOf ReceivePackets)
               m_ReceiveThread.Start()
            End If
         End If

         Return bCont

      Catch ex As Exception
         bCont = False
         Trace.WriteLine(ex.ToString)
         Return False
      Finally
         If bCont Then
            m_Active = True
         Else
            StopClient(True)
            RaiseEvent UDPStartFailure(Me, Me.GetPortStateEventArgs)
         End If

         ' Fire change event based on new and original states
         If (m_Active <> bOrigActive) Or (m_LocalIP <> strOrigIP) Or (m_LocalPort <> iOrigPort) Then
            RaiseEvent UDPStateChanged(Me, Me.GetPortStateEventArgs)
         End If
      End Try
   End SyncLock

End Function


' =============================================================================
'  Summary:  Overload with unspecified HideEvents value assumes false
' =============================================================================

Public Sub StopClient()
   StopClient(False)
End Sub

' =============================================================================
'  Summary:     Stop the threads for this object.
'  Parameters:  HideEvents -- Optional flag, if true failure and state change events 
'                  are not fired by this method, defaults to false if not specified
' =============================================================================

Public Sub StopClient(HideEvents As Boolean)

   Dim bOrigActive As Boolean

   SyncLock m_ControlLock
      ' Close open UDP sockets and end the server thread(s)
      Try
         bOrigActive = m_Active
         m_Active = False
         m_StopFlag = True
         m_StopSignal.Set()            ' Signal all threads to end
         m_RequestStore.StopWait()     ' Signal the wait loop in the request store

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      Finally
         If bOrigActive And (Not HideEvents) Then RaiseEvent UDPStateChanged(Me, Me.GetPortStateEventArgs)
      End Try

      ' Disconnect the UDP client
      Try
         SyncLock m_ClientLock
            If m_Client IsNot Nothing Then
               m_Client.Close()
            End If
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      ' Stop the Receive Thread
      Try
         If m_ReceiveThread IsNot Nothing Then                                          ' Shut down the receive thread
            If (m_ReceiveThread.IsAlive) AndAlso (Not m_ReceiveThread.Join(STOP_TIMEOUT)) Then
               m_ReceiveThread.Abort()
            End If
            m_ReceiveThread = Nothing
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      ' Stop the Request Processing Thread
      Try
         If m_RequestThread IsNot Nothing Then                                          ' Shut down the request thread
            If (m_RequestThread.IsAlive) AndAlso (Not m_RequestThread.Join(STOP_TIMEOUT)) Then
               m_RequestThread.Abort()
            End If
            m_RequestThread = Nothing
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      ' Dispose of the socket object
      Try
         SyncLock m_ClientLock
            If m_Client IsNot Nothing Then
               m_Client.Dispose()
               m_Client = Nothing
            End If
         End SyncLock
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

      ' Empty the queues in the request and response stores
      Try
         If m_RequestStore IsNot Nothing Then m_RequestStore.Clear()
         If m_ResponseStore IsNot Nothing Then m_ResponseStore.Clear()
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

   End SyncLock

End Sub

' =============================================================================
'  Summary:  Handles all begin invoke calls for status monitor requests
' =============================================================================

Private Delegate Function SendMonitorRequestDelegate(SendArgs As SendArguments,
                                                     ByRef params As DataItems.MonitorResponse) As Boolean
Public Function BeginSendMonitorRequest(SendArgs As SendArguments) As IAsyncResult

   Try
      Dim RequestDelegate As New SendMonitorRequestDelegate(AddressOf Me.SendMonitorRequest)
      Return RequestDelegate.BeginInvoke(SendArgs, Nothing, Nothing, Nothing)
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return Nothing
   End Try

End Function

Public Function EndSendMonitorRequest(arBeginMethod As IAsyncResult,
                                      ByRef params As DataItems.MonitorResponse) As Boolean

   Dim bVal As Boolean = False

   Try
      If arBeginMethod IsNot Nothing Then
         bVal = DirectCast(DirectCast(arBeginMethod, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, SendMonitorRequestDelegate).EndInvoke(params, arBeginMethod)
         arBeginMethod.AsyncWaitHandle.Close()
         arBeginMethod.AsyncWaitHandle.Dispose()
      End If
      Return bVal
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   End Try

End Function

' =============================================================================
'  Summary:  Send a status monitor request via UDP and block waiting for a
'               response until the specified timeout
' =============================================================================

Public Function SendMonitorRequest(SendArgs As SendArguments,
                                   ByRef params As DataItems.MonitorResponse) As Boolean

   Dim bVal As Boolean
   Dim strCallID As String = ""
   Dim Header As String, MsgData As String
   Dim RequestMsg() As Byte = Nothing
   Dim DataValues() As String = Nothing
   Dim RespObj As UDPResponse = Nothing

   Try
      ' Initialize and construct 
      bVal = False
      params = New DataItems.MonitorResponse

      ' Create a response message and header
      If m_Active Then
         RespObj = m_ResponseStore.CreateItem(STATUS_MONITOR_RESPONSE)
         If RespObj IsNot Nothing Then
            strCallID = RespObj.CallID
            Header = BuildMsgHeader(STATUS_MONITOR_REQUEST, 0, strCallID, DEF_HOP_COUNTER, 0)
            MsgData = BuildStatusRequestData(m_LocalPort)

            ' Create the full message and send it on the wire
            If BuildFullMsg(Header, MsgData, RequestMsg) Then
               If SendRequestMessage(SendArgs, RequestMsg, RespObj) Then
                  If RespObj.ValidResponse Then

                     ' Retrieve the response data, ignoring a failed extraction attempt
                     If ExtractDataValues(RespObj.PacketData, DataValues) Then
                        If (DataValues.Length >= MONITOR_RESPONSE_DATA_COUNT) Then
                           params.MainState = CInt(DataValues(0))                    ' 0: Main State
                           params.Paused = (DataValues(1) = "1")                     ' 1: Pause state (0 or 1)
                           params.TotalItems = CInt(DataValues(2))                   ' 2: Total number of items
                           params.UnknownCount = CInt(DataValues(3))                 ' 3: Unknown status count
                           params.NormalCount = CInt(DataValues(4))                  ' 4: Normal count
                           params.WarningCount = CInt(DataValues(5))                 ' 5: Warning count
                           params.FailureCount = CInt(DataValues(6))                 ' 6: Failure count
                           params.DisabledCount = CInt(DataValues(7))                ' 7: Disabled item count
                           If DataValues.Length >= 9 Then
                              params.ToolVersion = Trim(DataValues(8))               ' 8: Version string
                           End If
                           If DataValues.Length >= 10 Then params.AlarmCount = CInt(DataValues(9))        ' 9: Alarm count
                           If DataValues.Length >= 11 Then params.NumFireTests = CInt(DataValues(10))     ' 10: Number of concurrent fire tests
                           bVal = True
                        End If
                     End If
                  End If
               End If
            End If
         End If
      End If

      Return bVal

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   Finally
      m_ResponseStore.DeleteItem(strCallID)
   End Try

End Function

' =============================================================================
'  Summary:  Take a status monitor response object and send it to an IP/port
'               destination endpoint via UDP
' =============================================================================

Public Function SendMonitorResponse(args As RequestEventArgs, params As DataItems.MonitorResponse) As Boolean

   Dim bVal As Boolean
   Dim Header As String, MsgData As String
   Dim ResponseMsg() As Byte = Nothing
   Dim RemoteEndpoint As Net.IPEndPoint = Nothing

   Try
      ' Initialize and construct 
      bVal = False

      ' Create a response message and header
      If m_Active Then
         Header = BuildMsgHeader(STATUS_MONITOR_RESPONSE, 0, args.CallID, DEF_HOP_COUNTER, 0)
         MsgData = BuildStatusResponseData(params)

         ' Create the full message and send it on the wire
         If BuildFullMsg(Header, MsgData, ResponseMsg) Then
            RemoteEndpoint = BuildIPEndpoint(args.IPAddr, args.Port)
            If RemoteEndpoint IsNot Nothing Then
               If SendPacket(ResponseMsg, RemoteEndpoint) Then bVal = True
            End If
         End If
      End If

      Return bVal

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   End Try

End Function


' =============================================================================
'  Summary:  Execute an external super request to this port from another port
' =============================================================================

Private Delegate Function SendExtSuperRequestDelegate(SendArgs As SendArguments,
                                                     ByRef params As DataItems.ExtSuperResponse) As Boolean

Public Function BeginExtSuperRequest(SendArgs As SendArguments) As IAsyncResult

   Try
      Dim RequestDelegate As New SendExtSuperRequestDelegate(AddressOf Me.SendExtSuperRequest)
      Return RequestDelegate.BeginInvoke(SendArgs, Nothing, Nothing, Nothing)
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return Nothing
   End Try

End Function

Public Function EndExtSuperRequest(arBeginMethod As IAsyncResult,
                                      ByRef params As DataItems.ExtSuperResponse) As Boolean

   Dim bVal As Boolean = False

   Try
      If arBeginMethod IsNot Nothing Then
         bVal = DirectCast(DirectCast(arBeginMethod, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, SendExtSuperRequestDelegate).EndInvoke(params, arBeginMethod)
         arBeginMethod.AsyncWaitHandle.Close()
         arBeginMethod.AsyncWaitHandle.Dispose()
      End If
      Return bVal
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   End Try

End Function

' =============================================================================
'  Summary:  Execute an external super clear for this port from another port
' =============================================================================

Private Delegate Function SendExtSuperClearDelegate(SendArgs As SendArguments,
                                                    ClearFlags As Generic.List(Of Boolean),
                                                    ByRef params As DataItems.ExtSuperResponse) As Boolean

Public Function BeginExtSuperClear(SendArgs As SendArguments, ClearFlags As Generic.List(Of Boolean)) As IAsyncResult

   Try
      Dim RequestDelegate As New SendExtSuperClearDelegate(AddressOf Me.SendExtSuperClear)
      Return RequestDelegate.BeginInvoke(SendArgs, ClearFlags, Nothing, Nothing, Nothing)
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return Nothing
   End Try

End Function

Public Function EndExtSuperClear(arBeginMethod As IAsyncResult,
                                      ByRef params As DataItems.ExtSuperResponse) As Boolean

   Dim bVal As Boolean = False

   Try
      If arBeginMethod IsNot Nothing Then
         bVal = DirectCast(DirectCast(arBeginMethod, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, SendExtSuperClearDelegate).EndInvoke(params, arBeginMethod)
         arBeginMethod.AsyncWaitHandle.Close()
         arBeginMethod.AsyncWaitHandle.Dispose()
      End If
      Return bVal
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   End Try

End Function

Public Function SendExtSuperClear(SendArgs As SendArguments,
                                  ClearFlags As Generic.List(Of Boolean),
                                  ByRef params As DataItems.ExtSuperResponse) As Boolean

   Dim bVal As Boolean
   Dim strCallID As String = ""
   Dim Header As String, MsgData As String
   Dim RequestMsg() As Byte = Nothing
   Dim DataValues() As String = Nothing
   Dim RespObj As UDPResponse = Nothing
   Dim ItemList As Generic.List(Of DataItems.ExtSuperItem) = Nothing

   Try
      ' Initialize and construct 
      bVal = False
      params = Nothing

      ' Create a response message and header
      If m_Active Then
         RespObj = m_ResponseStore.CreateItem(EXTERNAL_SUPER_RESPONSE)
         If RespObj IsNot Nothing Then
            strCallID = RespObj.CallID
            Header = BuildMsgHeader(EXTERNAL_SUPER_CLEAR, 0, strCallID, DEF_HOP_COUNTER, 0)
            MsgData = BuildClearFlagsData(m_LocalPort, ClearFlags)

            ' Create the full message and send it on the wire
            If BuildFullMsg(Header, MsgData, RequestMsg) Then
               If SendRequestMessage(SendArgs, RequestMsg, RespObj) Then
                  If RespObj.ValidResponse Then

                     ' Retrieve the response data, ignoring a failed extraction attempt
                     If ExtractDataValues(RespObj.PacketData, DataValues) Then
                        If BuildExtSuperItemList(DataValues, ItemList) Then
                           params = New DataItems.ExtSuperResponse(ItemList)
                           bVal = True
                        End If
                     End If
                  End If
               End If
            End If
         End If
      End If

      Return bVal

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   Finally
      m_ResponseStore.DeleteItem(strCallID)
   End Try

End Function

Public Function SendExtSuperRequest(SendArgs As SendArguments,
                                    ByRef params As DataItems.ExtSuperResponse) As Boolean

   Dim bVal As Boolean
   Dim strCallID As String = ""
   Dim Header As String, MsgData As String
   Dim RequestMsg() As Byte = Nothing
   Dim DataValues() As String = Nothing
   Dim RespObj As UDPResponse = Nothing
   Dim ItemList As Generic.List(Of DataItems.ExtSuperItem) = Nothing

   Try
      ' Initialize and construct 
      bVal = False
      params = Nothing

      ' Create a response message and header
      If m_Active Then
         RespObj = m_ResponseStore.CreateItem(EXTERNAL_SUPER_RESPONSE)
         If RespObj IsNot Nothing Then
            strCallID = RespObj.CallID
            Header = BuildMsgHeader(EXTERNAL_SUPER_REQUEST, 0, strCallID, DEF_HOP_COUNTER, 0)
            MsgData = BuildStatusRequestData(m_LocalPort)

            ' Create the full message and send it on the wire
            If BuildFullMsg(Header, MsgData, RequestMsg) Then
               If SendRequestMessage(SendArgs, RequestMsg, RespObj) Then
                  If RespObj.ValidResponse Then

                     ' Retrieve the response data, ignoring a failed extraction attempt
                     If ExtractDataValues(RespObj.PacketData, DataValues) Then
                        If BuildExtSuperItemList(DataValues, ItemList) Then
                           params = New DataItems.ExtSuperResponse(ItemList)
                           bVal = True
                        End If
                     End If
                  End If
               End If
            End If
         End If
      End If

      Return bVal

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   Finally
      m_ResponseStore.DeleteItem(strCallID)
   End Try

End Function

Private Function BuildExtSuperItemList(DataValues() As String, ByRef ItemList As Generic.List(Of DataItems.ExtSuperItem)) As Boolean

   Dim i As Integer, idx As Integer
   Dim bVal As Boolean
   Dim Cnt As Integer, ArrayLen As Integer

   Try
      bVal = True
      ItemList = New Generic.List(Of DataItems.ExtSuperItem)

      ' Create a list with the base info
      ArrayLen = DataValues.Length
      If ArrayLen = 0 Then
         bVal = False
      Else
         Cnt = CInt(DataValues(0))
         ' Each listed item carries at least one value after the count
         If Cnt > ArrayLen - 1 Then Cnt = ArrayLen - 1
         If Cnt > 0 Then
            idx = 1
            For i = 1 To Cnt
               Dim ThisItem As New DataItems.ExtSuperItem
               Dim strDataItem As String
               ThisItem.DisplayID = i
               If idx < ArrayLen Then
                  strDataItem = Trim(DataValues(idx))
                  If Validation.IsDigitString(strDataItem) Then
                     ThisItem.InputFlag = CInt(strDataItem)
                  End If
               End If
               ItemList.Add(ThisItem)
               idx += 1
            Next

            ' Update the failure counts
            For i = 1 To Cnt
               If idx < ArrayLen Then
                  Dim strDataItem As String = Trim(DataValues(idx))
                  If Validation.IsDigitString(strDataItem) Then
                     ItemList(i - 1).FailCount = CInt(strDataItem)
                  End If
               End If
               idx += 1
            Next

            ' Update the syslog strings
            For i = 1 To Cnt
               If idx < ArrayLen Then
                  ItemList(i - 1).SyslogMsg = Trim(DataValues(idx))
               End If
               idx += 1
            Next

         End If
      End If

      Return bVal

   Catch ex As Exception
      bVal = False
      Trace.WriteLine(ex.ToString)
      Return False
   End Try

End Function

Private Function BuildClearFlagsData(Port As Integer, ClearFlags As Generic.List(Of Boolean)) As String

   Dim i As Integer, Cnt As Integer
   Dim oSB As New System.Text.StringBuilder

   Try
      If ClearFlags IsNot Nothing Then
         Cnt = ClearFlags.Count
         If (Cnt > 0) AndAlso (ClearFlags.Contains(True)) Then
            oSB.Append(Port)
            oSB.Append(",")
            oSB.Append(Cnt)
            For i = 1 To Cnt
               If ClearFlags(i - 1) Then
                  oSB.Append(",1")
               Else
                  oSB.Append(",0")
               End If
            Next i
            oSB.Append(ControlChars.NullChar)
         End If
      End If

      Return oSB.ToString

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return ""
   End Try

End Function

' =============================================================================
'  Summary:  Build a full message from a header string and a data string
'               The header is padded or cut to HEADER_SIZE bytes
' =============================================================================

Private Function BuildFullMsg(strHead As String, strData As String, ByRef FullBytes() As Byte) As Boolean

   Dim bVal As Boolean
   Dim HeadBytes() As Byte
   Dim DataBytes() As Byte

   Try
      bVal = False           ' flag that all is well
      FullBytes = Nothing

      ' Convert the strings to bytes, populate return buffer with padded header and data bytes
      If (Len(strHead) > 0) And (Len(strData) > 0) Then
         HeadBytes = Text.Encoding.ASCII.GetBytes(strHead)
         ReDim Preserve HeadBytes(0 To HEADER_SIZE - 1)
         DataBytes = Text.Encoding.ASCII.GetBytes(strData)
         ReDim FullBytes(0 To (HEADER_SIZE + DataBytes.GetLength(0)) - 1)
         Array.Copy(HeadBytes, 0, FullBytes, 0, HEADER_SIZE)
         Array.Copy(DataBytes, 0, FullBytes, HEADER_SIZE, DataBytes.GetLength(0))
         bVal = True
      End If

      Return bVal

   Catch ex As Exception
      FullBytes = Nothing
      Trace.WriteLine(ex.ToString)
      Return False
   End Try

End Function

' =============================================================================
'  Summary:  Attempt to convert an IP address string into an IPEndPoint object
' =============================================================================

Private Function BuildIPEndpoint(IPAddr As String, Port As Integer) As Net.IPEndPoint

   Dim IPv4Addr As Net.IPAddress = Nothing
   Dim NewIPEndpoint As Net.IPEndPoint = Nothing

   Try
      ' Ignore a blank address, otherwise try to parse the string
      If (IPAddr IsNot Nothing) AndAlso (IPAddr.Length > 0) Then
         If Net.IPAddress.TryParse(IPAddr, IPv4Addr) Then
            NewIPEndpoint = New Net.IPEndPoint(IPv4Addr, Port)
         End If
      End If

      Return NewIPEndpoint

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return Nothing
   End Try

End Function

' =============================================================================
'  Summary:  Create a message header string given the input values, max size
'               of final string is 64 characters
' =============================================================================

Private Function BuildMsgHeader(MsgType As String, VersNum As Integer, CallID As String,
                                HopCounter As Integer, Channel As Integer) As String

   Dim strHead As String = ""

   Try
      If (Len(MsgType) > 0) And (Len(CallID) > 0) Then
         strHead = MsgType & "," & VersNum & "," & CallID & "," & HopCounter & "," & Channel & ControlChars.NullChar
      End If

      Return strHead

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return ""
   End Try

End Function

' =============================================================================
'  Summary:  Build a status monitor request data message string
' =============================================================================

Private Function BuildStatusRequestData(Port As Integer) As String

   Try
      Return Port & ControlChars.NullChar

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return ""
   End Try

End Function

' =============================================================================
'  Summary:  Build the data portion of a status monitor response string
' =============================================================================

Private Function BuildStatusResponseData(params As DataItems.MonitorResponse) As String

   Dim strData As String

   Try
      ' Create the output string
      strData = CStr(CInt(params.MainState))
      If params.Paused Then
         strData &= ",1,"
      Else
         strData &= ",0,"
      End If
      strData &= (params.TotalItems & "," & params.UnknownCount & "," & params.NormalCount & "," &
                  params.WarningCount & "," & params.FailureCount & "," & params.DisabledCount &
                  "," & params.ToolVersion & "," & params.AlarmCount & "," & params.NumFireTests & ControlChars.NullChar)
      Return strData

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return ""
   End Try

End Function

' =============================================================================
'  Summary:  Extract data values from a raw packet message as an array of strings
'                Returns true if all values could be extracted
' =============================================================================

Private Function ExtractDataValues(ByRef Packet() As Byte, ByRef DataValues() As String) As Boolean

   Dim i As Integer, bVal As Boolean, PacketLen As Integer
   Dim strData As String = ""

   Try
      bVal = True                      ' Assume validity to start
      DataValues = Nothing             ' No data yet

      ' Packet must be longer than the header
      If bVal Then
         If Packet Is Nothing Then
            bVal = False
         Else
            PacketLen = Packet.GetLength(0)
            If PacketLen <= HEADER_SIZE Then
               bVal = False
            End If
         End If
      End If

      ' Convert the data portion of the packet to string and trim null characters
      If bVal Then
         strData = Text.Encoding.ASCII.GetString(Packet, HEADER_SIZE, PacketLen - HEADER_SIZE)
         strData = TrimToNull(strData)
      End If

      ' Break the data into array items
      If bVal Then
         If strData.Length = 0 Then
            bVal = False
         Else
            DataValues = Split(strData, ",")
         End If
      End If

      Return bVal

   Catch ex As Threading.ThreadAbortException
      Return False
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return False
   End Try

End Function

' =============================================================================
'  Summary:  Extract header items from a buffer of NumBytes in length, the buffer
'                is expected to be the full packet.
'            Note that the function only processes sizes greater than 0.
' =============================================================================

Private Function ExtractHeaderInfo(ByRef buffer() As Byte, NumBytes As Integer, ByRef HeaderInfo As HeaderInfo) As Boolean

   Dim strHeader As String
   Dim Size As Integer, bVal As Boolean

   Try
      bVal = False
      HeaderInfo = New HeaderInfo

      ' Keep only the first HEADER_SIZE bytes
      If (buffer IsNot Nothing) AndAlso (NumBytes > 0 And buffer.Length > 0) Then
         Size = Math.Min(NumBytes, buffer.Length)
         Size = Math.Min(Size, HEADER_SIZE)
         strHeader = Text.Encoding.ASCII.GetString(buffer, 0, Size)

         ' Trim past the first NULL character, if it exists, then split to form the array
         strHeader = TrimToNull(strHeader)
         If strHeader.Length > 0 Then
            Dim strItems() As String = Split(strHeader, ",")
            If strItems.Length >= NUM_HEADER_ITEMS Then
               HeaderInfo.PacketID = Trim(strItems(0))
               HeaderInfo.VersNum = Trim(strItems(1))
               HeaderInfo.CallID = Trim(strItems(2))
               HeaderInfo.HopCounter = Trim(strItems(3))
               HeaderInfo.Channel = Trim(strItems(4))
               bVal = True
            End If
         End If
      End If

      Return bVal

   Catch ex As Threading.ThreadAbortException
      Return bVal
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   End Try

End Function

' =============================================================================
'  Summary:  Wait in a loop, processing requests from the input store
'  NOTE: Running in the request thread.
' =============================================================================

Private Sub ProcessRequests()

   Try
      Dim bDone As Boolean = False
      While Not bDone

         ' Wait for the thread to be shut down or for a request to appear
         If m_StopFlag Then bDone = True                                          ' shutdown signal.
         If Not bDone Then
            Dim oRequest As UDPRequest = m_RequestStore.WaitForRequest()          ' data signal
            If m_StopFlag Then bDone = True                                       ' shutdown signal.
            If Not bDone Then
               If (oRequest IsNot Nothing) AndAlso (oRequest.HeadInfo IsNot Nothing) Then
                  Select Case oRequest.HeadInfo.PacketID
                     Case STATUS_MONITOR_REQUEST
                        ProcessStatusMonitorRequest(oRequest)

                  End Select

               End If
            End If
         End If
      End While

   Catch ex As Threading.ThreadAbortException

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
   End Try

End Sub

' =============================================================================
'  Summary:  Handle a status monitor request, extract the request data values,
'               fire an event to request the monitor status
' =============================================================================

Private Function ProcessStatusMonitorRequest(Request As UDPRequest) As Boolean

   Dim bVal As Boolean
   Dim strID As String, strIP As String, iPort As Integer
   Dim dataValues() As String = Nothing
   Dim EventArgs As RequestEventArgs

   Try
      bVal = False

      strID = Request.HeadInfo.CallID
      strIP = Request.SourceIP.Address.ToString
      If ExtractDataValues(Request.PacketData, dataValues) _
            AndAlso (dataValues IsNot Nothing) AndAlso (dataValues.Length > 0) Then
         iPort = CInt(dataValues(0))
         EventArgs = New RequestEventArgs(strID, strIP, iPort)
         If m_Active Then
            RaiseEvent MonitorStatusRequested(Me, EventArgs)
            bVal = True
         End If
      End If

      Return bVal

   Catch ex As Threading.ThreadAbortException
      Return bVal
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   End Try

End Function

' =============================================================================
'  Summary:  Receive UDP packets, construct a packet object, and add the new 
'               packet to the appropriate processing queue
' =============================================================================

Private Sub ReceivePackets()

   Dim BytesReceived As Integer = Nothing, buffer() As Byte = New Byte((BUFFER_SIZE - 1)) {}
   Dim oHeading As HeaderInfo = Nothing, pktEndPoint As New System.Net.IPEndPoint(Net.IPAddress.Any, 0)
   Dim remSocket As Net.IPEndPoint = Nothing

   Try

      While Not m_StopFlag

         ' Receive the next packet
         Try
            BytesReceived = 0
            Array.Clear(buffer, 0, BUFFER_SIZE)
            remSocket = pktEndPoint
            BytesReceived = m_Client.ReceiveFrom(buffer, remSocket)
         Catch ex As Net.Sockets.SocketException
            If Not m_StopFlag Then Thread.Sleep(1)   ' Prevents highly unlikely runaway thread
         Catch ex As Exception

         End Try

         ' If there is data in the packet, interpret it and add it to the packet store
         If (Not m_StopFlag) And (BytesReceived > 0) AndAlso (ExtractHeaderInfo(buffer, BytesReceived, oHeading)) Then

            ' Store the packet data into the appropriate store if it is a request or response
            '   Otherwise discard it
            Select Case oHeading.PacketID
               Case STATUS_MONITOR_REQUEST
                  ' A monitor status request
                  m_RequestStore.StoreRequest(buffer, BytesReceived, oHeading, remSocket)

               Case STATUS_MONITOR_RESPONSE, EXTERNAL_SUPER_RESPONSE
                  m_ResponseStore.StoreResponse(buffer, BytesReceived, oHeading, remSocket)

               Case Else
                  ' Ignore other packet types
            End Select

         End If

      End While

   Catch ex As Threading.ThreadAbortException

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
   End Try

End Sub

' =============================================================================
'  Summary:  Send a properly formed message to a remote endpoint IP address
' =============================================================================

Private Function SendPacket(Packet() As Byte, RemoteIPEndPoint As Net.IPEndPoint) As Boolean

   Dim bVal As Boolean

   Try
      bVal = False

      If m_Active AndAlso (Packet IsNot Nothing) And (RemoteIPEndPoint IsNot Nothing) AndAlso (Packet.Length > 0) Then
         SyncLock m_ClientLock
            If (m_Client IsNot Nothing) AndAlso (m_Active) Then
               m_Client.SendTo(Packet, Packet.Length, Net.Sockets.SocketFlags.None, RemoteIPEndPoint)
               bVal = True
            End If
         End SyncLock
      End If
      Return bVal

   Catch ex As Net.Sockets.SocketException
      If ex.ErrorCode <> UNREACHABLE_HOST And ex.ErrorCode <> ADDRESS_NOT_VALID Then
         ' Do not report on unreachability or on bad addresses that may be customer misconfigurations
         Trace.WriteLine(ex.ToString)
      End If
      Return False
   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return False
   End Try

End Function

' =============================================================================
'  Summary:  Send a UDP request message and then block waiting for the
'               response message to appear in the response message store.
' =============================================================================

Private Function SendRequestMessage(SendArgs As SendArguments, Packet() As Byte, ByRef RespObj As UDPResponse) As Boolean

   Dim bVal As Boolean, iWaitTime As Integer
   Dim Signals() As Threading.WaitHandle = New Threading.WaitHandle(2) {}

   Try
      bVal = False         ' Flag that all is well

      ' Create an IPEndPoint and send the packet
      Dim RemoteEndpoint As Net.IPEndPoint = BuildIPEndpoint(SendArgs.IPAddr, SendArgs.Port)
      If (RemoteEndpoint IsNot Nothing) And (RespObj IsNot Nothing) Then
         If SendPacket(Packet, RemoteEndpoint) Then

            ' Now wait for the answer
            Signals(0) = m_StopSignal                          ' 0: UDPManager object is shutting down
            Signals(1) = If(SendArgs.AbortSignal, m_StopSignal) ' 1: Caller can abort waiting for a response
            Signals(2) = RespObj.DataSignal                    ' 2: UDPResponse object has received its response data

            ' Wait for the response, a caller abort, or shutdown until the timeout
            If m_Active Then
               iWaitTime = If(SendArgs.TimeoutMS > 0, SendArgs.TimeoutMS, DEF_REQUEST_TIMEOUT)
               If Threading.WaitHandle.WaitAny(Signals, iWaitTime) = 2 Then
                  If RespObj.ValidResponse Then
                     bVal = True
                  End If
               End If
            End If
         End If
      End If

      Return bVal

   Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return bVal
   End Try

End Function

' =============================================================================
'  Summary:  Return a substring prior to the first NULL character in the argument
'               If the argument is null, the string has zero length, or the
'               first character is a null character, return a zero-length string.
' =============================================================================

Private Function TrimToNull(SourceStr As String) As String

   Dim pos As Integer, NewStr As String = ""

   ' Trim past the first NULL character, if it exists
   If Not String.IsNullOrEmpty(SourceStr) Then
      pos = InStr(SourceStr, ControlChars.NullChar)
      If pos = 0 Then
         NewStr = SourceStr
      ElseIf pos > 1 Then
         NewStr = Mid(SourceStr, 1, pos - 1)
      End If
   End If

   Return NewStr

End Function

' ==============================================================================
'  Summary:  Return a byte array copy of the valid portion of the input buffer
' ==============================================================================

Private Shared Function ExtractPacket(ByRef buffer() As Byte, NumBytes As Integer) As Byte()

   Dim Size As Integer, Packet() As Byte = Nothing

   Try
      If (buffer IsNot Nothing) AndAlso (NumBytes > 0 And buffer.Length > 0) Then
         ' Copy only the valid bytes (that which was read from the wire)
         Size = Math.Min(NumBytes, buffer.Length)
         ReDim Packet(0 To (Size - 1))
         Array.Copy(buffer, 0, Packet, 0, Size)
      End If

      Return Packet

   Catch ex As Exception
      Return Nothing
   End Try

End Function

' ==============================================================================
'  Summary:  Contains data used to identify the recipient of a response of a 
'               given type
' ==============================================================================

Private Class HeaderInfo
   Implements ICloneable

   Property PacketID As String
   Property VersNum As String
   Property CallID As String
   Property HopCounter As String
   Property Channel As String

   Public Sub New()
      MyBase.New()
      Me.PacketID = ""
      Me.VersNum = ""
      Me.CallID = ""
      Me.HopCounter = ""
      Me.Channel = ""
   End Sub

   Private Function IClonable_Clone() As Object Implements System.ICloneable.Clone
      Return Clone()
   End Function

   Public Overloads Function Clone() As HeaderInfo

      Return DirectCast(Me.MemberwiseClone, HeaderInfo)

   End Function

End Class

' ==============================================================================
'  Class:  UDPRequest
'     Contains one queued request for processing
' ==============================================================================

Private Class UDPRequest
   Property HeadInfo As HeaderInfo = Nothing
   Property PacketData As Byte() = Nothing
   Property SourceIP As Net.IPEndPoint = Nothing
   Property TimeStamp As DateTime = DateTime.MinValue
End Class

' ==============================================================================
'  Summary:  Contains the data elements of a response to be retrieved with an id
'              string for the original requester
' ==============================================================================

Private Class UDPResponse
   Property CallID As String = ""                                                ' ID for the original request 
   Property RequiredType As String = ""                                          ' Required packet type for this response
   Property ValidResponse As Boolean = False                                     ' Flag indicating whether the response is valid or failed
   Property PacketData As Byte() = Nothing                                       ' Data response 
   Property SourceIP As Net.IPEndPoint = Nothing                                 ' Source endpoint for this packet
   Property TimeStamp As DateTime = DateTime.MinValue                            ' Timestamp for received packet
   Property DataSignal As ManualResetEvent = Nothing                             ' Signal for response data arrival

   Public Sub New()
      MyBase.New()
      Try
         _CallID = ""
         _RequiredType = ""
         _DataSignal = New ManualResetEvent(False)
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   Public Sub New(ID As String, TypeStr As String)
      MyBase.New()
      Try
         _CallID = ID
         _RequiredType = TypeStr
         _DataSignal = New ManualResetEvent(False)
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

End Class

' ==============================================================================
'  Summary:  Contains a thread-safe queue of received requests
'            
' ==============================================================================

Private Class RequestStore
   Private m_Lock As Object = Nothing

   Private m_StopFlag As Boolean = False
   Private m_DataSignal As ManualResetEvent = Nothing
   Private m_StopSignal As ManualResetEvent = Nothing
   Private m_Store As Generic.Queue(Of UDPRequest) = Nothing

   Public Sub New()
      MyBase.New()

      Try
         m_Lock = New Object()
         m_StopFlag = False
         m_DataSignal = New ManualResetEvent(False)
         m_StopSignal = New ManualResetEvent(False)
         m_Store = New Generic.Queue(Of UDPRequest)
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

   End Sub

   Public Function Clear() As Boolean

      Try
         SyncLock m_Lock
            m_Store.Clear()
            m_DataSignal.Reset()
         End SyncLock
         Return True
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try

   End Function

   Public Sub CloseSignals()
      Try
         m_DataSignal.Close()
         m_StopSignal.Close()
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try
   End Sub

   Public Function InitializeWait() As Boolean
   ' =============================================================================
   '  Summary:  Clear the store and prepare to receive requests or stop
   '                (CALLED BY API METHOD)
   ' =============================================================================

      Try
         Me.Clear()
         m_StopFlag = False
         m_StopSignal.Reset()
         Return True
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try

   End Function

   Public Function StopWait() As Boolean
   ' =============================================================================
   '  Summary:  Halt blocking wait on the store and return nothing
   '                (CALLED BY API METHOD)
   ' =============================================================================

      Try
         m_StopFlag = True
         m_StopSignal.Set()
         Return True
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try

   End Function

   Public Function StoreRequest(ByRef buffer() As Byte, NumBytes As Integer,
                                HeadInfo As HeaderInfo, RemoteIPEndPoint As Net.IPEndPoint) As Boolean

      Dim bVal As Boolean, ByteData() As Byte

      Try
         bVal = False      ' success flag
         SyncLock m_Lock
            If Not m_StopFlag Then
               ByteData = ExtractPacket(buffer, NumBytes)
               If ByteData IsNot Nothing Then
                  Dim NewRequest As New UDPRequest
                  NewRequest.PacketData = ByteData
                  NewRequest.HeadInfo = HeadInfo.Clone()
                  NewRequest.SourceIP = RemoteIPEndPoint
                  NewRequest.TimeStamp = DateTime.Now
                  m_Store.Enqueue(NewRequest)               ' append to the queue
                  m_DataSignal.Set()                        ' announce the arrival of a request
                  bVal = True                               ' success
               End If
            End If
         End SyncLock

         Return bVal

      Catch ex As Threading.ThreadAbortException
         Return bVal
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return bVal
      End Try

   End Function

   Public Function WaitForRequest() As UDPRequest

      Dim Signals() As Threading.WaitHandle = New Threading.WaitHandle(1) {}, oNewRequest As UDPRequest

      Try
         oNewRequest = Nothing   ' assume failure

         ' Set up signals, placing the stop signal index first to give it priority
         Signals(0) = m_StopSignal
         Signals(1) = m_DataSignal

         ' Wait for a signal to stop or a new request, check the stop flag and the signal returned
         '   and skip everything if the stop signal has been received
         If Not m_StopFlag Then
            If Threading.WaitHandle.WaitAny(Signals) = 1 Then

               ' Non-stop signal received, determine whether it was raised in error or spuriously
               SyncLock m_Lock
                  If m_Store.Count > 0 Then oNewRequest = m_Store.Dequeue()            ' Pull out the next request, if any
                  If m_Store.Count = 0 Then m_DataSignal.Reset()                       ' All requests have been removed, reset signal
               End SyncLock

            End If
         End If

         ' Return the dequeued request object, if any
         Return oNewRequest

      Catch ex As Threading.ThreadAbortException
         Return Nothing
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return Nothing
      End Try

   End Function

End Class

' ==============================================================================
'  Summary:  Contains a thread-safe store for responses waiting by call ID
'            
' ==============================================================================

Private Class ResponseStore
   Private m_Lock As Object = Nothing
   Private m_Store As Generic.Dictionary(Of String, UDPResponse) = Nothing   'key is CallID

   Public Sub New()
      MyBase.New()

      Try
         m_Lock = New Object()
         m_Store = New Generic.Dictionary(Of String, UDPResponse)
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

   End Sub

   Public Function Clear() As Boolean

      Try
         SyncLock m_Lock
            For Each Item As UDPResponse In m_Store.Values
               If Item.DataSignal IsNot Nothing Then Item.DataSignal.Close()
            Next
            m_Store.Clear()
         End SyncLock
         Return True
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try

   End Function

   Public Function CreateItem(RespType As String) As UDPResponse

      Dim strID As String, bDone As Boolean, iCount As Integer, NewItem As UDPResponse = Nothing

      Try
         bDone = False        ' flag that all is well
         iCount = 0

         ' Insert only if a response type is given
         If (RespType IsNot Nothing) AndAlso (RespType.Length > 0) Then
            SyncLock m_Lock
               Dim NewCallID As New Random(CInt(DateTime.Now.Ticks And &H7FFFFFFF))

               ' Get a unique 32-bit integer string
               While Not bDone And (iCount < MAX_CALL_ATTEMPTS)
                  strID = CStr(NewCallID.Next(1, 2147483647))
                  If Not m_Store.ContainsKey(strID) Then
                     NewItem = New UDPResponse(strID, RespType)
                     m_Store.Add(strID, NewItem)
                     bDone = True
                  Else
                     iCount += 1
                  End If
               End While

            End SyncLock
         End If

         If bDone Then Return NewItem
         Return Nothing

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return Nothing
      End Try

   End Function

   Public Function DeleteItem(CallID As String) As Boolean

      Dim bVal As Boolean

      Try
         bVal = True                   ' flag that all is well (optimistic)
         If (CallID IsNot Nothing) AndAlso (CallID.Length > 0) Then
            SyncLock m_Lock
               If m_Store.ContainsKey(CallID) Then
                  If m_Store(CallID).DataSignal IsNot Nothing Then m_Store(CallID).DataSignal.Close()
                  If Not m_Store.Remove(CallID) Then
                     bVal = False               ' flag failure
                  End If
               End If
            End SyncLock
         End If
         Return bVal

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try

   End Function

   Public Function GetItem(CallID As String) As UDPResponse

      Dim RespObj As UDPResponse

      Try
         RespObj = Nothing
         If (CallID IsNot Nothing) AndAlso (CallID.Length > 0) Then
            SyncLock m_Lock
               If m_Store.ContainsKey(CallID) Then
                  RespObj = m_Store(CallID)
               End If
            End SyncLock
         End If

         Return RespObj

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return Nothing
      End Try

   End Function

   Public Function StoreResponse(ByRef buffer() As Byte, NumBytes As Integer,
                                 HeadInfo As HeaderInfo, RemoteIPEndPoint As Net.IPEndPoint) As Boolean

      Dim bVal As Boolean, CallID As String, ByteData() As Byte

      Try
         bVal = False      ' success flag
         SyncLock m_Lock
            CallID = HeadInfo.CallID
            ' Only write these values if valid response has not yet been set
            If (m_Store.ContainsKey(CallID)) AndAlso
                     (m_Store(CallID).CallID = CallID) AndAlso
                     (m_Store(CallID).RequiredType = HeadInfo.PacketID) AndAlso
                     (Not m_Store(CallID).ValidResponse) Then

               ' Store the packet data here if it extracts successfully otherwise 
               '    leave the response unset and the receiver will time out waiting
               ByteData = ExtractPacket(buffer, NumBytes)
               If ByteData IsNot Nothing Then
                  m_Store(CallID).PacketData = ByteData
                  m_Store(CallID).SourceIP = RemoteIPEndPoint
                  m_Store(CallID).TimeStamp = DateTime.Now
                  m_Store(CallID).ValidResponse = True
                  m_Store(CallID).DataSignal.Set()
                  bVal = True
               End If
            End If
         End SyncLock
         Return bVal

      Catch ex As Threading.ThreadAbortException
         Return bVal
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return bVal
      End Try

   End Function

End Class

End Class
