Imports System.Threading
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Runtime.Remoting.Messaging
Imports StatusMonitor.SharedGlobals
Imports StatusMonitor.DataItems

Friend Class TestManager
    Implements IDisposable

#Region "Class Constants"

    ''' <summary>
    ''' The stop signal sits at index 0 of every WaitAny array, and this constant also serves as the
    ''' lowest slot index.
    ''' </summary>
    Private Const STOP_WAIT_INDEX As Integer = 0
    Private Const WEB_BIND_RETRY_COUNT As Integer = 3
    Private Const NUM_PROCESS_THREADS As Integer = 4
    Private Const RETRY_DEVICE_TIMEOUT As Integer = 3

    Private Const PROCESS_STOP_TIMEOUT As Integer = 4500
    Private Const MAIN_STOP_TIMEOUT As Integer = 5000
    Private Const CLEAR_TIMEOUT As Integer = 5000

    Private Const SINGLE_TIMEOUT_BUFFER As Integer = 200
    Private Const FAILOVER_TIMEOUT_BUFFER As Integer = 1000

    Private Const PROCESS_SIGNAL_TIMEOUT As Integer = 30000

#End Region

#Region "Class Delegates"

    Public Delegate Function PerformExtSuperClearDelegate( _
        RequestID As String, _
        ItemID As String, _
        ClearFlags As List(Of Boolean) _
        ) As DataItems.TestStateResult(Of DataItems.TestServer)

    ''' <summary>
    ''' The parameters are ByRef so that EndInvoke hands back the item and slot index the call
    ''' started with.
    ''' </summary>
    Private Delegate Function PerformItemTestDelegate( _
        ByRef Item As DataItems.TestServer, _
        ByRef ThreadIndex As Integer _
        ) As ResultParams

#End Region

#Region "Class Types"

    Private Enum AddressTypes
        [Unknown]
        [Primary]
        [Secondary]
        [Virtual]
    End Enum

    ''' <summary>
    ''' One instance per address under test. Ping uses PingItem, ItemLock and WaitSignal. Web uses
    ''' WebItem and ar. UDP tests use Port, AbortSignal and ar. ItemDone and ItemResult hold the
    ''' outcome for each address.
    ''' </summary>
    Private Class TestParams

        Public Property IPAddr As String = ""
        Public Property Port As Integer = 0
        Public Property ItemDone As Boolean = False
        Public Property ItemResult As Boolean = False
        Public Property ItemStarted As Boolean = False
        Public Property ItemLock As Object = Nothing

        Public Property PingItem As Ping = Nothing
        Public Property WebItem As HttpWebRequest = Nothing
        Public Property ar As IAsyncResult = Nothing
        Public Property WaitSignal As AutoResetEvent = Nothing
        Public Property AbortSignal As ManualResetEvent = Nothing

        Public Property AddrType As AddressTypes = AddressTypes.Unknown

    End Class

#End Region

#Region "Instance Variables"

    Private m_Stopped As Boolean                        'flag to indicate the monitor has been stopped
    Private m_Disposed As Boolean                       'flag to indicate the object is disposed

    Private m_MainLock As Object                        'general purpose lock object
    Private m_ControlValues As Settings.ControlSettings 'control values
    Private m_State As StateManager.ServerStateManager  'server state monitor
    Private m_UDPManager As UDPManager                  'accepts status monitor requests
    Private m_WorkThread As Thread                      'main monitoring thread
    Private m_StopSignal As ManualResetEvent            'sends a stop signal to all threads
    ''' <summary>
    ''' The three arrays are indexed by slot. An empty item ID means the slot is free.
    ''' </summary>
    Private m_ThreadItemIDS(NUM_PROCESS_THREADS - 1) As String          'item IDs for running threads
    Private m_AvailThreads(NUM_PROCESS_THREADS - 1) As AutoResetEvent   'signals when a thread is available
    Private m_WakeSignals(NUM_PROCESS_THREADS - 1) As AutoResetEvent    'signals when to wake threads

#End Region

#Region "Constructor / Disposer"

    '****************************************************
    'Name: 
    'Inputs:        Control values, UDP Manager, State Manager
    'Outputs:       
    'Description:   Create the manager
    'Revision History:
    '*****************************************************
    Public Sub New(ByVal CtrlValues As Settings.ControlSettings, ByVal UDP_Manager As UDPManager, ByVal StateObj As StateManager.ServerStateManager)

        'set module level variables to defaults
        Try

            m_State = StateObj
            m_UDPManager = UDP_Manager
            If (CtrlValues Is Nothing) Then
                m_ControlValues = New StatusMonitor.Settings.ControlSettings()
            Else
                m_ControlValues = CtrlValues
            End If
            m_Stopped = False
            m_Disposed = False
            m_MainLock = New Object
            m_WorkThread = Nothing
            m_StopSignal = New ManualResetEvent(False)

            For i = 0 To NUM_PROCESS_THREADS - 1
                m_ThreadItemIDS(i) = ""
                ' Slots start signaled (free), and wake signals start clear.
                m_AvailThreads(i) = New AutoResetEvent(True)
                m_WakeSignals(i) = New AutoResetEvent(False)
            Next


        Catch ex As Exception

            Trace.WriteLine(ex.ToString)
            Common.RaiseLog(Me, New LogEventArgs(Enums.LogLevels.Error, Enums.LogStyles.Standard, _
               "Unexpected errors creating test manager"))

        End Try

    End Sub

#End Region

#Region "Public Control methods"

    ''' <summary>
    ''' This is the local address that web requests bind to. Blank or unparseable means any local
    ''' address.
    ''' </summary>
    Public Property LocalIP As String = ""

    '****************************************************
    'Name:      ControlValues
    'Inputs:        new value
    'Outputs:       current value
    'Description:   Get / Set the control values
    '               (These are re-read each time prior
    '               to performing a set of tests)
    'Revision History:
    '*****************************************************
    Public Property ControlValues() As Settings.ControlSettings

        Get

            Return m_ControlValues

        End Get
        Set(ByVal value As Settings.ControlSettings)

            Try

                ' Nothing is replaced by defaults, so the control values are never Nothing after a
                ' set.
                If (value Is Nothing) Then
                    m_ControlValues = New StatusMonitor.Settings.ControlSettings()
                Else
                    m_ControlValues = value
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

        End Set
    End Property

    '****************************************************
    'Name: 
    'Inputs:        disposing - True = release managed resources
    'Outputs:       
    'Description:   Disposer
    'Revision History:
    '*****************************************************
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try

            If Not m_Disposed Then
                ' The flag is set before stopping, so a repeated Dispose does nothing. A full stop
                ' also stops the UDP client.
                m_Disposed = True
                'non-managed resources...
                If (disposing) Then
                    'managed resources...
                    StopMonitor(True)
                    m_StopSignal.Close()
                    For i As Integer = 0 To NUM_PROCESS_THREADS - 1
                        m_AvailThreads(i).Close()
                        m_WakeSignals(i).Close()
                    Next

                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    '****************************************************
    'Name: 
    'Inputs:        
    'Outputs:       
    'Description:   Disposer
    'Revision History:
    '*****************************************************
    Public Sub Dispose() Implements IDisposable.Dispose
        Try

            Dispose(True)
            GC.SuppressFinalize(Me)

        Catch ex As Exception
        End Try
    End Sub

    '****************************************************
    'Name: PerformMonitor
    'Inputs:        
    'Outputs:       
    'Description:   Entry method for main worker thread
    '               
    'Revision History:
    '*****************************************************
    Private Sub PerformMonitor()

        Dim Done As Boolean
        Dim ThreadIndex As Integer
        Dim WaitHandles(1) As WaitHandle
        Dim SetBusy As Boolean
        Dim Item As DataItems.TestServer
        Dim DelItem As PerformItemTestDelegate

        Try

            Done = False

            DelItem = AddressOf PerformItemTest

            WaitHandles(STOP_WAIT_INDEX) = m_StopSignal
            WaitHandles(1) = m_State.ProcessSignal

            'do until we quit
            While (Not Done)

                Try

                    Item = Nothing
                    ThreadIndex = -1
                    SetBusy = False

                    ' This wakes on a stop, a process signal, or after at most 30 s, so the paused
                    ' and stopped states are rechecked at least that often. Which handle fired
                    ' does not matter; the checks below decide.
                    WaitHandle.WaitAny(WaitHandles, PROCESS_SIGNAL_TIMEOUT)

                    If (Not m_State.Paused And Not m_Stopped) Then

                        ' This claims a free slot. The AutoResetEvent resets as it returns, so the
                        ' slot stays taken until ReleaseWorkerThread sets it again. There is no
                        ' timeout: if all four slots are busy, this blocks until a test finishes.
                        ThreadIndex = WaitHandle.WaitAny(m_AvailThreads)

                        ' A pause or stop may have arrived while waiting for a slot. In that case
                        ' the Finally block gives the slot back.
                        If (Not m_State.Paused And Not m_Stopped) Then

                            SyncLock m_MainLock

                                ' Choosing the item and writing the slot's item ID happen under
                                ' the same lock TestItemComplete uses, so the ID list handed in
                                ' matches what is running.
                                Item = m_State.GetNextTestItem(m_ThreadItemIDS)
                                If (Item IsNot Nothing And Not m_Stopped) Then
                                    'mark the thread as busy
                                    m_ThreadItemIDS(ThreadIndex) = Item.ItemID
                                    ' The test runs on a thread-pool thread through the delegate.
                                    ' From here on, TestItemComplete releases the slot.
                                    DelItem.BeginInvoke(Item, ThreadIndex, AddressOf TestItemComplete, Nothing)
                                    SetBusy = True
                                End If

                            End SyncLock


                            'sleep for a moment to let the thread start
                            If (SetBusy And Not m_Stopped) Then

                                Thread.Sleep(100)

                            End If

                        End If

                    End If

                Catch ex1 As ThreadAbortException

                    'this is expected when shutting down...
                    Done = True

                Catch ex2 As Exception

                    Trace.WriteLine(ex2.ToString())
                    'added 1/8/2014
                    'unexpected error in process loop - this is a big problem...

                Finally
                    ' When no test was dispatched, the claimed slot is handed back here.
                    ' ThreadIndex -1 means no slot was claimed. An item that was fetched but not
                    ' started is still reported complete to the state manager.
                    If (Not SetBusy) Then
                        'thread did not get marked busy - release it
                        ReleaseWorkerThread(ThreadIndex, False, Item)
                    End If

                    ' On stop, this waits up to 4500 ms for running tests to hand back their
                    ' slots. That fits inside the 5000 ms join in StopMonitor, so the main thread
                    ' normally ends before it would be aborted.
                    If (m_Stopped) Then
                        Done = True
                        'we got a stop request - wait for all threads to finish
                        WaitHandle.WaitAll(m_AvailThreads, PROCESS_STOP_TIMEOUT)
                    End If

                End Try

            End While


        Catch ex3 As ThreadAbortException
            'thread abort is expected during shutdown
        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

        End Try
    End Sub

