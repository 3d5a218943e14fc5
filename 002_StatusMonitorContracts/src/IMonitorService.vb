' Declares the session-based service contract that clients use to connect, read server and item
' state, change settings, send test notifications, prepare configuration file transfers and edit
' test items. Connect takes a contract version, a track version and a password, and returns
' ConnectParams. Apart from Connect, Disconnect and GetAccessToken, every operation declares
' ServiceDeniedException, so callers must handle that fault. RunTestNow, the session and file
' operations and the item edit operations also declare SystemMatchException.
Imports System.ServiceModel

#Region "Service Contracts"

''' <summary>
''' SessionMode.Required makes a binding without session support unable to host this contract.
''' CallbackContract needs a duplex-capable binding so the service can call IMonitorEvents on the
''' same channel.
''' </summary>
<ServiceContract([Namespace]:=Constants.ContractNS, SessionMode:=SessionMode.Required, CallbackContract:=GetType(IMonitorEvents))>
Public Interface IMonitorService

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Direct service client functions... last call no matter what happens
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    <OperationContract()>
    Function Connect(ByVal ContractVersion As Integer, ByVal TrackVersion As Integer, ByVal Password As String) As ConnectParams

    ''' <summary>
    ''' Like Connect and GetAccessToken, it declares no fault contract, so no typed
    ''' ServiceDeniedException is described for it.
    ''' </summary>
    <OperationContract()>
    Function Disconnect() As Boolean

    <OperationContract()>
    Function GetAccessToken(ByVal Password As String) As String

    ''' <summary>
    ''' The only operation that also declares CallbackChannelException, so a client must handle a
    ''' fault tied to its callback channel here as well as a denial.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException)), FaultContract(GetType(CallbackChannelException))>
    Function GetTrackParams() As TrackParams

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Functions with no side effects
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetAllItems() As List(Of TestItem)

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetDeviceTypes() As List(Of DeviceType)

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetItemHashes() As Dictionary(Of String, String)

    ''' <summary>
    ''' Takes a start index and a count, where GetItemHashes takes none; both return string-keyed
    ''' string dictionaries.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetItemHashRange(ByVal StartIndex As Integer, ByVal Count As Integer) As Dictionary(Of String, String)

    ''' <summary>
    ''' Returns TestItem records for a list of IDs, the same type that GetTestItem and GetAllItems
    ''' return.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetItemsByID(ByVal IDs As List(Of String)) As List(Of TestItem)

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetNetInterfaces() As List(Of NetInterface)

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetSecureSettings() As SecureSettings

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetServerParams() As ServerParams

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetServerSettings() As ServerSettings

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetServerState() As ServerState

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function GetTestItem(ByVal ItemID As String) As TestItem

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function IsReservedFile(ByVal FileName As String) As Boolean

    '   ---------------------------------------------------------------------
    '   MONITOR SESSION STATE CHANGE INTERFACES
    '	---------------------------------------------------------------------

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function ActivateHeart() As Boolean

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function ActivateRemote() As Boolean

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function ActivateUDP() As Boolean

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function CloseAllRemotes() As Boolean

    ''' <summary>
    ''' ResetRelay and SetPausedState return a StateResult rather than the Boolean the Activate
    ''' operations and CloseAllRemotes return.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function ResetRelay() As StateResult

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SetPausedState(ByVal Paused As Boolean) As StateResult

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Functions with side effects
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SetHeartbeatEnabled(ByVal Enabled As Boolean) As Boolean

    ''' <summary>
    ''' Takes an interface ID string; GetNetInterfaces supplies the NetInterface list the ID is
    ''' chosen from.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SetNetInterface(ByVal InterfaceID As String) As StateResult

    ''' <summary>
    ''' Accepts the same SecureSettings type that GetSecureSettings returns, so a client can read
    ''' the values, change them and send them back.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SetSecureSettings(ByVal SecureVals As SecureSettings) As Boolean

    '   ---------------------------------------------------------------------
    '   SERVER SETTINGS CHANGE INTERFACES
    '	---------------------------------------------------------------------

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SetServerSettings(ByVal SettingVals As ServerSettings) As StateResult

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function CancelTestEmail() As Boolean

    ''' <summary>
    ''' Only the MQTT cancel takes a MessageID, matching the ID passed to SendTestMQTT; the email
    ''' and VAlert cancels take none.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function CancelTestMQTT(ByVal MessageID As String) As Boolean

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function CancelTestVAlert() As Boolean

    ''' <summary>
    ''' Each SendTest operation returns only a Boolean; the detailed outcome type appears in the
    ''' matching IMonitorEvents completion callback.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SendTestEmail(ByVal MessageID As String, ByVal TestVals As MailSettings) As Boolean

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SendTestMQTT(ByVal MessageID As String, ByVal TestVals As MQTTSettings) As Boolean

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SendTestVAlert(ByVal MessageID As String, ByVal TestVals As VAlertSettings) As Boolean

    ''' <summary>
    ''' Takes no MessageID and has no matching completion callback in IMonitorEvents.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function SendTestSyslog(ByVal LogVals As SyslogSettings) As Boolean

    '   ---------------------------------------------------------------------
    '   TEST ITEM STATE CHANGE INTERFACES
    '	---------------------------------------------------------------------

    <OperationContract(), FaultContract(GetType(ServiceDeniedException))>
    Function RequestExtSuperClear(ByVal RequestID As String, ByVal ItemID As String, ByVal ClearFlags As List(Of Boolean)) As Boolean

    ''' <summary>
    ''' Declares SystemMatchException, while RequestExtSuperClear above it does not.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function RunTestNow(ByVal ItemID As String) As TestStateResult

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Functions called at the beginning of a special data transfer session which requires synchronized access on both sides
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function CreateNewSession() As StateResult

    ''' <summary>
    ''' RequestConfigDownload and RequestFileUpload return FileTransferInfo rather than file
    ''' content. The stream members appear in the message contracts used by DownloadFile and
    ''' UploadFile of IFileTransferService.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function RequestConfigDownload() As FileTransferInfo

    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function RequestFileUpload() As FileTransferInfo

    ''' <summary>
    ''' Takes both a temporary and an original file name, where OpenImportFile takes only a
    ''' temporary one; both return FileStateResult.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function OpenConfigFile(ByVal TempFileName As String, ByVal OrigFileName As String) As FileStateResult

    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function OpenImportFile(ByVal TempFileName As String) As FileStateResult

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Functions for adding, editing, and removal of item test entries
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function AddTestItem(ByVal Item As TestItem) As TestStateResult

    ''' <summary>
    ''' Takes one TestItem plus an UpperIP string and returns a plain StateResult, where AddTestItem
    ''' returns a TestStateResult.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function AddTestItemRange(ByVal Item As TestItem, ByVal UpperIP As String) As StateResult

    ''' <summary>
    ''' The only operation returning CountStateResult, and it takes a single ChangeTestParams object
    ''' instead of separate arguments.
    ''' </summary>
    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function ChangeTestMethod(ByVal params As ChangeTestParams) As CountStateResult

    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function EditTestItem(ByVal Item As TestItem) As TestStateResult

    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function RemoveTestItem(ByVal ItemID As String) As TestStateResult

    <OperationContract(), FaultContract(GetType(SystemMatchException)), FaultContract(GetType(ServiceDeniedException))>
    Function SetItemDisabled(ByVal ItemID As String, ByVal Disabled As Boolean) As TestStateResult

End Interface

#End Region
