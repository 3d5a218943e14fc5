' Holds a password in memory and, when expiry is allowed, clears it and the shared
' ClientHeaders.AccessToken three minutes after the last change. Setting Password or AllowExpire
' restarts a one-shot System.Timers.Timer. Its Elapsed handler calls ExpireNow on a thread-pool
' thread, so every state change goes through m_Lock. ResetExpireTimer is public, so callers can
' restart the countdown, and ExpireNow drops the credentials at once. Dispose stops and releases
' the timer.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports StatusMonitor.Client.Proxy

Friend Class PasswordManager
    Implements IDisposable

    ''' <summary>
    ''' 3 * 60 * 1000 = 180000 milliseconds, three minutes.
    ''' </summary>
    Private Const EXPIRE_TIMEOUT As Integer = (3 * 60 * 1000)

    ''' <summary>
    ''' Guards the password, the expire flag and the timer against the timer's Elapsed callback.
    ''' </summary>
    Private m_Lock As Object
    Private m_Disposed As Boolean
    Private m_AllowExpire As Boolean
    Private m_Password As String = ""
    Private m_ExpireTimer As Timers.Timer

    Public Sub New()
        Me.New(False)
    End Sub

    ''' <summary>
    ''' The timer is created disabled; it first starts through ResetExpireTimer, when Password is
    ''' set or AllowExpire changes.
    ''' </summary>
    Public Sub New(ByVal CanExpire As Boolean)

        Try
            m_Disposed = False
            m_Lock = New Object
            m_Password = ""
            m_AllowExpire = CanExpire
            CreateExpireTimer()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return

    End Sub

    Public Property AllowExpire As Boolean
        Get
            Return m_AllowExpire
        End Get
        Set(ByVal Expire As Boolean)
            SyncLock m_Lock
                ' Only a real change restarts the countdown: False stops the timer, and True
                ' starts it if there is a password or token to clear.
                If (m_AllowExpire <> Expire) Then
                    m_AllowExpire = Expire
                    ResetExpireTimer()
                End If
            End SyncLock
            Return
        End Set
    End Property

    Public Property Password As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            SyncLock m_Lock
                ' Nothing is stored as an empty string, which keeps the timer stopped unless an
                ' access token is present.
                m_Password = If(Value Is Nothing, "", Value)
                ResetExpireTimer()
            End SyncLock
            Return
        End Set
    End Property

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try
            ' m_Disposed makes repeated Dispose calls do nothing.
            If Not m_Disposed Then
                m_Disposed = True
                If disposing Then
                    DestroyExpireTimer()
                End If 'if (disposing)
            End If
        Catch ex As Exception
            'Do nothing
        End Try
        Return
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            'Do nothing
        End Try
        Return
    End Sub

    Public Sub ExpireNow()
        Try
            SyncLock m_Lock
                ' With expiry disabled only the timer stops; the password and token are kept.
                If (m_AllowExpire) Then
                    'Password -> Nothing; Expired
                    m_Password = ""
                    ' Clearing the shared token makes each later request built by
                    ' ClientMsgInspector carry an empty AccessToken header.
                    ClientHeaders.AccessToken = ""
                End If
                'Stop the timer
                If (m_ExpireTimer IsNot Nothing) Then
                    m_ExpireTimer.Enabled = False
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return
    End Sub

    Public Sub ResetExpireTimer()
        Try
            SyncLock m_Lock
                If (m_ExpireTimer IsNot Nothing) Then
                    ' Disabling and re-enabling a Timers.Timer restarts the full interval, so each
                    ' call moves expiry to three minutes from now.
                    m_ExpireTimer.Enabled = False  'Stop!
                    If (m_AllowExpire) Then
                        ' Example: with an empty password but a token set, the timer still starts,
                        ' because the token alone is worth clearing.
                        If Not String.IsNullOrEmpty(m_Password) Then
                            m_ExpireTimer.Enabled = True
                        ElseIf Not String.IsNullOrWhiteSpace(ClientHeaders.AccessToken) Then
                            m_ExpireTimer.Enabled = True
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return
    End Sub

    Private Function CreateExpireTimer() As Boolean
        CreateExpireTimer = False
        Try
            SyncLock m_Lock
                If (m_ExpireTimer Is Nothing) Then 'Is it not created yet?
                    'Create and disable
                    m_ExpireTimer = New Timers.Timer
                    m_ExpireTimer.Interval = EXPIRE_TIMEOUT
                    ' One-shot: after firing, the timer stays off until ResetExpireTimer enables
                    ' it again.
                    m_ExpireTimer.AutoReset = False
                    m_ExpireTimer.Enabled = False 'Disable
                    'Register to handle the elapsed event
                    AddHandler m_ExpireTimer.Elapsed, AddressOf ExpireTimerEvent
                    CreateExpireTimer = True
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return CreateExpireTimer
    End Function

    Private Function DestroyExpireTimer() As Boolean
        DestroyExpireTimer = False
        Try
            SyncLock m_Lock
                If (m_ExpireTimer IsNot Nothing) Then 'Is it created?
                    'Disable
                    m_ExpireTimer.Enabled = False
                    'Unregister
                    RemoveHandler m_ExpireTimer.Elapsed, AddressOf ExpireTimerEvent
                    ' After this m_ExpireTimer is Nothing, so ResetExpireTimer and ExpireNow skip
                    ' the timer.
                    m_ExpireTimer.Dispose()
                    m_ExpireTimer = Nothing
                    DestroyExpireTimer = True
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return DestroyExpireTimer
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread rather than the UI thread; ExpireNow takes m_Lock itself.
    ''' </summary>
    Private Sub ExpireTimerEvent(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)
        Try
            ExpireNow()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return
    End Sub

End Class