#End Region

#Region "Public Control Methods"

    '****************************************************
    'Name: StartMonitor
    'Inputs:       
    'Outputs:       bool - True = success, False = error
    'Description:   Start the monitor
    'Revision History:
    '*****************************************************
    Public Function StartMonitor() As Boolean

        Try

            Dim Status As Boolean = True
            Dim DoStart As Boolean = False

            ' A live worker thread means the monitor is already running, and nothing changes. A
            ' dead one is cleaned up by StopMonitor first.
            If (m_WorkThread Is Nothing) Then
                DoStart = True
            ElseIf (Not m_WorkThread.IsAlive) Then
                Me.StopMonitor(False)
                DoStart = True
            End If

            If (DoStart) Then

                m_Stopped = False
                m_StopSignal.Reset()

                'reset the paused state
                m_State.SetPausedState(False)
                ' StopMonitor has removed this handler, so one subscription exists after each
                ' start.
                AddHandler m_State.ProcessNowNeeded, AddressOf HandleProcessNow

                'reset the available threads
                For i As Integer = 0 To NUM_PROCESS_THREADS - 1
                    ' Marks every slot free and clears its item ID before the worker thread starts
                    ' waiting on them.
                    ReleaseWorkerThread(i, False, Nothing)
                Next

                m_WorkThread = New Thread(AddressOf PerformMonitor)
                m_WorkThread.Start()

            End If

            Return Status

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)
            Return False

        End Try

    End Function

    '****************************************************
    'Name: StopMonitor
    'Inputs:        FullStop - True = also stop the UDP client
    'Outputs:       bool - True = success, False = error
    'Description:   Stop the monitor
    'Revision History:
    '*****************************************************
    Public Function StopMonitor(ByVal FullStop As Boolean) As Boolean

        Try

            'prepare for thread shutdown
            m_Stopped = True
            ' The flag is set before the signals, so any thread they wake already sees the stop.
            ' Waking the workers ends any delay in DelayBeforeItemTest.
            m_StopSignal.Set()
            WakeWorkerThreads()

            RemoveHandler m_State.ProcessNowNeeded, AddressOf HandleProcessNow

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)

        End Try

        Try

            'stop the STATUSMONITOR UDP client if requested
            If (FullStop) Then
                If (m_UDPManager IsNot Nothing) Then
                    m_UDPManager.StopClient()
                End If
            End If
        Catch ex As Exception

            Trace.WriteLine(ex.ToString)

        End Try


        Try

            'make sure thread is stopped
            If m_WorkThread IsNot Nothing AndAlso m_WorkThread.IsAlive Then
                ' This waits 5000 ms, longer than the 4500 ms the worker waits for running tests,
                ' before aborting.
                If (Not m_WorkThread.Join(MAIN_STOP_TIMEOUT)) Then

                    'stop timed out - force shutdown of main thread
                    m_WorkThread.Abort()

                End If
                m_WorkThread = Nothing
            End If

            Return True

        Catch ex As Exception

            Trace.WriteLine(ex.ToString)
            Return False

        End Try

    End Function

#End Region

#Region "Private Thread Management Methods"

    '****************************************************
    'Name: TestItemComplete
    'Inputs:        ar - async result object
    'Outputs:       n/a
    'Description:   Runs each time an item test
    '               completes
    'Revision History:
    '*****************************************************
    Private Sub TestItemComplete(ByVal ar As IAsyncResult)

        Dim ThreadIndex As Integer = -1
        Dim ar_del As PerformItemTestDelegate
        Dim ar_result As ResultParams
        Dim Item As DataItems.TestServer = Nothing

        Try

            'get status
            SyncLock m_MainLock

                Try

                    ThreadIndex = -1

                    ' EndInvoke must be called on the delegate instance that began the call, and
                    ' the AsyncResult carries it.
                    ar_del = CType(CType(ar, AsyncResult).AsyncDelegate, PerformItemTestDelegate)

                    ' Item and ThreadIndex are ByRef in the delegate, so EndInvoke copies back the
                    ' values given to BeginInvoke. Until it returns, ThreadIndex is -1 and Item is
                    ' Nothing. An exception thrown inside PerformItemTest comes out here.
                    ar_result = ar_del.EndInvoke(Item, ThreadIndex, ar)

                    ' Results that arrive after a stop are discarded.
                    If (Not m_Stopped) Then
                        m_State.FinalizeStandardResult(Item, "", False, ar_result)
                    End If

                    ar.AsyncWaitHandle.Close()
                    ar.AsyncWaitHandle.Dispose()

                Catch ex As Exception

                    Trace.WriteLine(ex.ToString())

                Finally

                    ' This runs even when EndInvoke fails. FromComplete True always reports the
                    ' item complete.
                    ReleaseWorkerThread(ThreadIndex, True, Item)

                End Try
                'End check of result

            End SyncLock

        Catch ex2 As ThreadAbortException

            'suppress thread abort

        Catch ex3 As Exception

            Trace.WriteLine(ex3.ToString())

        End Try

    End Sub

    '****************************************************
    'Name: HandleProcessNow
    'Inputs:        sender - standard use
    '               e - empty eventarguments object
    'Outputs:       n/a
    'Description:   handles a processnow signal
    'Revision History:
    '*****************************************************
    Private Sub HandleProcessNow(ByVal sender As Object, ByVal e As EventArgs)
        Try

            WakeWorkerThreads()

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

        End Try
    End Sub

    '****************************************************
    'Name: ReleaseWorkerThread
    'Inputs:        threadIndex - worker thread index to release
    '               FromComplete - indicates the release is being due to callback completion
    '               Item - item that was waiting to be passed to the thread
    'Outputs:       n/a
    'Description:   releases an existing a worker thread for use
    'Revision History:
    '*****************************************************
    Private Sub ReleaseWorkerThread(ByVal ThreadIndex As Integer, ByVal FromComplete As Boolean, ByVal Item As DataItems.TestServer)

        Try

            SyncLock m_MainLock

                'release the thread if it has been claimed and clear the item ID
                If (ThreadIndex >= STOP_WAIT_INDEX And ThreadIndex < NUM_PROCESS_THREADS) Then

                    ' An empty string marks a free slot, so WakeWorkerThread no longer matches it.
                    m_ThreadItemIDS(ThreadIndex) = ""
                    If (m_AvailThreads(ThreadIndex) IsNot Nothing) Then
                        m_AvailThreads(ThreadIndex).Set()
                    End If

                End If

                'set "item complete" if needed
                If ((FromComplete Or (Item IsNot Nothing)) AndAlso (m_State IsNot Nothing)) Then
                    ' This runs after a finished test, or for an item that was taken but not
                    ' started. Plain slot resets from StartMonitor do not count.
                    m_State.SetItemComplete()
                End If

            End SyncLock

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

        End Try

    End Sub

    '****************************************************
    'Name: WakeWorkerThreads
    'Inputs:        n/a
    'Outputs:       n/a
    'Description:   used by the main monitoring thread to cause
    '               a delay interval to be canceled
    'Revision History:
    '*****************************************************
    Private Sub WakeWorkerThreads()

        Try


            For ThreadIndex As Integer = STOP_WAIT_INDEX To NUM_PROCESS_THREADS - 1

                m_WakeSignals(ThreadIndex).Set()

            Next


        Catch ex1 As System.Threading.ThreadAbortException

            'suppress thread abort

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

        End Try


    End Sub

    '****************************************************
    'Name: WakeWorkerThread
    'Inputs:        ItemID - item ID object to wake (if active)
    'Outputs:       n/a
    'Description:   used by the other monitoring thread to cause
    '               a delay interval to be canceled
    'Revision History:
    '*****************************************************
    Private Sub WakeWorkerThread(ByVal ItemID As String)

        Try


            For ThreadIndex As Integer = STOP_WAIT_INDEX To NUM_PROCESS_THREADS - 1

                If (m_ThreadItemIDS(ThreadIndex) = ItemID) Then
                    m_WakeSignals(ThreadIndex).Set()
                End If

            Next


        Catch ex1 As System.Threading.ThreadAbortException

            'suppress thread abort

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

        End Try


    End Sub

