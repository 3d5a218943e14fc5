' Stand-in for MQTTnet 3, written for this project from the calls in MQTTManager.vb: only the
' members it uses. An MQTT 3.1.1 client over TCP (TLS when asked): CONNECT with clean session,
' client ID, credentials, keep-alive and will; CONNACK; PUBLISH at QoS 0, 1 and 2 with
' PUBACK / PUBREC / PUBREL / PUBCOMP; PINGREQ when the link is idle; DISCONNECT.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MQTTnet.Adapter
Imports MQTTnet.Client.Connecting
Imports MQTTnet.Client.Options
Imports MQTTnet.Client.Publishing
Imports MQTTnet.Implementations

Namespace MQTTnet.Implementations
    ''' <summary>The TCP connection to the broker, wrapped in TLS when asked.</summary>
    Public Class MqttTcpChannel
        Implements IDisposable

        Private ReadOnly m_Tcp As New TcpClient
        Private m_Stream As Stream

        Public ReadOnly Property Stream As Stream
            Get
                Return m_Stream
            End Get
        End Property

        Public Async Function ConnectAsync(Server As String, Port As Integer, UseTls As Boolean, Token As CancellationToken) As Task
            Using Token.Register(Sub() m_Tcp.Close())
                Await m_Tcp.ConnectAsync(Server, Port)
                m_Stream = m_Tcp.GetStream
                If UseTls Then
                    Dim Ssl As New SslStream(m_Stream, False)
                    Await Ssl.AuthenticateAsClientAsync(Server)
                    m_Stream = Ssl
                End If
            End Using
            Token.ThrowIfCancellationRequested()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Tcp.Close()
        End Sub
    End Class
End Namespace

Namespace MQTTnet.Adapter
    ''' <summary>Frames MQTT control packets: fixed header byte, remaining length, body.</summary>
    Public Class MqttChannelAdapter
        Private ReadOnly m_Stream As Stream
        Private ReadOnly m_WriteLock As New SemaphoreSlim(1, 1)

        Public Sub New(Stream As Stream)
            m_Stream = Stream
        End Sub

        Public Async Function SendPacketAsync(Header As Byte, Body As Byte()) As Task
            Dim Packet As New MemoryStream
            Packet.WriteByte(Header)
            Dim Remaining As Integer = Body.Length
            Do
                Dim Digit As Integer = Remaining Mod 128
                Remaining \= 128
                Packet.WriteByte(CByte(If(Remaining > 0, Digit Or 128, Digit)))
            Loop While Remaining > 0
            Packet.Write(Body, 0, Body.Length)
            Await m_WriteLock.WaitAsync()
            Try
                Await m_Stream.WriteAsync(Packet.GetBuffer, 0, CInt(Packet.Length))
                Await m_Stream.FlushAsync()
            Finally
                m_WriteLock.Release()
            End Try
        End Function

        ''' <summary>The next packet's fixed header byte and body, or Nothing when the stream ends.</summary>
        Public Async Function ReceivePacketAsync() As Task(Of Tuple(Of Byte, Byte()))
            Dim Header As Byte() = Await ReadAsync(1)
            If Header Is Nothing Then Return Nothing
            Dim Length As Integer = 0
            Dim Multiplier As Integer = 1
            Dim Digit As Byte()
            Do
                Digit = Await ReadAsync(1)
                If Digit Is Nothing Then Return Nothing
                Length += (Digit(0) And 127) * Multiplier
                Multiplier *= 128
            Loop While (Digit(0) And 128) <> 0
            Dim Body As Byte() = Await ReadAsync(Length)
            If Body Is Nothing Then Return Nothing
            Return Tuple.Create(Header(0), Body)
        End Function

        Private Async Function ReadAsync(Count As Integer) As Task(Of Byte())
            Dim Buffer(Count - 1) As Byte
            Dim Offset As Integer = 0
            While Offset < Count
                Dim Read As Integer = Await m_Stream.ReadAsync(Buffer, Offset, Count - Offset)
                If Read = 0 Then Return Nothing
                Offset += Read
            End While
            Return Buffer
        End Function

        ''' <summary>Writes a length-prefixed field (a string is written as UTF-8).</summary>
        Friend Shared Sub WriteField(Body As Stream, Value As Byte())
            Body.WriteByte(CByte(Value.Length >> 8))
            Body.WriteByte(CByte(Value.Length And 255))
            Body.Write(Value, 0, Value.Length)
        End Sub
        Friend Shared Sub WriteField(Body As Stream, Value As String)
            WriteField(Body, Encoding.UTF8.GetBytes(Value))
        End Sub
    End Class
