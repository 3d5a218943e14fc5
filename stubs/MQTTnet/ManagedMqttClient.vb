' Stand-in for MQTTnet 3's ManagedClient extension, written for this project from the calls in
' MQTTManager.vb: only the members it uses. Publishes are queued; once started, a background loop
' connects, reconnects after the set delay when the link is lost, raises the connected handler
' on each connect and sends the queued messages in order (a message leaves the queue once the
' broker acknowledged it).
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports MQTTnet.Client
Imports MQTTnet.Client.Connecting
Imports MQTTnet.Client.Options
Imports MQTTnet.Client.Publishing
Imports MQTTnet.Server

Namespace MQTTnet.Server
    ''' <summary>What a full pending queue does with a new message (the one strategy MQTTManager uses).</summary>
    Public Enum MqttPendingMessagesOverflowStrategy
        ''' <summary>
        ''' Unlike MQTTnet's enum, which also has DropNewMessage, this stub has only this member.
        ''' </summary>
        DropOldestQueuedMessage
    End Enum
End Namespace

Namespace MQTTnet.Extensions.ManagedClient
    Public Module MqttFactoryExtensions
        <Extension>
        Public Function CreateManagedMqttClient(Factory As MqttFactory) As ManagedMqttClient
            Return New ManagedMqttClient(Factory)
        End Function
    End Module

    Public Class ManagedMqttClientOptions
        Friend Property AutoReconnectDelay As TimeSpan = TimeSpan.FromSeconds(5)
        Friend Property MaxPendingMessages As Integer = Integer.MaxValue
        Friend Property PendingMessagesOverflowStrategy As MqttPendingMessagesOverflowStrategy
        Friend Property ClientOptions As MqttClientOptions
    End Class

    Public Class ManagedMqttClientOptionsBuilder
        Private ReadOnly m_Options As New ManagedMqttClientOptions

        Public Function WithAutoReconnectDelay(Delay As TimeSpan) As ManagedMqttClientOptionsBuilder
            m_Options.AutoReconnectDelay = Delay
            Return Me
        End Function
        Public Function WithMaxPendingMessages(Value As Integer) As ManagedMqttClientOptionsBuilder
            m_Options.MaxPendingMessages = Value
            Return Me
        End Function
        Public Function WithPendingMessagesOverflowStrategy(Value As MqttPendingMessagesOverflowStrategy) As ManagedMqttClientOptionsBuilder
            m_Options.PendingMessagesOverflowStrategy = Value
            Return Me
        End Function
        Public Function WithClientOptions(Options As MqttClientOptions) As ManagedMqttClientOptionsBuilder
            m_Options.ClientOptions = Options
            Return Me
        End Function
        Public Function Build() As ManagedMqttClientOptions
            Return m_Options
        End Function
    End Class

    Public Class ManagedMqttClient
        Implements IDisposable

        Private ReadOnly m_Factory As MqttFactory
        Private ReadOnly m_Pending As New Queue(Of MqttApplicationMessage)
        Private ReadOnly m_PendingSignal As New SemaphoreSlim(0)
        Private m_Options As ManagedMqttClientOptions
        Private m_Client As IMqttClient
        Private m_Stop As CancellationTokenSource
        Private m_Worker As Task

        Public Property ConnectedHandler As MqttClientConnectedHandlerDelegate

        Friend Sub New(Factory As MqttFactory)
            m_Factory = Factory
        End Sub

        Public ReadOnly Property IsStarted As Boolean
            Get
                Return m_Worker IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Dim Client As IMqttClient = m_Client
                Return Client IsNot Nothing AndAlso Client.IsConnected
            End Get
        End Property

        Public Function StartAsync(Options As ManagedMqttClientOptions) As Task
            ' MQTTnet rejects null options, or options without client options, right here; this
            ' stub takes them unchecked, so missing ClientOptions only show up later, as failed
            ' connects in the loop.
            If m_Worker IsNot Nothing Then Throw New InvalidOperationException("The managed MQTT client is already started")
            m_Options = Options
            m_Stop = New CancellationTokenSource
            Dim Token As CancellationToken = m_Stop.Token
            m_Worker = Task.Run(Function() RunAsync(Token))
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Queues the message; the result tells it was accepted, not yet delivered. A full queue drops
        ''' its oldest message (DropOldestQueuedMessage).
        ''' </summary>
        Public Function PublishAsync(Message As MqttApplicationMessage) As Task(Of MqttClientPublishResult)
            SyncLock m_Pending
                ' Unlike MQTTnet, which throws InvalidOperationException when publishing before
                ' StartAsync, m_Options is still Nothing here, so this line fails with a null
                ' reference. A full queue always loses its oldest entry, whatever strategy is set.
                ' MQTTnet also raises its skipped-message handler for a dropped message, and this
                ' stub raises nothing.
                If m_Pending.Count >= m_Options.MaxPendingMessages Then m_Pending.Dequeue()
                m_Pending.Enqueue(Message)
            End SyncLock
            m_PendingSignal.Release()
            Return Task.FromResult(New MqttClientPublishResult With {.ReasonCode = MqttClientPublishReasonCode.Success})
        End Function

        Public Async Function StopAsync() As Task
            Dim Worker As Task = m_Worker
            If Worker Is Nothing Then Return
            m_Stop.Cancel()
            Await Worker
            m_Worker = Nothing
            Dim Client As IMqttClient = Interlocked.Exchange(m_Client, Nothing)
            If Client IsNot Nothing Then
                Try
                    If Client.IsConnected Then Await Client.DisconnectAsync()
                Finally
                    Client.Dispose()
                End Try
            End If
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Stop IsNot Nothing Then m_Stop.Cancel()
            Dim Client As IMqttClient = Interlocked.Exchange(m_Client, Nothing)
            If Client IsNot Nothing Then Client.Dispose()
        End Sub

        Private Async Function RunAsync(Token As CancellationToken) As Task
            Do Until Token.IsCancellationRequested
                Dim Failed As Boolean = False
                Try
                    If IsConnected Then
                        ' The timeout lets a lost connection be noticed while the queue is empty
                        Await m_PendingSignal.WaitAsync(1000, Token)
                        Await SendPendingAsync()
                    Else
                        Dim Old As IMqttClient = Interlocked.Exchange(m_Client, m_Factory.CreateMqttClient)
                        If Old IsNot Nothing Then Old.Dispose()
                        Dim Result As MqttClientConnectResult = Await m_Client.ConnectAsync(m_Options.ClientOptions, Token)
                        If Result.ResultCode = MqttClientConnectResultCode.Success Then
                            If ConnectedHandler IsNot Nothing Then ConnectedHandler.HandleConnected(New MqttClientConnectedEventArgs With {.ConnectResult = Result})
                        Else
                            Failed = True
                        End If
                    End If
                Catch ex As Exception
                    Failed = True
                End Try
                If Failed AndAlso Not Token.IsCancellationRequested Then
                    Try
                        Await Task.Delay(m_Options.AutoReconnectDelay, Token)
                    Catch ex As OperationCanceledException
                    End Try
                End If
            Loop
        End Function

        Private Async Function SendPendingAsync() As Task
            Do
                Dim Message As MqttApplicationMessage
                SyncLock m_Pending
                    If m_Pending.Count = 0 Then Return
                    Message = m_Pending.Peek
                End SyncLock
                Await m_Client.PublishAsync(Message, CancellationToken.None)
                SyncLock m_Pending
                    If m_Pending.Count > 0 AndAlso m_Pending.Peek Is Message Then m_Pending.Dequeue()
                End SyncLock
            Loop
        End Function
    End Class
End Namespace