#End Region

#Region "Private Test Preparation & Cleanup Methods"

    '****************************************************
    'Name: BuildTestParams
    'Inputs:        item - item for which to build test params
    'Outputs:       prms - list of test param objects
    'Description:   Build the test params based on the item type
    'Revision History:
    '*****************************************************
    Private Function BuildTestParams(ByVal Item As DataItems.TestServer, _
                                     ByRef prms As List(Of TestParams) _
                                     ) As Boolean

        Dim Status As Boolean
        Dim AddrType As AddressTypes
        Dim strURL As String
        Dim TempIP As String
        Dim AddrCount As Integer
        Dim tmpParams As TestParams
        Dim addr As IPAddress = Nothing

        Try
            Status = True

            ' prms always gets a new list, so callers can read Count even after a failed build.
            prms = New List(Of TestParams)

            'PURPOSE          ADDR TYPE
            'SINGLE           PRIMARY
            'FAILOVER SINGLE  PRIMARY
            '                 SECONDARY
            'REDUNDANT        PRIMARY
            '                 SECONDARY
            'FAILOVER RED     PRIMARY
            '                 SECONDARY
            '                 VIRTUAL

            'get addresses to test
            If (Item Is Nothing) Then
                status = False
            Else

                'get count and collection of addresses to test
                AddrCount = 0

                ' Redundant items get addresses only when their method allows failover, and then
                ' they get all three. Other redundant items and unknown types get no params, so
                ' the build fails.
                Select Case Item.ItemType

                    Case Enums.TestTypes.Single
                        AddrCount = 1
                    Case Enums.TestTypes.Redundant

                        If (DataItems.TestBase.MethodAllowsFailover(Item.TestMethod)) Then
                            AddrCount = 3
                        End If

                End Select

                If (AddrCount <= 0) Then
                    status = False
                Else

                    'can assume there is at least on address at this point
                    For i As Integer = 0 To AddrCount - 1

                        'pick next address for each pass
                        TempIP = ""

                        Select Case i
                            Case 0
                                TempIP = Item.PrimaryIP
                                AddrType = AddressTypes.Primary
                            Case 1
                                TempIP = Item.SecondaryIP
                                AddrType = AddressTypes.Secondary
                            Case 2
                                TempIP = Item.VirtualIP
                                AddrType = AddressTypes.Virtual
                        End Select

                        'validate IP address - skip if invalid
                        If Not IPAddress.TryParse(TempIP, addr) Then
                            ' One address that does not parse fails the whole build, and the
                            ' Finally block then empties the list. For example, a redundant item
                            ' with a blank virtual address is reported Down without anything being
                            ' sent.
                            status = False
                        Else

                            tmpParams = New TestParams

                            tmpParams.IPAddr = TempIP
                            tmpParams.AddrType = AddrType

                            Select Case Item.TestMethod

                                Case Enums.TestMethods.Ping, Enums.TestMethods.BiDirectionalPing
                                    'create and prepare ping assets
                                    tmpParams.PingItem = New Ping
                                    tmpParams.ItemLock = New Object
                                    tmpParams.WaitSignal = New AutoResetEvent(False)

                                    prms.Add(tmpParams)

                                Case Enums.TestMethods.WebRequest

                                    'create and prepare web assets
                                    strURL = "http://" & TempIP
                                    ' Only the http scheme is used here, so the certificate
                                    ' callback matters only when a redirect leads to https.
                                    tmpParams.WebItem = CType(System.Net.HttpWebRequest.Create(strURL), System.Net.HttpWebRequest)

                                    'set options
                                    tmpParams.WebItem.Method = "HEAD"
                                    ' Each request uses its own connection and bypasses the cache,
                                    ' so a pooled or cached answer cannot stand in for a live
                                    ' server.
                                    tmpParams.WebItem.KeepAlive = False
                                    tmpParams.WebItem.AllowAutoRedirect = True
                                    tmpParams.WebItem.UseDefaultCredentials = True
                                    tmpParams.WebItem.CachePolicy = _
                                        New Cache.HttpRequestCachePolicy( _
                                        Cache.HttpRequestCacheLevel.NoCacheNoStore)

                                    'set client binding callback
                                    tmpParams.WebItem.ServicePoint.BindIPEndPointDelegate = _
                                        AddressOf BindIPEndPointCallback

                                    ' The bind callback above is set on the ServicePoint, which
                                    ' all requests to the same host and port share, so it applies
                                    ' to all of them.
                                    tmpParams.WebItem.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateCertificate)

                                    tmpParams.ar = Nothing
                                    prms.Add(tmpParams)


                                Case Enums.TestMethods.StatusMonitor, Enums.TestMethods.ExtSuper

                                    'create and prepare STATUSMONITOR assets
                                    tmpParams.Port = Item.Port
                                    ' WaitForUDPBasedTest raises this signal on timeout or stop.
                                    tmpParams.AbortSignal = New ManualResetEvent(False)
                                    tmpParams.ar = Nothing
                                    prms.Add(tmpParams)

                            End Select

                        End If

                    Next

                End If

            End If

            If prms.Count = 0 Then
                Status = False
            End If

            Return Status

        Catch ex As Exception

            Status = False

            Trace.WriteLine(ex.ToString())

            Return Status

        Finally


            ' Status can turn False after some params were built. The list is then emptied, so a
            ' partial address set is never tested.
            If (Not Status) Then
                If prms IsNot Nothing Then
                    prms.Clear()
                End If
            End If


        End Try

    End Function

    '****************************************************
    'Name: DelayBeforeItemTest
    'Inputs:        item - item to delay before test
    '               ThreadIndex - zero based worker thread index (0 - NUM_PROCESS_THREADS - 1)
    'Outputs:       n/a
    'Description:   Delays the thread making the call
    '               by the requested delay for each
    '               test based on the parent item's
    '               settings
    'Revision History:
    '*****************************************************
    Private Sub DelayBeforeItemTest(ByVal Item As DataItems.TestServer, ByVal ThreadIndex As Integer)

        Try


            Dim ItemIsNew As Boolean
            Dim delay As Integer

            'delay as needed
            ItemIsNew = True

            ' Out-of-range thread indexes, disabled items and items that skip the standard delay
            ' are tested without waiting.
            If (Item Is Nothing) Then
                ItemIsNew = False
            ElseIf (ThreadIndex < STOP_WAIT_INDEX Or ThreadIndex >= NUM_PROCESS_THREADS) Then
                ItemIsNew = False
            ElseIf (Item.TestMethod = Enums.TestMethods.None Or Item.Disabled) Then
                ItemIsNew = False
            ElseIf (Item.SkipStandardDelay()) Then
                ItemIsNew = False
            Else

                ' Only items checked within the last DelayThreshold seconds are delayed. With a
                ' threshold of 60, an item checked 20 s ago waits, and one checked 90 s ago is
                ' tested at once. Abs treats a last-check time in the future the same way. Any
                ' error reading the time skips the delay.
                Try

                    'test time since the last check
                    If Math.Abs(DateDiff(DateInterval.Second, Item.LastChecked, Date.Now)) >= m_ControlValues.DelayThreshold Then
                        ItemIsNew = False
                    End If

                Catch ex1 As Exception
                    ItemIsNew = False
                End Try

            End If

            If (ItemIsNew And Not m_Stopped) Then

                'wait for the test delay (seconds) or a wake signal
                delay = (m_ControlValues.TestDelay * FAILOVER_TIMEOUT_BUFFER)
                ' The delay setting is in seconds and is multiplied by 1000, so TestDelay 5 waits
                ' up to 5000 ms. A wake signal ends the wait early. A wake signal set while nobody
                ' waits stays set, so the next delay on that slot returns at once.
                m_WakeSignals(ThreadIndex).WaitOne(delay)

            End If

        Catch ex1 As ThreadAbortException

            'EXPECTED: CANCEL WAIT

        Catch ex2 As Exception

            'UNEXPECTED - SUPPRESS ERROR AND CONTINUE

        End Try

    End Sub

    '****************************************************
    'Name: GetResultFromStandardTestParams
    'Inputs:        prms - list of test params for the item
    '               Item - item being tested
    'Returns:       Consolidated test result (0 = no result yet)
    'Description:   Creates a consolidated result from the
    '               test parameters passed:
    '
    '               SINGLE          PRIMARY UP = GOOD, DOWN = DOWN
    '
    '               REDUNDANT       VIRTUAL DOWN = FAILOVER DOWN
    '                               PRIMARY UP = GOOD (PING TESTS ALSO
    '                                   NEED SECONDARY UP, ELSE FAILOVER CRITICAL)
    '                               PRIMARY DOWN
    '                                   & SECONDARY UP = FAILOVER ACTIVE
    '                                   & SECONDARY DOWN = DOWN
    'Revision History:
    '*****************************************************
    Private Function GetResultFromStandardTestParams( _
        ByVal prms As List(Of TestParams), _
        ByVal Item As DataItems.TestServer _
        ) As Enums.TestResults

        ' Zero means no decision yet. The ping and web loops keep waiting until a non-zero value
        ' comes back or their time runs out. An address missing from the list counts as not done,
        ' so a redundant item cannot be decided before its virtual address finishes.
        Dim ReturnResult As Enums.TestResults = 0

        Dim PriIsDone As Boolean = False
        Dim PriIsGood As Boolean = False
        Dim SecIsDone As Boolean = False
        Dim SecIsGood As Boolean = False
        Dim VirIsDone As Boolean = False
        Dim VirIsGood As Boolean = False

        Try


            For Each param As TestParams In prms

                Select Case param.AddrType

                    Case AddressTypes.Primary
                        PriIsDone = param.ItemDone
                        PriIsGood = param.ItemResult

                    Case AddressTypes.Secondary
                        SecIsDone = param.ItemDone
                        SecIsGood = param.ItemResult

                    Case AddressTypes.Virtual
                        VirIsDone = param.ItemDone
                        VirIsGood = param.ItemResult

                End Select

            Next

            If (Item.ItemType = Enums.TestTypes.Single) Then

                'type - single (primary)
                If (PriIsDone) Then

                    'primary is done
                    ReturnResult = If(PriIsGood, Enums.TestResults.Good, Enums.TestResults.Down)

                End If

            ElseIf (Item.ItemType = Enums.TestTypes.Redundant) Then

                'type - redundant

                'first, make sure that VIRTUAL has been tested and is good
                'if virtual is still being tested, don't test anything else
                'if virtual is bad, the result is failover down
                'if virtual tested good, then do the other tests


                If (VirIsDone) Then

                    'virtual is either good or not (or can't be tested)
                    If Not VirIsGood Then

                        'bad vip - force failover down
                        ReturnResult = Enums.TestResults.FailoverDown

                    ElseIf (PriIsDone) Then

                        'VIP ok - test primary
                        If (PriIsGood) Then

                            ' Only plain Ping needs the secondary to answer while the primary is
                            ' up. BiDirectionalPing and the other methods take a good primary as
                            ' Good. With Ping, primary up and secondary down gives
                            ' FailoverCritical.
                            If (Item.TestMethod = Enums.TestMethods.Ping) Then
                                If (SecIsDone) Then

                                    'check secondary, based on response
                                    ReturnResult = If(SecIsGood, Enums.TestResults.Good, Enums.TestResults.FailoverCritical)

                                End If
                            Else
                                '"good"
                                ReturnResult = Enums.TestResults.Good
                            End If

                        ElseIf (SecIsDone) Then

                            'secondary good = failover active, else down
                            ReturnResult = If(SecIsGood, Enums.TestResults.FailoverActive, Enums.TestResults.Down)

                        End If

                    End If

                End If
                'End check of Redundant

            End If

            Return ReturnResult

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

            'sanity check - should return down if there is an error
            Return Enums.TestResults.Down

        End Try


    End Function

    '****************************************************
    'Name: PerformItemTest
    'Inputs:        Item - Item to be tested
    '               ThreadIndex - active thread index
    'Outputs:       typResult - structure containing test results for single item
    'Description:   Perform the Item test
    'Revision History:
    '*****************************************************
    Private Function PerformItemTest( _
        ByRef Item As DataItems.TestServer, _
        ByRef ThreadIndex As Integer _
        ) As ResultParams

        Dim TimeoutMS As Integer
        Dim FailoverItem As DataItems.TestServer
        Dim newStatus As Enums.TestStates
        Dim origParams As ResultParams = Nothing
        Dim failoverParams As ResultParams = Nothing
        Dim finalParams As New ResultParams(Enums.TestResults.Down)

        Try


            finalParams.ItemID = Item.ItemID
            ' Disabled items return before the delay and before any network traffic.
            If (Item.Disabled) Then
                'move out of list of items to test
                finalParams.Result = Enums.TestResults.Disabled
                Return finalParams
            End If

            DelayBeforeItemTest(Item, ThreadIndex)

            'do intial attempt with failover param, then do all others at standard
            'send the appropriate value to the perform method
            For passCnt As Integer = 1 To 2

                ' Pass 1 turns the configured device timeout from seconds into milliseconds. Pass
                ' 2 always uses 3000 ms. With DeviceTimeout 2, pass 1 waits 2000 ms and pass 2
                ' waits 3000 ms, before the buffer each test method adds.
                TimeoutMS = If(passCnt = 1, (m_ControlValues.DeviceTimeout * FAILOVER_TIMEOUT_BUFFER), 3000)

                'perform the test
                Select Case Item.TestMethod

                    Case Enums.TestMethods.Ping, Enums.TestMethods.BiDirectionalPing
                        origParams = PerformPingTest(TimeoutMS, Item)

                    Case Enums.TestMethods.WebRequest
                        origParams = PerformWebTest(TimeoutMS, Item)

                    Case Enums.TestMethods.StatusMonitor
                        origParams = PerformStatusMonitorTest(TimeoutMS, Item)

                    Case Enums.TestMethods.ExtSuper
                        origParams = PerformExtSuperTest(TimeoutMS, Item)

                    Case Else
                        ' An item with no known test method leaves the loop with the initial Down
                        ' result.
                        Exit For

                End Select

                ' A redundant web test that reports Good is checked again by pinging the secondary
                ' address alone. The ping uses a single-type clone, so the original item is not
                ' changed. If that ping is not Good, the result drops to FailoverCritical and is
                ' then retried like any other failover result.
                If Item.ItemType = Enums.TestTypes.Redundant AndAlso _
                   Item.TestMethod = Enums.TestMethods.WebRequest AndAlso _
                   origParams.Result = Enums.TestResults.Good Then

                    If (m_Stopped) Then
                        ' Result 0 is not in the retry list, so a stop here ends the passes with
                        ' no decision. TestItemComplete does not record results while stopped.
                        origParams.Result = 0
                    Else
                        'clone the item for the failover
                        FailoverItem = CType(Item.Clone, DataItems.TestServer)
                        FailoverItem.ItemType = Enums.TestTypes.Single
                        FailoverItem.TestMethod = Enums.TestMethods.Ping
                        FailoverItem.PrimaryIP = FailoverItem.SecondaryIP
                        FailoverItem.SecondaryIP = ""
                        FailoverItem.VirtualIP = ""

                        If PerformPingTest(TimeoutMS, FailoverItem).Result <> Enums.TestResults.Good Then
                            origParams.Result = Enums.TestResults.FailoverCritical
                        End If
                    End If
                End If

                If Not TestResultNeedsRetry(origParams.Result) Then

                    'no retry - pass the first result back
                    finalParams = origParams
                    Exit For
                End If

                'check for another pass
                If (passCnt = 1) Then

                    'just completed the failover pass - save the first result
                    failoverParams = origParams

                Else

                    'completed the second pass
                    Dim failoverStatus As Enums.TestStates = DataItems.TestBase.GetStatusFromResult(failoverParams.Result)
                    newStatus = DataItems.TestBase.GetStatusFromResult(origParams.Result)

                    ' When neither pass alone decides, a Down from either pass wins, and otherwise
                    ' the first pass is kept. Pass 1 FailoverActive with pass 2 Down gives Down.
                    ' Pass 1 FailoverCritical with pass 2 FailoverActive keeps FailoverCritical.
                    If (failoverStatus = Enums.TestStates.Down) Then
                        'the failover pass was down - keep that result
                        finalParams = failoverParams

                    ElseIf (newStatus = Enums.TestStates.Down) Then
                        'the second pass was down but the failover was not - keep the second result
                        finalParams = origParams

                    Else
                        'neither pass was down
                        finalParams = failoverParams
                    End If

                End If


            Next

            Return finalParams

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

            'return any result item available
            Return finalParams

        End Try


    End Function

    '****************************************************
    'Name: TestResultNeedsRetry
    'Inputs:        TestResult - result to check for retry
    'Outputs:       bool - True = needs retry, False=ok as is
    'Description:   Check if a test result needs retry
    'Revision History:
    '*****************************************************
    Private Function TestResultNeedsRetry( _
        ByVal TestResult As Enums.TestResults _
        ) As Boolean

        Try

            Dim Needed As Boolean = False

            Select Case TestResult

                ' Only these four results trigger a second pass. Good, Disabled, Paused, the
                ' parent results and 0 are final.
                Case Enums.TestResults.Down, Enums.TestResults.FailoverActive, _
                       Enums.TestResults.FailoverDown, Enums.TestResults.FailoverCritical
                    Needed = True
                Case Else
                    Needed = False

            End Select

            Return Needed

        Catch ex As Exception

            'on error, we don't need a retry
            Trace.WriteLine(ex.ToString())
            Return False

        End Try

    End Function

