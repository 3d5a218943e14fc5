Imports System.IO
Imports System.IO.Pipes
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading

''' <summary>
''' Provides inter-process notification that the Status Monitor has been called.
''' In the event that the Status Monitor is started while already running, the new instance sends a start signal to the parent instance and then terminates.
''' </summary>
Class AppLaunchSignal
    Implements IDisposable

    'the maximum size of a message that can be received from the named pipe
    Private Const BUFFER_SIZE As Int32 = 512

    'the maximum amount of time to wait (in milliseconds) to connect to the named pipe
    Private Const CONNECT_TIMEOUT As Int32 = 500

    'the text sent to the named pipe indicating that the application has been launched
    Private Const APP_LAUNCH_STRING As String = "LaunchStatusMonitor"

    'prevents concurrent access to re-entrant methods (re-entrant)
    Private m_PipeLock As Object
    'name of the pipe used to exchange messages between processes
    Private m_PipeName As String = ""
    'indicates that the class has been disposed and will no longer function
    Private m_Disposed As Boolean = False

    'receives the launch signal (if sent by the other process)
    Private m_PipeServer As NamedPipeServerStream = Nothing

    ''' <summary>
    ''' IsRemote selects one of two pipe names, so local and remote instances listen on separate
    ''' pipes. Without a Guid attribute on the assembly, m_PipeName stays empty and both
    ''' BeginWaitForLaunch and SendLaunchSignal return False.
    ''' </summary>
    Public Sub New(ByVal IsRemote As Boolean)

        Try

            m_Disposed = False
            m_PipeLock = New Object

            'use the assembly guid to create a unique name for the pipe
            Dim AppGuid As String = GetAssemblyGUID()

            'bail if cant retrieve the guid from the assembly
            If AppGuid.Length > 0 Then
                'create a pipe name based on whether this is a remote or local app
                If IsRemote Then
                    m_PipeName = "VIPStatusMonitorRemoteLaunchPipe-" & AppGuid
                Else
                    m_PipeName = "VIPStatusMonitorLaunchPipe-" & AppGuid
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Releases the resources used by the class
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try

            ' Only the first call does any work, so Dispose can be called more than once.
            If Me.m_Disposed = False Then
                m_Disposed = True
                ' The callback checks m_Disposed, so once this is set a closed pipe server is not
                ' started again.
                If disposing Then ClosePipeServer()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This routine is called when the Dispose method is called. The Dispose method must be explicitly called by the user.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try

            'do NOT change this code. put clean-up code in method dispose()
            'indicate to the garbage collection that the finalize method doesn't need to be called
            Me.Dispose(True)
            GC.SuppressFinalize(Me)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prepares a named pipe to receive the app launch message. This should be called at application startup.
    ''' </summary>
    Public Function BeginWaitForLaunch() As Boolean

        Try

            'bail if there is no guid for this application
            If m_PipeName.Length = 0 Then Return False

            'prevent concurrent access to pipe server variable
            SyncLock m_PipeLock

                'create a pipe security object to allow access to the pipe for remote users
                Dim pipe_security As New PipeSecurity

                ' Only the current user and LocalSystem get rules on this pipe.
                pipe_security.AddAccessRule(New PipeAccessRule(WindowsIdentity.GetCurrent.User, PipeAccessRights.FullControl, AccessControlType.Allow))
                pipe_security.AddAccessRule(New PipeAccessRule(New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing), PipeAccessRights.FullControl, AccessControlType.Allow))

                'prepare to receive a message on the pipe
                m_PipeServer = New NamedPipeServerStream(pipeName:=m_PipeName, direction:=PipeDirection.InOut, maxNumberOfServerInstances:=1, transmissionMode:=PipeTransmissionMode.Byte, options:=PipeOptions.Asynchronous, inBufferSize:=BUFFER_SIZE, outBufferSize:=BUFFER_SIZE, pipeSecurity:=pipe_security)
                ' Returns at once; WaitForConnectionAsyncCallback runs on a thread-pool thread
                ' when a client connects.
                m_PipeServer.BeginWaitForConnection(AddressOf WaitForConnectionAsyncCallback, Nothing)

            End SyncLock 'm_PipeLock

            Return True

        Catch unauthex As UnauthorizedAccessException
            Return False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends a message to the named pipe indicating that the Status Monitor has been started.
    ''' </summary>
    Public Function SendLaunchSignal() As Boolean
        Try

            Dim Signaled As Boolean = True

            'bail if there is no guid for this application
            If m_PipeName.Length = 0 Then Return False

            'open a pipe client stream
            Dim pipeClient As New NamedPipeClientStream(pipeName:=m_PipeName, serverName:=".", direction:=PipeDirection.InOut)

            'if there is a pipe server running, then connect
            pipeClient.Connect(timeout:=CONNECT_TIMEOUT)

            ' BinaryWriter.Write(String) sends a length prefix before the text, which is the
            ' format BinaryReader.ReadString expects. The 19-character launch string becomes 20
            ' bytes, well under BUFFER_SIZE.
            If pipeClient.IsConnected Then 'send the launch signal to the singleton app

                'open a buffer to the pipe client stream
                Dim bw As New BinaryWriter(output:=pipeClient)
                'write the launch string to the buffer
                bw.Write(APP_LAUNCH_STRING)
                'flush the buffer
                bw.Flush()
                'wait for the pipe client stream to be depleted
                pipeClient.WaitForPipeDrain()
                'release the stream writer
                bw.Close()
                bw.Dispose()

            Else
                Signaled = False
            End If

            pipeClient.Close()
            pipeClient.Dispose()
            pipeClient = Nothing

            ' True only when a listening instance accepted the connection and the data was drained
            ' from the pipe.
            Return Signaled

        Catch unauthex As UnauthorizedAccessException
            'we get an unauthorized exception if the app is running with admin privileges and we are trying to send it a message (but thats OK)
            Return False
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' LaunchSignalEvent is raised on a thread-pool thread while m_PipeLock is held. Handlers must
    ''' marshal to the UI thread themselves, and anything they call that takes m_PipeLock from
    ''' another thread waits until they return.
    ''' </summary>
    Private Sub WaitForConnectionAsyncCallback(ar As IAsyncResult)

        'receives the launch string from the named pipe if signaled by another process

        Try

            'bail if class has been disposed
            If Me.m_Disposed = True Then Exit Sub

            'prevent concurrent access to the pipe server variable
            SyncLock m_PipeLock

                'bail if the pipe server stream no longer exists
                If m_PipeServer Is Nothing Then Exit Try

                'terminate the asynchronous connection
                m_PipeServer.EndWaitForConnection(ar)

                'open a buffer on the pipe server stream
                Dim br As New BinaryReader(input:=m_PipeServer)

                'read all the data from the buffer (expect a launch string)
                If StrComp(br.ReadString, APP_LAUNCH_STRING, CompareMethod.Binary) = 0 Then
                    'if the data matches the pre-defined
                    'app launch string then raise an event
                    RaiseEvent LaunchSignalEvent(Me, New EventArgs)
                End If

                'Release the stream reader
                br.Close()
                br.Dispose()

            End SyncLock 'm_PipeLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            'need to reset the pipe server to be ready to accept the next request
            ClosePipeServer()
            'restart the pipe server if not disposed
            If Me.m_Disposed = False Then
                ' Between closing and re-creating the server no listener exists, so a
                ' SendLaunchSignal during this 500 ms pause fails to connect and returns False.
                Thread.Sleep(CONNECT_TIMEOUT)
                SyncLock m_PipeLock
                    If Me.m_Disposed = False Then BeginWaitForLaunch()
                End SyncLock 'm_PipeLock
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Releases underlying pipe server 
    ''' </summary>
    Private Function ClosePipeServer() As Boolean
        ' The lock is shared with BeginWaitForLaunch and the callback, so the stream is not closed
        ' while it is being created or read.
        Try

            'prevent concurrent access to a non re-entrant method
            SyncLock m_PipeLock

                'release any pipe server from the async data reader
                If m_PipeServer IsNot Nothing Then
                    m_PipeServer.Close()
                    m_PipeServer.Dispose()
                    m_PipeServer = Nothing
                End If

            End SyncLock 'm_PipeLock

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function GetAssemblyGUID() As String
        Try

            Dim GuidText As String = String.Empty
            Dim guids As Object()

            ' Only the first GuidAttribute is used. With none, the empty result leaves the pipe
            ' name empty and the class inactive.
            guids = System.Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(GuidAttribute), False)
            If guids IsNot Nothing AndAlso guids.Length > 0 Then
                GuidText = CType(guids(0), GuidAttribute).Value
            End If

            Return GuidText

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

#Region "Events"
    Public Event LaunchSignalEvent(ByVal sender As Object, ByVal e As EventArgs)
#End Region

End Class
