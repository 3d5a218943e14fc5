' Shows the fire panel states for one item and keeps them current by polling the
' ClientStateManager every two seconds. Loaded runs LoadData once and starts a timer whose ticks
' call LoadData again on thread-pool threads. Closing sets m_Closing and tears the timer down.
' LoadData asks the state manager whether the item's hash differs from m_CurrHash, rebuilds the
' state list and title, and sends changes to the UI thread through the dispatcher. m_Lock guards
' the timer field and the current list and hash, which timer threads read and the UI thread
' writes.
Imports System.ComponentModel
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports StatusMonitor.DataItems

Friend Class FirePanelDetailsWindow

    Private Const REFRESH_INTERVAL As Integer = 2 * 1000 '2 seconds in milliseconds

    ''' <summary>
    ''' Set through ItemID and StateManager before the window loads, because LoadData passes both to
    ''' GetItemForHashChange.
    ''' </summary>
    Private m_ItemID As String
    Private m_State As ClientStateManager
    ''' <summary>
    ''' Set when closing begins. The tick handler, LoadData and SetListSource check it so that late
    ''' ticks leave the closing window alone.
    ''' </summary>
    Private m_Closing As Boolean

    'Use a lock object to ensure correct synchronization
    Private ReadOnly m_Lock As New Object

    'Timer used to periodically process incoming messages
    Private m_TickCount As Integer
    ''' <summary>
    ''' Stays Nothing until CreateTimer runs and goes back to Nothing after DestroyTimer, so the two
    ''' can pair up again.
    ''' </summary>
    Private m_Timer As Timers.Timer

    Private m_CurrTitle As String = String.Empty
    Private m_CurrHash As String = String.Empty
    ''' <summary>
    ''' The list last bound to lvDetails. Each new list is compared with it so the ListView is
    ''' rebound only on a real change.
    ''' </summary>
    Private m_CurrList As List(Of Enums.FirePanelStates)

    Private Delegate Sub SetItemTitleDelegate(NewTitle As String)
    Private Delegate Sub SetListSourceDelegate(lst As List(Of Enums.FirePanelStates), ItemHash As String)


#Region " Constructors "

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region


#Region " Event Handlers "

    Private Sub FirePanelDetailsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            LoadData()
            CreateTimer()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub FirePanelDetailsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            m_Closing = True
            DestroyTimer()
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region

#Region " Public Properties "

    Public Property ItemID() As String
        Get
            Return m_ItemID
        End Get
        Set(ByVal value As String)
            m_ItemID = value
        End Set
    End Property

    Public Property StateManager() As ClientStateManager
        Get
            Return m_State
        End Get
        Set(ByVal value As ClientStateManager)
            m_State = value
        End Set
    End Property

#End Region


#Region " Timer "

    Private Function CreateTimer() As Boolean
        Dim blnReturn As Boolean = True

        Try

            SyncLock m_Lock

                ' A second call leaves the running timer in place and returns False.
                If m_Timer IsNot Nothing Then Return False

                m_Timer = New System.Timers.Timer
                ' AutoReset makes Elapsed fire every REFRESH_INTERVAL (2000 ms) instead of only
                ' once.
                m_Timer.AutoReset = True
                m_Timer.Interval = REFRESH_INTERVAL

                AddHandler m_Timer.Elapsed, AddressOf HandleTimerEvent

                m_Timer.Enabled = True

            End SyncLock

        Catch ex As Exception
            blnReturn = False
            Trace.WriteLine(ex.ToString)
        End Try

        Return blnReturn
    End Function


    Private Sub DestroyTimer()
        Try

            SyncLock m_Lock

                If m_Timer IsNot Nothing Then

                    m_Timer.Enabled = False
                    ' The timer is stopped and its handler removed before Dispose, so a later tick
                    ' has nothing to run.
                    RemoveHandler m_Timer.Elapsed, AddressOf HandleTimerEvent

                    m_Timer.Dispose()
                    m_Timer = Nothing

                End If

            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub HandleTimerEvent(source As Object, e As ElapsedEventArgs)

        ' Ticks that arrive after Closing has begun are dropped here.
        If m_Closing Then Return

        Try

            ' The counter skips overlapping ticks. Tick A raises it to 1 and loads. Tick B arrives
            ' during that load, sees 2, skips the load and decrements back to 1. The Finally
            ' decrement runs on every path, so the count returns to 0.
            Dim intCurrCount As Integer = Interlocked.Increment(m_TickCount)

            'this means we just finished processing, so start it up again
            If intCurrCount = 1 Then
                LoadData()
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            Interlocked.Decrement(m_TickCount)
        End Try

    End Sub

#End Region