#End Region

#Region "Private WEB Test Support Methods"

    '****************************************************
    'Name: AbortWebRequests
    'Inputs:        prms - web requests to abort
    'Outputs:       bool - True=success, False=error
    'Description:   Abort one or more requests
    'Revision History:
    '*****************************************************
    Private Function AbortWebRequests(ByRef prms As List(Of TestParams)) As Boolean

        Dim ReturnStatus As Boolean

        Try

            ReturnStatus = True

            For Each param As TestParams In prms

                Try

                    If (Not param.ItemDone) Then

                        'not done - mark as done and cancel test
                        param.ItemDone = True

                        If param.ItemStarted Then

                            'request has started and ar is populated
                            If (param.ar IsNot Nothing) Then
                                param.WebItem.Abort()
                            End If

                        End If

                    End If


                Catch ex As Exception
                Finally
                End Try

            Next

            Return ReturnStatus

        Catch ex As Exception
            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False
        End Try

    End Function


    '****************************************************
    'Name: BindIPEndPointCallback
    'Inputs:         sp - serverpoint
    '                remoteEndpoint = remote computer
    '               RetryCount - current retry for bind operation
    'Outputs:       IPEndpoint - Endpoint to bind
    'Description:   Evaluate binding request
    'Revision History:
    '*****************************************************
    Private Function BindIPEndPointCallback(ByVal sp As ServicePoint, ByVal remoteEndPoint As IPEndPoint, ByVal retryCount As Integer) As IPEndPoint

        Dim ReturnEndpoint As IPEndPoint
        Dim ipAddress As IPAddress = Nothing
        Dim localAddress As IPEndPoint = Nothing
        Dim tmpIP As String

        Try
            tmpIP = Me.LocalIP

            ' A blank or unparseable LocalIP falls back to any local address.
            If Not String.IsNullOrWhiteSpace(tmpIP) AndAlso Not IPAddress.TryParse(tmpIP, ipAddress) Then
                ipAddress = Nothing
            End If

            If (ipAddress Is Nothing) Then
                ipAddress = IPAddress.Any
            End If

            ' Retries 0 to 2 bind to the configured local address on an ephemeral port (0). Retry
            ' 3 falls back to any local address. Later retries return Nothing.
            If (retryCount < WEB_BIND_RETRY_COUNT) Then

                localAddress = New IPEndPoint(ipAddress, 0)

            ElseIf (retryCount = WEB_BIND_RETRY_COUNT) Then

                localAddress = New IPEndPoint(IPAddress.Any, 0)

            Else
                'stop retries
                localAddress = Nothing

            End If

            ReturnEndpoint = localAddress

        Catch ex As Exception
            ReturnEndpoint = Nothing
        End Try

        Return ReturnEndpoint

    End Function

    '****************************************************
    'Name: EndWebRequest
    'Inputs:        prms - test param list
    '               Index - index of the param item to end
    'Outputs:       bool - True = success, False = error
    'Description:   End a web request and store its result
    ' 
    'Revision History:
    '*****************************************************
    Private Function EndWebRequest(ByRef prms As List(Of TestParams), ByVal Index As Integer) As Boolean

        Dim ReturnStatus As Boolean

        Try

            ReturnStatus = True

            If (Index < 0 Or Index >= prms.Count) Then
                ReturnStatus = False
            Else

                ' The request is marked done before EndGetResponse runs. A request that throws,
                ' including one that gets an HTTP error status, therefore counts as finished and
                ' failed.
                prms(Index).ItemDone = True

                Try

                    Dim ar As IAsyncResult = prms(Index).ar

                    If (ar IsNot Nothing) Then

                        Dim hresp As HttpWebResponse = _
                            CType(prms(Index).WebItem.EndGetResponse(ar), HttpWebResponse)

                        ' Redirects are followed, and only a final 200 counts as good. Any other
                        ' status leaves the address down.
                        If hresp.StatusCode = HttpStatusCode.OK Then
                            'good result
                            prms(Index).ItemResult = True
                        End If
                        hresp.Close()

                    End If

                Catch ex As Exception
                End Try


            End If

            Return ReturnStatus

        Catch ex As Exception

            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False

        End Try


    End Function

    '****************************************************
    'Name: GetActiveWebParamHandles
    'Inputs:        prms - active web requests to scan
    '               ActiveHandles = responses array that can be passed to waitany
    'Outputs:       bool - true=success
    'Description:   Get the wait handles of the active web requests
    ' 
    'Revision History:
    '*****************************************************
    Private Function GetActiveWebParamHandles(ByRef prms As List(Of TestParams), _
                                              ByRef ActiveHandles As List(Of WaitHandle) _
                                              ) As Boolean

        Dim ReturnStatus As Boolean

        Try

            ReturnStatus = True

            ActiveHandles = New List(Of WaitHandle)
            ActiveHandles.Add(m_StopSignal)

            For Each param As TestParams In prms

                If param.ItemStarted AndAlso param.ar IsNot Nothing AndAlso Not param.ItemDone Then
                    ActiveHandles.Add(param.ar.AsyncWaitHandle)
                End If

            Next


            Return ReturnStatus

        Catch ex As Exception

            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False

        End Try

    End Function

    '****************************************************
    'Name: GetWebParamIndexFromHandle
    'Inputs:        prms - web param list
    '               CurrHandle = handle to lookup
    'Outputs:       index, -1 if not found
    'Description:   Get handle index from the list
    ' 
    'Revision History:
    '*****************************************************
    Private Function GetWebParamIndexFromHandle(ByRef prms As List(Of TestParams), _
                                              ByRef CurrHandle As WaitHandle _
                                              ) As Integer

        Dim ReturnIndex As Integer

        Try

            ReturnIndex = -1

            For i As Integer = 0 To prms.Count - 1

                If (prms(i).ItemStarted AndAlso prms(i).ar IsNot Nothing AndAlso _
                    Object.ReferenceEquals(prms(i).ar.AsyncWaitHandle, CurrHandle)) Then
                    ReturnIndex = i
                    Exit For
                End If

            Next

            Return ReturnIndex

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())
            Return -1

        End Try

    End Function

    '****************************************************
    'Name: PerformWebTest
    'Inputs:        TimeoutMS - input timeout
    '               Item - Item to be tested
    'Outputs:       typResult - structure containing test results for single item
    'Description:   Perform the Web test
    ' 
    'Revision History:
    '*****************************************************
    Private Function PerformWebTest( _
        ByVal TimeoutMS As Integer, _
        ByVal Item As DataItems.TestServer _
        ) As ResultParams

        'final timeout related items
        Dim MainTimeout As Integer
        Dim UsedTimeout As Integer
        Dim UsedIndex As Integer
        Dim UsedStatus As Enums.TestResults
        Dim WaitStatus As Integer
        Dim Expired As Boolean
        Dim ListParams As List(Of TestParams) = Nothing
        Dim ActiveHandles As List(Of WaitHandle) = Nothing
        Dim ActiveArray() As WaitHandle
        Dim TestTimer As Stopwatch
        Dim ReturnParams As ResultParams = New ResultParams(Enums.TestResults.Down)

        Try

            ReturnParams.ItemID = Item.ItemID

            'setup the timeout
            If Item.ItemType = Enums.TestTypes.Redundant Then
                ' The overall wait is the request timeout plus a buffer: 1000 ms for redundant
                ' items and 200 ms for single items. With 2000 ms this gives 3000 or 2200 ms.
                MainTimeout = TimeoutMS + (FAILOVER_TIMEOUT_BUFFER)
            Else
                MainTimeout = TimeoutMS + (SINGLE_TIMEOUT_BUFFER)
            End If

            'perform the webrequest
            If (BuildTestParams(Item, ListParams)) AndAlso (Not m_Stopped) Then

                'make sure the test can start
                If (StartWebRequests(ListParams)) Then

                    'setup and start monitoring timeout
                    TestTimer = New Stopwatch
                    TestTimer.Start()

                    'keep on looping until an initial good result or a total timeout

                    'PURPOSE          ADDR TYPE
                    'SINGLE           PRIMARY
                    'FAILOVER SINGLE  PRIMARY
                    '                 SECONDARY
                    'REDUNDANT        PRIMARY
                    '                 SECONDARY
                    'FAILOVER RED     PRIMARY
                    '                 SECONDARY
                    '                 VIRTUAL


                    Do Until Expired

                        'get current handles to monitor
                        If (Not GetActiveWebParamHandles(ListParams, ActiveHandles)) Then
                            Expired = True
                        ElseIf (ActiveHandles.Count <= 1) Then
                            Expired = True
                        Else

                            ActiveArray = ActiveHandles.ToArray
                            ' The remaining time is recomputed on every pass, so MainTimeout
                            ' bounds the whole loop rather than each single wait.
                            UsedTimeout = CInt(MainTimeout - TestTimer.ElapsedMilliseconds)

                            If (UsedTimeout <= 0) Then
                                'timed out
                                Expired = True
                            Else

                                ' WaitAny returns the lowest signaled index, so a stop at index 0
                                ' wins over a request that completed at the same moment.
                                WaitStatus = WaitHandle.WaitAny(ActiveArray, UsedTimeout)

                                If (WaitStatus = WaitHandle.WaitTimeout Or WaitStatus = STOP_WAIT_INDEX) Then
                                    'stop requested or timeout fired
                                    Expired = True
                                Else

                                    ' An index in ActiveArray is not an index in ListParams,
                                    ' because finished requests are left out of the array. The
                                    ' handle is matched by reference instead. A lookup result of
                                    ' -1 makes EndWebRequest fail, and the loop expires.
                                    UsedIndex = GetWebParamIndexFromHandle(ListParams, _
                                                                            ActiveArray(WaitStatus))

                                    If (Not EndWebRequest(ListParams, UsedIndex)) Then
                                        Expired = True
                                    End If

                                End If

                            End If

                        End If

                        If (Expired) Then
                            ' Aborting marks every unfinished request done with ItemResult False,
                            ' so the result below can be decided instead of staying 0.
                            AbortWebRequests(ListParams)
                        End If

                        ' This is evaluated after each completed request, so a deciding answer
                        ' ends the test without waiting for the other addresses.
                        UsedStatus = GetResultFromStandardTestParams(ListParams, Item)

                        If (UsedStatus <> 0) Then
                            'abort pending requests once result is returned
                            Expired = True
                            ReturnParams.Result = UsedStatus
                            AbortWebRequests(ListParams)
                        End If

                    Loop

                    'end monitoring timeout

                End If

            End If

            Return ReturnParams

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

            Return ReturnParams

        End Try

    End Function

    '****************************************************
    'Name: StartWebRequests
    'Inputs:        prms - web requests to start
    'Outputs:       bool - True=success, False=error
    'Description:   Start one or more web requests
    'Revision History:
    '*****************************************************
    Private Function StartWebRequests(ByRef prms As List(Of TestParams)) As Boolean

        Dim ReturnStatus As Boolean

        Try

            ReturnStatus = True

            For Each param As TestParams In prms
                Try

                    If (m_Stopped) Then
                        ReturnStatus = False
                    Else
                        If (ReturnStatus) Then
                            ' No callback is given. Completion is detected through
                            ' ar.AsyncWaitHandle in PerformWebTest.
                            param.ar = param.WebItem.BeginGetResponse(Nothing, Nothing)
                            param.ItemStarted = True
                        End If
                    End If

                Catch ex As Exception
                    ReturnStatus = False
                    Exit For
                Finally
                End Try

            Next

            Return ReturnStatus

        Catch ex As Exception
            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False
        Finally
            ' If any request fails to start, the ones already started are aborted, so the caller
            ' never waits on a partial set.
            If (Not ReturnStatus) Then
                AbortWebRequests(prms)
            End If
        End Try

    End Function

    '****************************************************
    'Name: ValidateCertificate
    'Inputs:        standard certificate validation parameters
    'Outputs:       bool - True = accept the certificate
    'Description:   Validate webserver certificate
    ' 
    'Revision History:
    '*****************************************************
    Private Function ValidateCertificate( _
        ByVal sender As Object, _
        ByVal certificate As X509Certificate, _
        ByVal chain As X509Chain, _
        ByVal sslPolicyErrors As SslPolicyErrors _
        ) As Boolean

        ' A certificate is accepted only when there are no policy errors.
        Return (sslPolicyErrors = SslPolicyErrors.None)

    End Function

