' Runs tests against a fire panel through a FirePanelClient on a background task, one at a time.
' StartNewTest resets the flags, stamps LastSend, sets the client's local IP, prepares CancelToken
' and then starts Client.PerformTest as ActiveTask. CloseConnection cancels that token, then
' either closes or disposes the client, and Dispose goes through the disposing branch.
Imports StatusMonitor.DataItems
Imports StatusMonitor.Support

Friend Class FirePanelTest
    Implements IDisposable

    Public Property TestNow As Boolean
    Public Property TestIsValid As Boolean
    Public Property LastSend As Date
    Public Property Client As FirePanelClient
    Public Property CancelToken As Threading.CancellationTokenSource
    Public Property ActiveTask As Threading.Tasks.Task(Of BaseTestResult)

    Private ReadOnly m_ItemID As String = ""
    Private m_Disposed As Boolean

    Sub New(IDVal As String, AddrVal As String, PortVal As Integer)
        ' With no local address given, the IPAddress.Any text is passed to the client.
        MyClass.New(IDVal, AddrVal, PortVal, Net.IPAddress.Any.ToString)
    End Sub
    Sub New(IDVal As String, AddrVal As String, PortVal As Integer, LocalAddr As String)
        m_ItemID = IDVal
        InitRuntime()
        CancelToken = New Threading.CancellationTokenSource
        Client = New FirePanelClient(AddrVal, PortVal, LocalAddr)
    End Sub

    ReadOnly Property ItemID As String
        Get
            Return m_ItemID
        End Get
    End Property

    Protected Overridable Sub Dispose(disposing As Boolean)
        Try
            If Not m_Disposed Then
                ' The flag is set before cleanup, so a repeated Dispose does nothing even if
                ' cleanup throws.
                m_Disposed = True
                If disposing Then
                    CloseConnection(True)
                End If
            End If
        Catch ex As Exception
            'just eat it
        End Try
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            'just eat it
        End Try
    End Sub

    Sub CloseConnection()
        CloseConnection(False)
    End Sub
    ''' <summary>
    ''' ForDispose True disposes the client; False only closes its connection, keeping the same
    ''' Client object.
    ''' </summary>
    Sub CloseConnection(ForDispose As Boolean)
        Try
            If CancelToken IsNot Nothing Then CancelToken.Cancel()
            If Client IsNot Nothing Then
                If ForDispose Then
                    Client.Dispose()
                Else
                    Client.CloseConnection()
                End If
            End If
        Catch ex As Exception
            'just eat it
        End Try
    End Sub

    Sub InitRuntime()
        TestNow = False
        TestIsValid = False
    End Sub

    ''' <summary>
    ''' A test starts only while ActiveTask is Nothing, so a caller must clear ActiveTask before the
    ''' next test. When no task starts, or anything throws, the function falls through and returns
    ''' False.
    ''' </summary>
    Function StartNewTest(LocalIP As String, Timeout As Integer) As Boolean
        Try
            If (Not m_Disposed) And (ActiveTask Is Nothing) Then
                InitRuntime()
                LastSend = Date.UtcNow
                Client.LocalIP = LocalIP
                ThreadSupport.InitCancelToken(CancelToken)
                If Not m_Disposed Then
                    ' The lambda reads Client and CancelToken when the task runs, so it uses
                    ' whatever those properties hold at that moment.
                    ActiveTask = Threading.Tasks.Task.Run(Function() Client.PerformTest(m_ItemID, Timeout, CancelToken.Token))
                    TestIsValid = True
                    Return True
                End If
            End If
        Catch ex As Exception
            'just eat it
        End Try
    End Function

End Class