End Namespace

Namespace MQTTnet.Client
    Public Interface IMqttClient
        Inherits IDisposable
        ReadOnly Property IsConnected As Boolean
        Function ConnectAsync(Options As MqttClientOptions, Token As CancellationToken) As Task(Of MqttClientConnectResult)
        Function PublishAsync(Message As MqttApplicationMessage, Token As CancellationToken) As Task(Of MqttClientPublishResult)
        Function DisconnectAsync() As Task
    End Interface

    Public Class MqttClient
        Implements IMqttClient

        Private Const KEEP_ALIVE_SECS As Integer = 15
        ''' <summary>How long a CONNACK or a publish acknowledgement is awaited.</summary>
        Private Const REPLY_TIMEOUT_MS As Integer = 10000
        ' Packet types (the fixed header's high nibble) this client receives
        Private Const CONNACK As Integer = 2, PUBACK As Integer = 4, PUBREC As Integer = 5, PUBCOMP As Integer = 7

        Private m_Channel As MqttTcpChannel
        Private m_Adapter As MqttChannelAdapter
        Private m_Connected As Boolean
        Private m_LastSend As DateTime
        Private m_PacketId As Integer
        Private ReadOnly m_Stop As New CancellationTokenSource
        ' Acknowledgements awaited, by packet type << 16 Or packet ID
        Private ReadOnly m_Waiting As New Dictionary(Of Integer, TaskCompletionSource(Of Boolean))

        Public ReadOnly Property IsConnected As Boolean Implements IMqttClient.IsConnected
            Get
                Return m_Connected
            End Get
        End Property

        Public Async Function ConnectAsync(Options As MqttClientOptions, Token As CancellationToken) As Task(Of MqttClientConnectResult) Implements IMqttClient.ConnectAsync
            Dim Result As New MqttClientConnectResult
            Try
                m_Channel = New MqttTcpChannel
                Await m_Channel.ConnectAsync(Options.Server, Options.Port, Options.UseTls, Token)
                m_Adapter = New MqttChannelAdapter(m_Channel.Stream)

                Dim Flags As Integer = If(Options.CleanSession, &H2, 0)
                Dim Will As MqttApplicationMessage = Options.WillMessage
                If Will IsNot Nothing Then Flags = Flags Or &H4 Or (CInt(Will.QualityOfServiceLevel) << 3)
                If Options.UserName IsNot Nothing Then Flags = Flags Or &H80
                If Options.Password IsNot Nothing Then Flags = Flags Or &H40

                Dim Body As New MemoryStream
                MqttChannelAdapter.WriteField(Body, "MQTT")
                Body.WriteByte(4)                       ' protocol level 3.1.1
                Body.WriteByte(CByte(Flags))
                Body.WriteByte(0)
                Body.WriteByte(KEEP_ALIVE_SECS)
                MqttChannelAdapter.WriteField(Body, Options.ClientId)
                If Will IsNot Nothing Then
                    MqttChannelAdapter.WriteField(Body, Will.Topic)
                    MqttChannelAdapter.WriteField(Body, Will.Payload)
                End If
                If Options.UserName IsNot Nothing Then MqttChannelAdapter.WriteField(Body, Options.UserName)
                If Options.Password IsNot Nothing Then MqttChannelAdapter.WriteField(Body, Options.Password)
                Await SendAsync(&H10, Body.ToArray)

                Dim Reply As Task(Of Tuple(Of Byte, Byte())) = m_Adapter.ReceivePacketAsync()
                Await WithTimeout(Reply, Token)
                Dim Packet As Tuple(Of Byte, Byte()) = Reply.Result
                If Packet Is Nothing OrElse Packet.Item1 >> 4 <> CONNACK OrElse Packet.Item2.Length < 2 Then
                    Throw New IOException("The broker did not answer the connect with a CONNACK")
                End If
                Result.ResultCode = CType(Packet.Item2(1), MqttClientConnectResultCode)
            Catch
                Dispose()
                Throw
            End Try

            ' A refused CONNACK comes back as a result after Dispose. MQTTnet 3 instead throws
            ' MqttConnectingFailedException holding that result.
            If Result.ResultCode = MqttClientConnectResultCode.Success Then
                m_Connected = True
                Dim Receiving As Task = ReceiveLoop()
                Dim Pinging As Task = KeepAliveLoop()
            Else
                Dispose()
            End If
            Return Result
        End Function

        Public Async Function PublishAsync(Message As MqttApplicationMessage, Token As CancellationToken) As Task(Of MqttClientPublishResult) Implements IMqttClient.PublishAsync
            If Not m_Connected Then Throw New InvalidOperationException("The MQTT client is not connected")
            Dim QoS As Integer = Message.QualityOfServiceLevel
            Dim Id As Integer = Interlocked.Increment(m_PacketId) Mod 65535 + 1
            Dim IdBytes As Byte() = {CByte(Id >> 8), CByte(Id And 255)}

            Dim Body As New MemoryStream
            MqttChannelAdapter.WriteField(Body, Message.Topic)
            If QoS > 0 Then Body.Write(IdBytes, 0, 2)
            Body.Write(Message.Payload, 0, Message.Payload.Length)

            Dim Ack As Task = If(QoS = 1, Expect(PUBACK, Id), If(QoS = 2, Expect(PUBREC, Id), Nothing))
            Dim Complete As Task = If(QoS = 2, Expect(PUBCOMP, Id), Nothing)
            Await SendAsync(CByte(&H30 Or (QoS << 1)), Body.ToArray)
            If Ack IsNot Nothing Then Await WithTimeout(Ack, Token)
            If Complete IsNot Nothing Then
                Await SendAsync(&H62, IdBytes)          ' PUBREL
                Await WithTimeout(Complete, Token)
            End If
            Return New MqttClientPublishResult With {.ReasonCode = MqttClientPublishReasonCode.Success}
        End Function

        Public Async Function DisconnectAsync() As Task Implements IMqttClient.DisconnectAsync
            Try
                If m_Connected Then Await SendAsync(&HE0, New Byte() {})
            Finally
                Dispose()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Connected = False
            m_Stop.Cancel()
            Dim Channel As MqttTcpChannel = Interlocked.Exchange(m_Channel, Nothing)
            If Channel IsNot Nothing Then Channel.Dispose()
            SyncLock m_Waiting
                For Each Waiter In m_Waiting.Values
                    Waiter.TrySetException(New IOException("The connection to the MQTT broker was closed"))
                Next
                m_Waiting.Clear()
            End SyncLock
        End Sub

        Private Function SendAsync(Header As Byte, Body As Byte()) As Task
            m_LastSend = DateTime.UtcNow
            Return m_Adapter.SendPacketAsync(Header, Body)
        End Function

        Private Function Expect(PacketType As Integer, Id As Integer) As Task
            Dim Waiter As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            SyncLock m_Waiting
                m_Waiting(PacketType << 16 Or Id) = Waiter
            End SyncLock
            Return Waiter.Task
        End Function

        Private Shared Async Function WithTimeout(Work As Task, Token As CancellationToken) As Task
            If Await Task.WhenAny(Work, Task.Delay(REPLY_TIMEOUT_MS, Token)) IsNot Work Then
                Token.ThrowIfCancellationRequested()
                Throw New TimeoutException("The MQTT broker did not answer in time")
            End If
            Await Work
        End Function

        ''' <summary>Hands the broker's acknowledgements to the publishes that wait on them.</summary>
        Private Async Function ReceiveLoop() As Task
            Try
                Do
                    Dim Packet As Tuple(Of Byte, Byte()) = Await m_Adapter.ReceivePacketAsync()
                    If Packet Is Nothing Then Exit Do
                    Dim Kind As Integer = Packet.Item1 >> 4
                    If (Kind = PUBACK Or Kind = PUBREC Or Kind = PUBCOMP) AndAlso Packet.Item2.Length >= 2 Then
                        Dim Key As Integer = Kind << 16 Or (CInt(Packet.Item2(0)) << 8 Or Packet.Item2(1))
                        Dim Waiter As TaskCompletionSource(Of Boolean) = Nothing
                        SyncLock m_Waiting
                            If m_Waiting.TryGetValue(Key, Waiter) Then m_Waiting.Remove(Key)
                        End SyncLock
                        If Waiter IsNot Nothing Then Waiter.TrySetResult(True)
                    End If
                Loop
            Catch ex As Exception
            End Try
            Dispose()
        End Function

        ''' <summary>Sends PINGREQ whenever nothing else was sent for the keep-alive period.</summary>
        Private Async Function KeepAliveLoop() As Task
            Try
                Do
                    Dim Due As TimeSpan = TimeSpan.FromSeconds(KEEP_ALIVE_SECS) - (DateTime.UtcNow - m_LastSend)
                    If Due <= TimeSpan.Zero Then
                        Await SendAsync(&HC0, New Byte() {})
                    Else
                        Await Task.Delay(Due, m_Stop.Token)
                    End If
                Loop
            Catch ex As Exception
                If Not m_Stop.IsCancellationRequested Then Dispose()
            End Try
        End Function
    End Class
End Namespace

Namespace MQTTnet.Client.Options
    Public Class MqttClientOptions
        ''' <summary>
        ''' Stays empty unless WithClientId is called, whereas MQTTnet's options default the client
        ''' ID to a new GUID string.
        ''' </summary>
        Friend Property ClientId As String = ""
        Friend Property Server As String
        Friend Property Port As Integer
        Friend Property UserName As String
        Friend Property Password As String
        ''' <summary>
        ''' False unless WithCleanSession is called, whereas MQTTnet's options default CleanSession
        ''' to true.
        ''' </summary>
        Friend Property CleanSession As Boolean
        Friend Property WillMessage As MqttApplicationMessage
        Friend Property UseTls As Boolean
    End Class

    Public Class MqttClientOptionsBuilder
        Private ReadOnly m_Options As New MqttClientOptions

        Public Function WithClientId(ClientId As String) As MqttClientOptionsBuilder
            m_Options.ClientId = ClientId
            Return Me
        End Function
        Public Function WithTcpServer(Server As String, Port As Integer) As MqttClientOptionsBuilder
            m_Options.Server = Server
            m_Options.Port = Port
            Return Me
        End Function
        Public Function WithCredentials(UserName As String, Password As String) As MqttClientOptionsBuilder
            m_Options.UserName = UserName
            m_Options.Password = Password
            Return Me
        End Function
        Public Function WithCleanSession() As MqttClientOptionsBuilder
            m_Options.CleanSession = True
            Return Me
        End Function
        Public Function WithWillMessage(Message As MqttApplicationMessage) As MqttClientOptionsBuilder
            m_Options.WillMessage = Message
            Return Me
        End Function
        Public Function WithTls() As MqttClientOptionsBuilder
            m_Options.UseTls = True
            Return Me
        End Function
        Public Function Build() As MqttClientOptions
            Return m_Options
        End Function
    End Class
End Namespace

Namespace MQTTnet.Client.Connecting
    ''' <summary>The MQTT 3.1.1 CONNACK return codes.</summary>
    Public Enum MqttClientConnectResultCode
        Success = 0
        UnsupportedProtocolVersion = 1
        ClientIdentifierNotValid = 2
        ServerUnavailable = 3
        BadUserNameOrPassword = 4
        NotAuthorized = 5
    End Enum

    Public Class MqttClientConnectResult
        Public Property ResultCode As MqttClientConnectResultCode
        Public Property ReasonString As String
    End Class

    Public Class MqttClientConnectedEventArgs
        Inherits EventArgs
        Public Property ConnectResult As MqttClientConnectResult
    End Class

    Public Class MqttClientConnectedHandlerDelegate
        Private ReadOnly m_Handler As Action(Of MqttClientConnectedEventArgs)

        Public Sub New(Handler As Action(Of MqttClientConnectedEventArgs))
            m_Handler = Handler
        End Sub
        ''' <summary>
        ''' Nothing in this stub's client calls this. MQTTnet's client invokes its ConnectedHandler
        ''' after each successful connect.
        ''' </summary>
        Friend Sub HandleConnected(e As MqttClientConnectedEventArgs)
            m_Handler(e)
        End Sub
    End Class
End Namespace

Namespace MQTTnet.Client.Publishing
    ''' <summary>MQTT 3.1.1 has no publish reason codes: a publish that was not acknowledged throws.</summary>
    Public Enum MqttClientPublishReasonCode
        Success = 0
    End Enum

    Public Class MqttClientPublishResult
        Public Property ReasonCode As MqttClientPublishReasonCode
        Public Property ReasonString As String
    End Class
End Namespace