#End Region

#Region "Private PING Test Support Methods"

    '****************************************************
    'Name: AbortPingRequests
    'Inputs:        prms - ping requests to abort
    'Outputs:       bool - True=success, False=error
    'Description:   Abort one or more requests
    'Revision History:
    '*****************************************************
    Private Function AbortPingRequests(ByRef prms As List(Of TestParams)) As Boolean

        Dim ReturnStatus As Boolean

        Try

            ReturnStatus = True

            For Each param As TestParams In prms

                Try

                    SyncLock (param.ItemLock)

                        ' ItemLock together with ItemDone makes sure exactly one of the completion
                        ' callback or the abort finishes each request and disposes its Ping.
                        If (Not param.ItemDone) Then
                            param.ItemDone = True

                            If param.ItemStarted Then
                                param.PingItem.SendAsyncCancel()
                            End If
                            param.PingItem.Dispose()
                        End If

                    End SyncLock

                Catch ex As Exception
                Finally
                End Try

            Next

            Return ReturnStatus

        Catch ex As Exception
            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False
        End Try

    End Function

    '****************************************************
    'Name: GetActivePingParamHandles
    'Inputs:        prms - active ping requests to scan
    '               ActiveHandles = responses array that can be passed to waitany
    'Outputs:       bool - true=success
    'Description:   Get the wait handles of the active ping requests
    ' 
    'Revision History:
    '*****************************************************
    Private Function GetActivePingParamHandles(ByRef prms As List(Of TestParams), _
                                              ByRef ActiveHandles As List(Of WaitHandle) _
                                              ) As Boolean

        Dim ReturnStatus As Boolean

        Try

            ReturnStatus = True

            ActiveHandles = New List(Of WaitHandle)
            ActiveHandles.Add(m_StopSignal)

            For Each param As TestParams In prms

                SyncLock (param.ItemLock)

                    ' Only started and unfinished requests are waited on. Signals left set on
                    ' finished ones are never looked at.
                    If param.ItemStarted AndAlso Not param.ItemDone Then
                        ActiveHandles.Add(param.WaitSignal)
                    End If

                End SyncLock

            Next

            Return ReturnStatus

        Catch ex As Exception

            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False

        End Try

    End Function

    '****************************************************
    'Name: PerformPingTest
    'Inputs:        TimeoutMS - input timeout
    '               Item - Item to be tested
    'Outputs:       typResult - structure containing test results for single item
    'Description:   Perform the Ping test
    '               
    'Revision History:
    '*****************************************************
    Private Function PerformPingTest( _
       ByVal TimeoutMS As Integer, _
       ByVal Item As TestServer _
       ) As ResultParams

        'final timeout related items
        Dim MainTimeout As Integer
        Dim UsedTimeout As Integer
        Dim UsedStatus As Enums.TestResults
        Dim WaitStatus As Integer
        Dim Expired As Boolean
        Dim ListParams As List(Of TestParams) = Nothing
        Dim ActiveHandles As List(Of WaitHandle) = Nothing
        Dim ActiveArray() As WaitHandle
        Dim TestTimer As Stopwatch
        Dim ReturnParams As ResultParams = New ResultParams(Enums.TestResults.Down)

        Try

            ReturnParams.ItemID = Item.ItemID

            'setup the timeout
            If Item.ItemType = Enums.TestTypes.Redundant Then
                MainTimeout = TimeoutMS + (FAILOVER_TIMEOUT_BUFFER)
            Else
                MainTimeout = TimeoutMS + (SINGLE_TIMEOUT_BUFFER)
            End If

            'perform the pingrequest
            If (BuildTestParams(Item, ListParams)) AndAlso (Not m_Stopped) Then

                'make sure the test can start
                If (StartPingRequests(TimeoutMS, ListParams)) Then

                    'setup and start monitoring timeout
                    TestTimer = New Stopwatch
                    TestTimer.Start()

                    'keep on looping until an initial good result or a total timeout
                    Do Until Expired

                        'get current handles to monitor
                        If (Not GetActivePingParamHandles(ListParams, ActiveHandles)) Then
                            Expired = True
                        ElseIf (ActiveHandles.Count <= 1) Then
                            Expired = True
                        Else

                            ActiveArray = ActiveHandles.ToArray
                            UsedTimeout = CInt(MainTimeout - TestTimer.ElapsedMilliseconds)
                            If (UsedTimeout <= 0) Then
                                'timed out
                                Expired = True
                            Else

                                ' The ping loop does not work out which request finished. The
                                ' callback records each result itself, so the result is simply
                                ' recomputed after every wake.
                                WaitStatus = WaitHandle.WaitAny(ActiveArray, UsedTimeout)

                                If (WaitStatus = WaitHandle.WaitTimeout Or WaitStatus = STOP_WAIT_INDEX) Then
                                    'stop requested or timeout fired
                                    Expired = True
                                End If

                            End If

                        End If

                        If (Expired) Then
                            AbortPingRequests(ListParams)
                        End If

                        UsedStatus = GetResultFromStandardTestParams(ListParams, Item)

                        If (UsedStatus <> 0) Then
                            'abort pending requests once result is returned
                            Expired = True
                            ReturnParams.Result = UsedStatus
                            AbortPingRequests(ListParams)
                        End If

                    Loop

                    'end monitoring timeout

                End If

            End If

            Return ReturnParams

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

            Return ReturnParams

        Finally

            If (ListParams IsNot Nothing) Then
                For Each param As TestParams In ListParams
                    If (param.WaitSignal IsNot Nothing) Then
                        param.WaitSignal.Close()
                    End If
                Next
            End If

        End Try

    End Function

    '****************************************************
    'Name: PingCompletedCallback
    'Inputs:        sender - object that generated the request
    '               e - ping completion arguments (UserState = test params)
    'Outputs:       n/a
    'Description:   Evaluate Ping response
    ' 
    'Revision History
    '*****************************************************
    Private Sub PingCompletedCallback(ByVal sender As Object, ByVal e As PingCompletedEventArgs)


        'types of failures are:

        'abort (cancelled) callback 
        'exception in response (some form of exception is populated in the error object)
        'bad status code (returned with reply object)

        Try
            ' The whole check runs under the param's lock, so an abort cannot dispose the Ping
            ' partway through reading its result.
            SyncLock CType(e.UserState, TestParams).ItemLock
                'check if test is already completed 
                If (Not CType(e.UserState, TestParams).ItemDone) Then

                    CType(e.UserState, TestParams).ItemDone = True

                    'check for result
                    If Not e.Cancelled And e.Error Is Nothing AndAlso _
                       e.Reply.Status = IPStatus.Success Then

                        'good response
                        CType(e.UserState, TestParams).ItemResult = True
                    End If
                    DirectCast(sender, IDisposable).Dispose()
                End If
            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        Finally
            Try
                ' The signal is set in Finally even when the result could not be read, so the
                ' waiting loop always wakes.
                CType(e.UserState, TestParams).WaitSignal.Set()
            Catch ex As Exception
            End Try

        End Try


    End Sub

    '****************************************************
    'Name: StartPingRequests
    'Inputs:        Params - ping requests to start
    '               TimeoutMS - input timeout
    'Outputs:       bool - True=success, False=error
    'Description:   Start one or more ping requests
    'Revision History:
    '*****************************************************
    Private Function StartPingRequests( _
        ByVal TimeoutMS As Integer, _
        ByRef prms As List(Of TestParams) _
        ) As Boolean

        Dim ReturnStatus As Boolean

        Try

            ReturnStatus = True

            ' The ping payload is the application title without spaces, encoded as ASCII.
            Dim tagStr As String = My.Application.Info.Title
            tagStr = Replace(tagStr, " ", "")
            Dim buffer() As Byte = Text.Encoding.ASCII.GetBytes(tagStr)

            For Each param As TestParams In prms

                Try

                    If (ReturnStatus) Then

                        SyncLock (param.ItemLock)
                            If (m_Stopped) Then
                                ReturnStatus = False
                            Else
                                ' Parse cannot fail here, because BuildTestParams already checked
                                ' this address with TryParse.
                                Dim addr As IPAddress = IPAddress.Parse(param.IPAddr)
                                AddHandler param.PingItem.PingCompleted, AddressOf PingCompletedCallback
                                ' The param is passed as UserState, so the callback finds its own
                                ' lock, flags and signal.
                                param.PingItem.SendAsync(addr, TimeoutMS, buffer, param)
                                param.ItemStarted = True
                            End If
                        End SyncLock

                    End If

                Catch ex As Exception
                    ReturnStatus = False
                    Exit For
                Finally
                End Try

            Next

            Return ReturnStatus

        Catch ex As Exception
            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False
        Finally
            If (Not ReturnStatus) Then
                AbortPingRequests(prms)
            End If
        End Try

    End Function