#Region " Private Methods "

    Private Function ListsMatch(List1 As List(Of Enums.FirePanelStates), List2 As List(Of Enums.FirePanelStates)) As Boolean

        Try
            ' Two Nothing lists count as equal and one Nothing list as different. Otherwise
            ' SequenceEqual compares the lists in order, so the same states in a new order count
            ' as a change.
            If List1 Is Nothing And List2 Is Nothing Then
                Return True
            ElseIf List1 Is Nothing And List2 IsNot Nothing Then
                Return False
            ElseIf List1 IsNot Nothing And List2 Is Nothing Then
                Return False
            Else
                'both have data, compare for matches
                Return List1.SequenceEqual(List2)
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Function

    Private Function LoadData() As Boolean
        Dim blnReturn As Boolean = True
        Dim lstNewList As List(Of Enums.FirePanelStates) = Nothing

        Try

            Dim strNewTitle As String
            Dim strHash As String = String.Empty
            Dim blnListMatches As Boolean

            Dim tst As TestClient = Nothing

            Dim HasHashChange As Boolean

            ' With no state manager, a non-blank m_CurrHash counts as a change while tst stays
            ' Nothing. The Nothing list then clears a shown list through SetListSource and resets
            ' the hash to empty, so later ticks see no change.
            If m_State Is Nothing Then
                'indicates a compare on hash string only
                HasHashChange = Not String.IsNullOrWhiteSpace(m_CurrHash)
            Else
                ' strHash and tst are read after this call as the item's new hash and its test
                ' data.
                HasHashChange = m_State.GetItemForHashChange(m_ItemID, m_CurrHash, strHash, tst)
            End If

            If HasHashChange Then

                If tst IsNot Nothing AndAlso tst.IsFirePanelTest Then

                    If tst.FirePanelParams IsNot Nothing Then
                        lstNewList = tst.FirePanelParams.GetUnitStateFlags(254)
                    End If

                    ' When the panel gives no flags, one state is taken from the test result: Pass
                    ' gives Pass, Fail or NoComMonitor give Communication, and any other result
                    ' gives NotPolled.
                    If lstNewList Is Nothing OrElse lstNewList.Count = 0 Then
                        'no list, build one from the test result
                        lstNewList = New List(Of Enums.FirePanelStates)

                        Select Case tst.Result

                            Case Enums.TestResults.Pass
                                lstNewList.Add(Enums.FirePanelStates.Pass)

                            Case Enums.TestResults.Fail, Enums.TestResults.NoComMonitor
                                lstNewList.Add(Enums.FirePanelStates.Communication)

                            Case Else
                                lstNewList.Add(Enums.FirePanelStates.NotPolled)

                        End Select

                    End If

                End If

                If Not m_Closing Then

                    ' If the list is unchanged, only the hash moves forward here, so the next tick
                    ' compares against it without rebinding. If the list changed, SetListSource
                    ' commits the list and hash together.
                    SyncLock m_Lock

                        blnListMatches = ListsMatch(lstNewList, m_CurrList)
                        If blnListMatches Then
                            m_CurrHash = strHash
                        End If

                    End SyncLock

                    ' lvDetails belongs to the UI thread and this method also runs on timer
                    ' threads, so the update goes through Dispatcher.Invoke, which waits for it to
                    ' finish.
                    If Not blnListMatches Then
                        'set values
                        Application.Current.Dispatcher.Invoke(New SetListSourceDelegate(AddressOf SetListSource), DispatcherPriority.Normal, {lstNewList, strHash})
                    End If

                End If


                If Not m_Closing Then

                    If tst IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tst.Title) Then

                        strNewTitle = $"{tst.Title}:"

                        ' StrComp returns 0 only for equal strings, so the title is sent only when
                        ' it differs from the last one that SetItemTitle applied.
                        Dim intRes As Integer = StrComp(m_CurrTitle, strNewTitle)

                        If intRes <> 0 Then
                            Application.Current.Dispatcher.Invoke(New SetItemTitleDelegate(AddressOf SetItemTitle), DispatcherPriority.Normal, {strNewTitle})
                        End If
                    End If

                End If 'closing

            End If 'has hash change

        Catch ex As Exception
            blnReturn = False
            Trace.WriteLine(ex.ToString)
        End Try

        ' False means only that an exception was caught and logged.
        Return blnReturn
    End Function

    Private Sub SetItemTitle(NewTitle As String)
        Try
            txtTitle.Text = NewTitle
            m_CurrTitle = NewTitle
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub SetListSource(lst As List(Of Enums.FirePanelStates), ItemHash As String)

        Try

            SyncLock m_Lock
                ' Checked again under the lock because Closing may have started between the
                ' dispatch and this call.
                If Not m_Closing Then
                    lvDetails.ItemsSource = lst
                    m_CurrList = lst
                    m_CurrHash = ItemHash
                End If
            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

#End Region

End Class
