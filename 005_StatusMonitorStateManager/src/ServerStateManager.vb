' Builds and holds the server-side monitoring state: collections of test, heartbeat and fire panel
' items, a results queue with its worker thread field, and the signals used to coordinate them.
' The constructor fills every collection and signal, sets up the state and parameter objects, and
' records hashes of both through the state tracker, all under one lock. Read-only properties
' expose the generated IDs, the paused flag, the shared process signal and the system ID. DataFile
' joins DataPath with the local data file name, so DataPath should be set before it is read.
Imports System.IO
Imports System.Threading

Imports MonitorGlobals
Imports MonitorSupport
Imports StatusMonitor.DataItems
Imports StatusMonitor.DBAccess
Imports StatusMonitor.Management
Imports StatusMonitor.Network
Imports StatusMonitor.Settings
Imports StatusMonitor.Support
Imports StatusMonitor.Trackers

Partial Public Class ServerStateManager : Implements IDisposable
       Private Const MAX_RESULTS_NOTIFY As Integer = 20
       Private Const MAX_RESULTS_PROCESS As Integer = 50
       Private Const NUM_BACKUP_EDITS As Integer = 10
       Private Const STOP_TIMEOUT As Integer = 2000

       Private m_AccessToken As String = ""
       Private m_HeartbeatID As String = ""
       Private m_FirePanelID As String = ""
       Private m_EditBackupCount As Integer = 0
       Private m_NetworkReady As Boolean = False
       Private m_ResultsActive As Boolean = False

       ''' <summary>
       ''' Shared lock object; the constructor holds it while building every field, and SystemID
       ''' takes it when reading the tracker.
       ''' </summary>
       Private m_Lock As Object = Nothing
       Private m_Disposed As Boolean = False
       Private m_StopSignal As StopSignal
       ''' <summary>
       ''' Starts unsignaled; an AutoResetEvent lets one waiting thread through per Set and then
       ''' resets itself.
       ''' </summary>
       Private m_ResultsSignal As AutoResetEvent
       ''' <summary>
       ''' Starts unsignaled; unlike the results signal, a ManualResetEvent stays set for every
       ''' waiter until Reset is called.
       ''' </summary>
       Private m_ProcessSignal As ManualResetEvent

       Private m_VAlertAPI As VAlertAPI
       Private m_Settings As ServerSettings

       Private m_ServerState As ServerState
       Private m_ServerParams As ServerParams
       Private m_StateTracker As TrackState

       Private m_FireTests As HashSet(Of String)
       ''' <summary>
       ''' These start as Nothing here but are replaced in New, so they are non-null once
       ''' construction finishes.
       ''' </summary>
       Private m_WorkList As LinkedList(Of String) = Nothing
       Private m_Items As Dictionary(Of String, TestServer) = Nothing
       Private m_HBItems As Dictionary(Of String, NetworkItem) = Nothing
       Private m_FireItems As Dictionary(Of String, NetworkItem) = Nothing

       Private m_ResultsThread As Thread = Nothing
       Private m_ResultsQueue As Queue(Of BaseTestResult) = Nothing

       Private m_DevTypes As Dictionary(Of Integer, DeviceType) = Nothing
       Private m_ImportMethods As Dictionary(Of Integer, ImportMethodData) = Nothing

       ' Events
       Public Event AccessInfoChanged As AccessInfoChangedEventHandler
       Public Event InitialTestsComplete As InitialTestsCompleteEventHandler
       Public Event NetworkAddressChanged As NetworkAddressChangedEventHandler
       Public Event PausedStateChanged As PausedStateChangedEventHandler
       Public Event ProcessNowNeeded As ProcessNowNeededEventHandler
       Public Event RelayStateChanged As RelayStateChangedEventHandler
       Public Event RemoteSettingsChanged As RemoteSettingsChangedEventHandler
       Public Event ServerStateRefreshed As ServerStateRefreshedEventHandler
       Public Event ServerSettingsChanged As ServerSettingsChangedEventHandler

       Public Event FirePanelItemsChanged As FirePanelItemsChangedEventHandler
       Public Event HeartbeatItemsChanged As HeartbeatItemsChangedEventHandler
       Public Event HeartbeatSettingsChanged As HeartbeatSettingsChangedEventHandler
       Public Event TestItemNowRequested As TestItemNowRequestedEventHandler
       Public Event TestResultMultiChanged As TestResultMultiChangedEventHandler
       Public Event TestResultSingleChanged As TestResultSingleChangedEventHandler

       Public Property CryptoPhrase As String = ""
       Public Property DataPath As String = ""
	Public Property MonitorID As String = ""
	Public Property ToolVersion As String = ""

	Public Sub New()
           ' The lock object must exist before the SyncLock below, since locking on Nothing
           ' throws.
           m_Lock = New Object
           SyncLock m_Lock
               m_FireTests = New HashSet(Of String)
               m_WorkList = New LinkedList(Of String)
               m_Items = New Dictionary(Of String, TestServer)
               m_HBItems = New Dictionary(Of String, NetworkItem)
               m_FireItems = New Dictionary(Of String, NetworkItem)
               m_ResultsQueue = New Queue(Of BaseTestResult)
               m_StopSignal = New StopSignal()
               m_ResultsSignal = New AutoResetEvent(False)
               m_ProcessSignal = New ManualResetEvent(False)

               m_ServerState = New ServerState
               ' The handler is attached before the tracker hashes this state, so no
               ' UnknownCountToZero raised after construction is missed.
               AddHandler m_ServerState.UnknownCountToZero, AddressOf HandleUnknownCountToZero
               m_ServerParams = New ServerParams
               ' Defaults are applied before BuildParamsHash below, so the stored hash reflects
               ' the default parameters rather than an empty object.
               m_ServerParams.InitDefaults()

               m_StateTracker = New TrackState(True)
               m_StateTracker.Initialize(8)
               ' The system ID is generated before either hash is built, so the tracker already
               ' has its ID when the hashes are taken.
               m_StateTracker.GenerateSystemID()
               m_StateTracker.BuildStateHash(m_ServerState)
               m_StateTracker.BuildParamsHash(m_ServerParams)

               ' The access token is created once per instance; the heartbeat and fire panel IDs
               ' are then set by their own helpers.
               m_AccessToken = GenerateAccessToken()
               SetNewHeartbeatID()
               SetNewFirePanelID()
           End SyncLock
       End Sub

       Public ReadOnly Property DataFile As String
           Get
               Dim FileName As String = FileManager.GetFileName(FileManager.DataFiles.LocalData)
               ' An empty or whitespace-only name gives an empty path rather than DataPath alone.
               If String.IsNullOrWhiteSpace(FileName) Then
                   Return String.Empty
               Else
                   ' If DataPath is still empty, Path.Combine returns just the file name, which is
                   ' a relative path.
                   Return Path.Combine(DataPath, FileName)
               End If
           End Get
       End Property

       Public ReadOnly Property FirePanelID As String
           Get
               Return m_FirePanelID
           End Get
       End Property

       Public ReadOnly Property HeartbeatID As String
           Get
               Return m_HeartbeatID
           End Get
       End Property

       Public ReadOnly Property Paused As Boolean
           Get
               ' Read straight from the server state without taking m_Lock.
               Return m_ServerState.Paused
           End Get
       End Property

       Public ReadOnly Property ProcessSignal As ManualResetEvent
           Get
               ' Callers get the same event instance, so a Set or Reset by one caller is seen by
               ' every other waiter.
               Return m_ProcessSignal
           End Get
       End Property

       Public ReadOnly Property SystemID As String
          Get
               ' Reading under the lock keeps this in step with the constructor, which creates the
               ' tracker while holding the same lock.
               SyncLock m_Lock
                   If m_StateTracker Is Nothing Then
                       Return String.Empty
                   Else
                       Return m_StateTracker.SystemID
                   End If
               End SyncLock
           End Get
       End Property
   End Class
