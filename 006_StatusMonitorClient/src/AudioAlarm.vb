Imports System.ComponentModel
Imports System.Media
Imports System.Timers

''' <summary>
''' Plays a system sound at an interval until disabled.
''' </summary>
Friend Class AudioAlarm
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The first beep comes about 10 ms after StartAlarm, then one beep every 1100 ms while
    ''' enabled.
    ''' </summary>
    Private Const INIT_INTERVAL As Int32 = 10
    Private Const MAIN_INTERVAL As Int32 = 1100

    Private m_Enabled As Boolean
    Private m_Disposed As Boolean
    'lock used to change alarm timer
    Private m_AlarmLock As Object
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so every access to the timer and
    ''' the flags goes through m_AlarmLock.
    ''' </summary>
    Private m_AlarmTimer As Timer

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        Try

            m_Enabled = False
            m_Disposed = False
            m_AlarmLock = New Object

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property Enabled As Boolean
        Get
            Return m_Enabled
        End Get
    End Property

    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Releases any underlying resources held by the class.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try

            If Me.m_Disposed = False Then
                m_Disposed = True
                If disposing Then
                    ' StopAlarm runs first so observers get a final Enabled notification before
                    ' the timer is released.
                    StopAlarm()
                    SyncLock m_AlarmLock
                        'release the underlying timer object
                        If m_AlarmTimer IsNot Nothing Then
                            m_AlarmTimer.Enabled = False
                            RemoveHandler m_AlarmTimer.Elapsed, AddressOf OnTimedEvent
                            m_AlarmTimer.Dispose()
                            m_AlarmTimer = Nothing
                        End If
                    End SyncLock
                End If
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

    Public Sub StartAlarm()
        Try

            SyncLock m_AlarmLock

                'create the timer if it doesn't exist
                If m_AlarmTimer Is Nothing Then
                    m_AlarmTimer = New Timer()
                    ' AutoReset False makes each tick one-shot. OnTimedEvent re-arms it, so a slow
                    ' beep never overlaps the next tick.
                    m_AlarmTimer.AutoReset = False
                    AddHandler m_AlarmTimer.Elapsed, AddressOf OnTimedEvent
                End If

                'start the timer if not enabled and not disposed
                If (Not m_Enabled) And (Not m_Disposed) Then
                    m_Enabled = True
                    NotifyPropertyChanged("Enabled")
                    m_AlarmTimer.Interval = INIT_INTERVAL 'delay very short prior to start
                    m_AlarmTimer.Enabled = True
                End If

            End SyncLock 'm_AlarmLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Sub StopAlarm()
        Try
            ' At most one pending tick still fires after this. It finds m_Enabled False, plays
            ' nothing and does not re-arm. The notification is raised even if the alarm was
            ' already stopped.
            SyncLock m_AlarmLock
                'do not stop the timer here as it stops itself on elapsed event and changing flag here prevents further notifications
                m_Enabled = False
                'notify observers
                NotifyPropertyChanged("Enabled")
            End SyncLock 'm_AlarmLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The lock is held across the beep, so StartAlarm and StopAlarm wait until PlaySystemSound
    ''' returns.
    ''' </summary>
    Private Sub OnTimedEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        SyncLock m_AlarmLock
            Try
                'disable
                m_AlarmTimer.Enabled = False
                'play sound if allowed
                If m_Enabled And (Not m_Disposed) Then
                    My.Computer.Audio.PlaySystemSound(SystemSounds.Beep)
                End If
            Catch ex As Exception
            Finally
                ' Re-arming sits in Finally so a failed beep does not end the alarm.
                If m_Enabled And (Not m_Disposed) Then
                    m_AlarmTimer.Interval = MAIN_INTERVAL
                    m_AlarmTimer.Enabled = True
                End If
            End Try
        End SyncLock 'm_AlarmLock
    End Sub

End Class