#End Region

#Region "Private STATUSMONITOR Test Support Methods"

    '****************************************************
    'Name: GetResultFromStatusMonitorParams
    'Inputs:        MonitorParams - STATUSMONITOR data object
    'Outputs:       state 
    'Description:   Gets the state from a STATUSMONITOR parameter set
    '               
    'Revision History:
    '*****************************************************
    Private Function GetResultFromStatusMonitorParams( _
    ByVal MonitorParams As MonitorResponse _
    ) As Enums.TestResults

        Try

            Dim Result As Enums.TestResults = Enums.TestResults.Down

            If MonitorParams IsNot Nothing Then

                ' Paused takes precedence over MainState. A missing response gives Down, and
                ' unlisted states give Unknown.
                If MonitorParams.Paused Then
                    Result = Enums.TestResults.Paused

                Else
                    Select Case MonitorParams.MainState

                        Case Enums.TestStates.Disabled
                            Result = Enums.TestResults.ParentDisabled
                        Case Enums.TestStates.Good
                            Result = Enums.TestResults.Good
                        Case Enums.TestStates.Down
                            Result = Enums.TestResults.ParentDown
                        Case Enums.TestStates.Failover
                            Result = Enums.TestResults.ParentFailover
                        Case Enums.TestStates.FailoverCritical
                            Result = Enums.TestResults.ParentCritical
                        Case Enums.TestStates.Unknown
                            Result = Enums.TestResults.ParentUnknown
                        Case Else
                            Result = Enums.TestResults.Unknown
                    End Select
                End If

            End If

            Return Result

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            Return Enums.TestResults.Down
        End Try


    End Function

    '****************************************************
    'Name: PerformStatusMonitorTest
    'Inputs:        Item - Item to be tested
    '               TimeoutMS - input timeout
    'Outputs:       typResult - structure containing test results for single item
    'Description:   Perform the STATUSMONITOR test
    ' 
    'Revision History:
    '*****************************************************
    Private Function PerformStatusMonitorTest( _
        ByVal TimeoutMS As Integer, _
        ByVal Item As DataItems.TestServer _
        ) As ResultParams

        Dim UsedPrms As TestParams = Nothing
        Dim BuiltPrms As List(Of TestParams) = Nothing
        Dim TxResult As MonitorResponse = Nothing
        Dim RetValue As New ResultParams(Enums.TestResults.Down)

        Try

            RetValue.ItemID = Item.ItemID

            'make sure device item is populated
            'make sure device is not stopping
            'only one primary test for this type
            If (BuildTestParams(Item, BuiltPrms)) AndAlso (Not m_Stopped) And (BuiltPrms.Count = 1) Then

                ' This test needs exactly one address. Single items qualify. A redundant item
                ' whose method allows failover builds three addresses and stays Down.
                UsedPrms = BuiltPrms(0)

                'have created the params to send data - send the request
                If (StartStatusMonitorTest(TimeoutMS, UsedPrms)) Then

                    'wait for the device response or stop signal
                    WaitForUDPBasedTest(TimeoutMS, UsedPrms)

                    'get data
                    UsedPrms.ItemResult = m_UDPManager.EndSendMonitorRequest(UsedPrms.ar, TxResult)
                    UsedPrms.AbortSignal.Close()
                    ' End is called whether the wait completed or not. After a timeout or stop,
                    ' the abort signal has already been raised. ItemResult False leaves the result
                    ' at Down.
                    UsedPrms.ItemDone = True

                    'end request
                    If (UsedPrms.ItemResult) Then

                        RetValue.Result = GetResultFromStatusMonitorParams(TxResult)
                        RetValue.MonitorParams = TxResult

                    End If

                End If

            End If

            Return RetValue

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

            Return RetValue

        End Try

    End Function

    '****************************************************
    'Name: StartStatusMonitorTest
    'Inputs:        TimeoutMS - input timeout
    '               Params - STATUSMONITOR parameter populated for the address
    'Outputs:       bool - True = success, False = timeout/error
    'Description:   Perform STATUSMONITOR to StatusMonitor test
    ' 
    'Revision History:
    '*****************************************************
    Private Function StartStatusMonitorTest( _
        ByVal TimeoutMS As Integer, _
        ByRef Params As TestParams _
        ) As Boolean

        Dim ReturnStatus As Boolean
        Dim SendPrms As UDPManager.SendArguments

        Try

            ReturnStatus = True

            If (m_Stopped) Then
                ReturnStatus = False
            Else
                SendPrms = New UDPManager.SendArguments(Params.IPAddr, _
                    Params.Port, TimeoutMS, Params.AbortSignal)
                Params.ar = m_UDPManager.BeginSendMonitorRequest(SendPrms)
                If (Params.ar Is Nothing) Then
                    ReturnStatus = False
                Else
                    Params.ItemStarted = True
                End If
            End If

            Return ReturnStatus

        Catch ex As Exception
            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False
        End Try

    End Function

    '****************************************************
    'Name: WaitForUDPBasedTest
    'Inputs:        TimeoutMS - input timeout
    '               Params - item populated for the address
    ' Outputs:      bool - true=success
    'Description:   Wait for the test to complete
    '
    'Revision History:
    '*****************************************************
    Private Function WaitForUDPBasedTest( _
            ByVal TimeoutMS As Integer, _
            ByRef Params As TestParams _
        ) As Boolean

        Dim ReturnStatus As Boolean

        Try

            ReturnStatus = False

            Dim ActiveHandles As List(Of WaitHandle) = New List(Of WaitHandle) From {m_StopSignal, Params.ar.AsyncWaitHandle}

            ' Index 0 is the stop signal and index 1 is the request. A stop, or no reply within
            ' TimeoutMS + 200 ms (2200 ms for 2000), raises the abort signal.
            If WaitHandle.WaitAny(ActiveHandles.ToArray, TimeoutMS + SINGLE_TIMEOUT_BUFFER) = 1 Then
                'test is done
                ReturnStatus = True
            Else
                'send abort signal
                Params.AbortSignal.Set()
            End If

            Return ReturnStatus

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            Return ReturnStatus
        End Try


    End Function

#End Region

#Region "Private EXTSUPER Test Support Methods"

    '****************************************************
    'Name: AllExtSuperWereCleared
    'Inputs:        ClearFlags - flags for clear operation that has produced the current state
    '               ResultItem - the last result item from the clear
    'Outputs:       bool - returns true if all items selected were cleared
    'Description:   Check if the extsuper paramaters indicate that all selected
    '               items were cleared
    ' 
    'Revision History:
    '*****************************************************
    Private Function AllExtSuperWereCleared( _
        ByVal ClearFlags As List(Of Boolean), _
        ByVal ResultItem As DataItems.TestServer _
        ) As Boolean

        Dim ReturnFlag As Boolean

        Try

            Dim Cnt As Integer = Nothing
            ReturnFlag = False

            ' With no flags, no result item or no inputs, the result is False.
            If (ClearFlags IsNot Nothing) Then
                Cnt = ClearFlags.Count
            End If

            If (Cnt > 0) And (ResultItem IsNot Nothing) AndAlso _
            (ResultItem.ExtSuperParams IsNot Nothing) Then

                'flags and result item exist - loop through the results item collection
                Dim FailChk As Boolean = Nothing
                Dim ExtSuperInputs As System.Collections.Generic.List(Of DataItems.ExtSuperItem)
                ExtSuperInputs = ResultItem.ExtSuperParams.Items

                If ExtSuperInputs IsNot Nothing AndAlso ExtSuperInputs.Count > 0 Then

                    For i As Integer = 0 To ExtSuperInputs.Count - 1

                        ' Only inputs whose flag is set are checked. Flags past the end of the
                        ' input list are ignored, and inputs past the end of the flag list count
                        ' as not requested. With flags {True, False}, input 0 clean and input 1
                        ' with FailCount 3, the result is True.
                        If i < Cnt AndAlso ClearFlags(i) Then
                            'potential clear of this flag - test it (it is selected for clear)
                            If (ExtSuperInputs(i).FailCount > 0) OrElse _
                               ExtSuperInputs(i).HasErrorStatus Then
                                FailChk = True
                                Exit For
                            End If
                        End If

                        'if the clearflag was set, then this check should have succeeded
                        'if not, don't worry about it
                    Next

                    If Not FailChk Then
                        ReturnFlag = True
                    End If

                End If


            End If

            Return ReturnFlag

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            Return ReturnFlag
        End Try

    End Function

    '****************************************************
    'Name: GetResultFromExtSuperParams
    'Inputs:        extsuper parameter
    'Outputs:       result state
    'Description:   Get the standard result from the extsuper parameters
    'Revision History:
    '*****************************************************
    Private Function GetResultFromExtSuperParams( _
        ByVal params As DataItems.ExtSuperResponse _
        ) As Enums.TestResults

        Try

            Dim ReturnResult As Enums.TestResults

            Dim DisabledCount As Integer = Nothing
            Dim GoodCount As Integer = Nothing
            Dim ActiveCount As Integer = Nothing
            Dim DownCount As Integer = Nothing
            Dim UnknownCount As Integer = Nothing

            ReturnResult = Enums.TestResults.Down

            If ((params IsNot Nothing) AndAlso (params.Items IsNot Nothing)) Then

                ' An empty input list gives NoParent. A missing response or list gives Down.
                If params.Items.Count = 0 Then
                    ReturnResult = Enums.TestResults.NoParent
                Else

                    For Each Item As ExtSuperItem In params.Items

                        Select Case Item.Status

                            Case ExtSuperItem.InputStates.Off
                                DisabledCount += 1
                            Case ExtSuperItem.InputStates.Good
                                GoodCount += 1
                            Case ExtSuperItem.InputStates.Active
                                ActiveCount += 1
                            Case ExtSuperItem.InputStates.Down
                                DownCount += 1
                            Case Else
                                UnknownCount += 1

                        End Select

                    Next

                    ' Priority runs Active, then Down, then Unknown, then Good. One Good and one
                    ' Down input gives ParentDown. Inputs that are all Off give NoParent.
                    If ActiveCount > 0 Then
                        ReturnResult = Enums.TestResults.ParentFailover
                    ElseIf DownCount > 0 Then
                        ReturnResult = Enums.TestResults.ParentDown
                    ElseIf UnknownCount > 0 Then
                        ReturnResult = Enums.TestResults.Unknown
                    ElseIf GoodCount > 0 Then
                        ReturnResult = Enums.TestResults.Good
                    Else
                        ReturnResult = Enums.TestResults.NoParent
                    End If

                End If

            End If

            Return ReturnResult

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
            Return Enums.TestResults.Down
        End Try

    End Function

    '****************************************************
    'Name: PerformExtSuperClear
    'Inputs:        requestID - request identifier
    '               ItemID - Item for which to clear extsuper settings
    '               ClearFlags - settings to be cleared
    'Outputs:       state result for the request
    'Description:   Perform the immediate clear operation
    '               
    'Revision History:
    '*****************************************************
    Public Function PerformExtSuperClear(ByVal RequestID As String, ByVal ItemID As String, ByVal ClearFlags As List(Of Boolean)) As DataItems.TestStateResult(Of DataItems.TestServer)

        Dim ReturnResult As DataItems.TestStateResult(Of DataItems.TestServer) = Nothing
        Dim ResultParams As ExtSuperResponse = Nothing
        Dim ActionItem As TestServer
        Dim LogStr As String
        Dim TestRes As ResultParams
        Dim DoneEvent As ManualResetEvent = Nothing
        Dim SendParams As UDPManager.SendArguments

        Try

            ActionItem = m_State.GetItem(ItemID)

            ' A clear is sent only for methods that allow extsuper params. It goes to the primary
            ' address alone, with a 5000 ms timeout.
            If (ActionItem IsNot Nothing AndAlso DataItems.TestBase.MethodAllowsExtSuperParams(ActionItem.TestMethod)) Then
                'clear is ONLY valid for extsuper tests
                'get signal
                DoneEvent = New ManualResetEvent(False)
                SendParams = New UDPManager.SendArguments(ActionItem.PrimaryIP, ActionItem.Port, CLEAR_TIMEOUT, DoneEvent)

                If Not m_Stopped Then

                    LogStr = "CLEAR : " & ActionItem.Title & " - (" & _
                             ActionItem.PrimaryIP & ") - " & "Clear requested by user"
                    Common.RaiseLog(Me, New LogEventArgs(Enums.LogLevels.Information, LogStr))

                    ' The response is used only when the send succeeds and a response object came
                    ' back. Otherwise the default result is returned.
                    If (m_UDPManager.SendExtSuperClear(SendParams, ClearFlags, ResultParams)) And ResultParams IsNot Nothing Then

                        TestRes = New ResultParams(ItemID)
                        TestRes.ExtSuperParams = ResultParams
                        TestRes.Result = GetResultFromExtSuperParams(ResultParams)

                        ' This runs under the main lock, so this result and a worker's
                        ' TestItemComplete are never finalized at the same time.
                        SyncLock m_MainLock

                            ReturnResult = m_State.FinalizeStandardResult(ActionItem, RequestID, True, TestRes)

                            'finalize standard result
                            If (ReturnResult.Result) Then

                                'check if all requested items were cleared
                                ReturnResult.Result = AllExtSuperWereCleared(ClearFlags, ReturnResult.Item)
                                ' This wakes only the worker slot currently holding this item's
                                ' ID, which ends that worker's pre-test delay early.
                                WakeWorkerThread(ItemID)

                            End If
                        End SyncLock

                    End If
                End If

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)

        Finally

            If (DoneEvent IsNot Nothing) Then
                DoneEvent.Close()
            End If

            ' Callers always get a result object that carries the RequestID, even after an error,
            ' a stop or a refused clear.
            If (ReturnResult Is Nothing) Then
                ReturnResult = New DataItems.TestStateResult(Of DataItems.TestServer)
            End If

            ReturnResult.RequestID = RequestID

        End Try

        Return ReturnResult

    End Function

    '****************************************************
    'Name: PerformExtSuperTest
    'Inputs:        Item - Item to be tested
    '               TimeoutMS - input timeout
    'Outputs:       typResult - structure containing test results for single item
    'Description:   Perform the EXTSUPER test
    ' 
    'Revision History:
    '*****************************************************
    Private Function PerformExtSuperTest( _
        ByVal TimeoutMS As Integer, _
        ByVal Item As DataItems.TestServer _
        ) As ResultParams

        Dim UsedPrms As TestParams = Nothing
        Dim BuiltPrms As List(Of TestParams) = Nothing
        Dim TxResult As ExtSuperResponse = Nothing
        Dim RetValue As New ResultParams(Enums.TestResults.Down)

        Try

            RetValue.ItemID = Item.ItemID

            'make sure device item is populated
            'make sure device is not stopping
            'only one primary test for this type
            If (BuildTestParams(Item, BuiltPrms)) AndAlso (Not m_Stopped) And (BuiltPrms.Count = 1) Then

                UsedPrms = BuiltPrms(0)

                'have created the params to send data - send the request
                If (StartExtSuperTest(TimeoutMS, UsedPrms)) Then

                    'wait for the device response or stop signal
                    WaitForUDPBasedTest(TimeoutMS, UsedPrms)

                    'get data
                    UsedPrms.ItemResult = m_UDPManager.EndExtSuperRequest(UsedPrms.ar, TxResult)
                    UsedPrms.AbortSignal.Close()
                    UsedPrms.ItemDone = True

                    'end request
                    If (UsedPrms.ItemResult) Then

                        RetValue.Result = GetResultFromExtSuperParams(TxResult)
                        RetValue.ExtSuperParams = TxResult

                    End If

                End If

            End If

            Return RetValue

        Catch ex As Exception

            Trace.WriteLine(ex.ToString())

            Return RetValue

        End Try

    End Function

    '****************************************************
    'Name: StartExtSuperTest
    'Inputs:        TimeoutMS - input timeout
    '               Params - EXTSUPER parameter populated for the address
    'Outputs:       bool - True = success, False = timeout/error
    'Description:   Perform EXTSUPER to StatusMonitor test
    ' 
    'Revision History:
    '*****************************************************
    Private Function StartExtSuperTest( _
        ByVal TimeoutMS As Integer, _
        ByRef Params As TestParams _
        ) As Boolean

        Dim ReturnStatus As Boolean
        Dim SendPrms As UDPManager.SendArguments

        Try

            ReturnStatus = True

            If (m_Stopped) Then
                ReturnStatus = False
            Else
                SendPrms = New UDPManager.SendArguments(Params.IPAddr, _
                    Params.Port, TimeoutMS, Params.AbortSignal)
                Params.ar = m_UDPManager.BeginExtSuperRequest(SendPrms)
                If (Params.ar Is Nothing) Then
                    ReturnStatus = False
                Else
                    Params.ItemStarted = True
                End If
            End If

            Return ReturnStatus

        Catch ex As Exception
            ReturnStatus = False
            Trace.WriteLine(ex.ToString())
            Return False
        End Try

    End Function

#End Region

End Class
