Imports System.ServiceModel

#If Not NODEBUG Then
''' <summary>
''' Defining NODEBUG removes this whole interface from the build, so any code that uses it must sit
''' under the same condition. SessionMode.Required makes WCF refuse bindings without sessions, and
''' the callback contract needs a duplex binding the server can call back on. The Namespace must
''' match the service's contract, since WCF uses it for the request and reply body elements.
''' </summary>
<ServiceContract(Namespace:="Nortavio/StatusMonitor", SessionMode:=SessionMode.Required, CallbackContract:=GetType(IMonitorEvents))>
Public Interface IMonitorServiceEx
  Inherits IMonitorService

  'IMonitorService
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/Connect", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/ConnectResponse")>
  Function ConnectAsync(ContractVersion As Integer, TrackVersion As Integer, Password As String) As Task(Of ConnectParams)
  ''' <summary>
  ''' Each Action and ReplyAction is written out under the IMonitorService path, so the wire
  ''' messages follow the base contract whatever these methods are called. Renaming a method here
  ''' changes nothing on the wire, but a typo in an Action string makes the server reject that call.
  ''' Because the session is required, every call after ConnectAsync uses the same channel. Once
  ''' that channel is closed or faulted, the proxy cannot reuse it and must connect again.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/Disconnect", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/DisconnectResponse")>
  Function DisconnectAsync() As Task(Of Boolean)
  ''' <summary>
  ''' Parameter names are part of the wire format, since WCF names the elements inside the request
  ''' body after them. Renaming Password here changes the message the server receives, even though
  ''' renaming the method does not.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetAccessToken", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetAccessTokenResponse")>
  Function GetAccessTokenAsync(Password As String) As Task(Of String)
  ''' <summary>
  ''' Awaiting one of these tasks gives the value carried in the reply body. A SOAP fault or a
  ''' broken channel does not produce a default value; it surfaces as an exception when the task is
  ''' awaited.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetTrackParams", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetTrackParamsResponse")>
  Function GetTrackParamsAsync() As Task(Of TrackParams)
  ''' <summary>
  ''' The whole list comes back in a single reply. With many items it can exceed the binding's
  ''' MaxReceivedMessageSize, and the call then faults.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetAllItems", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetAllItemsResponse")>
  Function GetAllItemsAsync() As Task(Of List(Of TestItem))
  ''' <summary>
  ''' The list is serialized as a single collection element in the reply, so DeviceType must be
  ''' serializable the same way on client and server.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetDeviceTypes", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetDeviceTypesResponse")>
  Function GetDeviceTypesAsync() As Task(Of List(Of DeviceType))
  ''' <summary>
  ''' This returns every hash as a string-to-string map in one reply. GetItemHashRangeAsync returns
  ''' the same map type for a StartIndex and Count, so a caller can fetch the set in pieces instead.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetItemHashes", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetItemHashesResponse")>
  Function GetItemHashesAsync() As Task(Of Dictionary(Of String, String))
  ''' <summary>
  ''' The result also travels in a single reply, so the binding's MaxReceivedMessageSize limits its
  ''' size. A smaller Count keeps each reply smaller.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetItemHashRange", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetItemHashRangeResponse")>
  Function GetItemHashRangeAsync(StartIndex As Integer, Count As Integer) As Task(Of Dictionary(Of String, String))
  ''' <summary>
  ''' Every requested item comes back in one reply, so a long ID list meets the same message size
  ''' limit as GetAllItemsAsync.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetItemsByID", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetItemsByIDResponse")>
  Function GetItemsByIDAsync(IDs As List(Of String)) As Task(Of List(Of TestItem))
  ''' <summary>
  ''' SetNetInterfaceAsync takes a plain String InterfaceID, so no type ties its argument to an
  ''' entry of this list. The server alone decides whether a given ID is accepted.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetNetInterfaces", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetNetInterfacesResponse")>
  Function GetNetInterfacesAsync() As Task(Of List(Of NetInterface))
  ''' <summary>
  ''' The SecureSettings returned here has the same type that SetSecureSettingsAsync sends back.
  ''' After a round trip, only the members its data contract serializes reach the server.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetSecureSettings", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetSecureSettingsResponse")>
  Function GetSecureSettingsAsync() As Task(Of SecureSettings)
  ''' <summary>
  ''' ServerParams, ServerSettings and ServerState are three separate reply types, each fetched by
  ''' its own call. Of the three, only ServerSettings has a matching setter in this contract.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetServerParams", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetServerParamsResponse")>
  Function GetServerParamsAsync() As Task(Of ServerParams)
  ''' <summary>
  ''' SetServerSettingsAsync sends this type back and answers with a StateResult, while
  ''' SetSecureSettingsAsync answers with a Boolean.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetServerSettings", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetServerSettingsResponse")>
  Function GetServerSettingsAsync() As Task(Of ServerSettings)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetServerState", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetServerStateResponse")>
  Function GetServerStateAsync() As Task(Of ServerState)
  ''' <summary>
  ''' ItemID travels as a bare string. The contract sets no rule for an unknown ID, so what comes
  ''' back for one is up to the server.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/GetTestItem", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/GetTestItemResponse")>
  Function GetTestItemAsync(ItemID As String) As Task(Of TestItem)
  ''' <summary>
  ''' FileName is the only payload, and the reply is a single Boolean.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/IsReservedFile", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/IsReservedFileResponse")>
  Function IsReservedFileAsync(FileName As String) As Task(Of Boolean)
  ''' <summary>
  ''' The three Activate calls send no arguments, so the server can only act on state tied to this
  ''' session.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/ActivateHeart", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/ActivateHeartResponse")>
  Function ActivateHeartAsync() As Task(Of Boolean)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/ActivateRemote", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/ActivateRemoteResponse")>
  Function ActivateRemoteAsync() As Task(Of Boolean)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/ActivateUDP", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/ActivateUDPResponse")>
  Function ActivateUDPAsync() As Task(Of Boolean)
  ''' <summary>
  ''' This call has no parameters and returns only a Boolean, so the caller learns nothing beyond
  ''' that flag.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/CloseAllRemotes", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/CloseAllRemotesResponse")>
  Function CloseAllRemotesAsync() As Task(Of Boolean)
  ''' <summary>
  ''' ResetRelayAsync and SetPausedStateAsync answer with a StateResult rather than a Boolean, so
  ''' the caller gets a richer reply object.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/ResetRelay", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/ResetRelayResponse")>
  Function ResetRelayAsync() As Task(Of StateResult)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SetPausedState", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SetPausedStateResponse")>
  Function SetPausedStateAsync(Paused As Boolean) As Task(Of StateResult)
  ''' <summary>
  ''' Enabled is the only argument, and the reply is just a Boolean, unlike SetPausedStateAsync,
  ''' which returns a StateResult.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SetHeartbeatEnabled", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SetHeartbeatEnabledResponse")>
  Function SetHeartbeatEnabledAsync(Enabled As Boolean) As Task(Of Boolean)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SetNetInterface", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SetNetInterfaceResponse")>
  Function SetNetInterfaceAsync(InterfaceID As String) As Task(Of StateResult)
  ''' <summary>
  ''' The whole SecureSettings object is sent in one request, so any member the caller leaves unset
  ''' is sent as well.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SetSecureSettings", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SetSecureSettingsResponse")>
  Function SetSecureSettingsAsync(SecureVals As SecureSettings) As Task(Of Boolean)
  ''' <summary>
  ''' The whole ServerSettings object is sent in one request and answered with a StateResult.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SetServerSettings", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SetServerSettingsResponse")>
  Function SetServerSettingsAsync(SettingVals As ServerSettings) As Task(Of StateResult)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/CancelTestEmail", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/CancelTestEmailResponse")>
  Function CancelTestEmailAsync() As Task(Of Boolean)
  ''' <summary>
  ''' Unlike CancelTestEmailAsync and CancelTestVAlertAsync, this cancel carries a MessageID, the
  ''' same kind of string that SendTestMQTTAsync takes.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/CancelTestMQTT", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/CancelTestMQTTResponse")>
  Function CancelTestMQTTAsync(MessageID As String) As Task(Of Boolean)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/CancelTestVAlert", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/CancelTestVAlertResponse")>
  Function CancelTestVAlertAsync() As Task(Of Boolean)
  ''' <summary>
  ''' The caller supplies MessageID as a string along with the settings object. The contract does
  ''' not check that the ID is unique.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SendTestEmail", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SendTestEmailResponse")>
  Function SendTestEmailAsync(MessageID As String, TestVals As MailSettings) As Task(Of Boolean)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SendTestMQTT", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SendTestMQTTResponse")>
  Function SendTestMQTTAsync(MessageID As String, TestVals As MQTTSettings) As Task(Of Boolean)
  ''' <summary>
  ''' This call follows the same pattern as the email and MQTT tests: a caller-supplied MessageID
  ''' plus a settings object, answered with a Boolean.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SendTestVAlert", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SendTestVAlertResponse")>
  Function SendTestVAlertAsync(MessageID As String, TestVals As VAlertSettings) As Task(Of Boolean)
  ''' <summary>
  ''' SendTestSyslogAsync takes no MessageID, and this contract has no matching cancel operation for
  ''' it.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SendTestSyslog", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SendTestSyslogResponse")>
  Function SendTestSyslogAsync(LogVals As SyslogSettings) As Task(Of Boolean)
  ''' <summary>
  ''' The contract fixes no length for ClearFlags. The list travels as an ordered sequence of
  ''' Booleans, so any meaning tied to a flag's position must be the same on both ends.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/RequestExtSuperClear", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/RequestExtSuperClearResponse")>
  Function RequestExtSuperClearAsync(RequestID As String, ItemID As String, ClearFlags As List(Of Boolean)) As Task(Of Boolean)
  ''' <summary>
  ''' The reply is a TestStateResult, the same type that the add, edit, remove and disable item
  ''' calls return.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/RunTestNow", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/RunTestNowResponse")>
  Function RunTestNowAsync(ItemID As String) As Task(Of TestStateResult)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/CreateNewSession", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/CreateNewSessionResponse")>
  Function CreateNewSessionAsync() As Task(Of StateResult)
  ''' <summary>
  ''' RequestConfigDownloadAsync and RequestFileUploadAsync both return only a FileTransferInfo
  ''' object. No file content passes through this contract.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/RequestConfigDownload", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/RequestConfigDownloadResponse")>
  Function RequestConfigDownloadAsync() As Task(Of FileTransferInfo)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/RequestFileUpload", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/RequestFileUploadResponse")>
  Function RequestFileUploadAsync() As Task(Of FileTransferInfo)
  ''' <summary>
  ''' OpenConfigFileAsync takes both a temporary and an original file name, while
  ''' OpenImportFileAsync takes only the temporary one. Both answer with a FileStateResult.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/OpenConfigFile", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/OpenConfigFileResponse")>
  Function OpenConfigFileAsync(TempFileName As String, OrigFileName As String) As Task(Of FileStateResult)
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/OpenImportFile", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/OpenImportFileResponse")>
  Function OpenImportFileAsync(TempFileName As String) As Task(Of FileStateResult)
  ''' <summary>
  ''' The whole TestItem is serialized into the request. It is answered with a TestStateResult,
  ''' unlike the range variant below.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/AddTestItem", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/AddTestItemResponse")>
  Function AddTestItemAsync(Item As TestItem) As Task(Of TestStateResult)
  ''' <summary>
  ''' The range variant adds an UpperIP string and returns a plain StateResult, not a
  ''' TestStateResult.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/AddTestItemRange", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/AddTestItemRangeResponse")>
  Function AddTestItemRangeAsync(Item As TestItem, UpperIP As String) As Task(Of StateResult)
  ''' <summary>
  ''' The lower-case parameter name "params" becomes the element name in the request body, so the
  ''' server's contract must use the same spelling.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/ChangeTestMethod", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/ChangeTestMethodResponse")>
  Function ChangeTestMethodAsync(params As ChangeTestParams) As Task(Of CountStateResult)
  ''' <summary>
  ''' EditTestItemAsync sends a complete TestItem, just as AddTestItemAsync does, so the entire
  ''' object goes over the wire each time.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/EditTestItem", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/EditTestItemResponse")>
  Function EditTestItemAsync(Item As TestItem) As Task(Of TestStateResult)
  ''' <summary>
  ''' RemoveTestItemAsync identifies the item by its string ID alone.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/RemoveTestItem", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/RemoveTestItemResponse")>
  Function RemoveTestItemAsync(ItemID As String) As Task(Of TestStateResult)
  ''' <summary>
  ''' ItemID and Disabled are both sent as named body elements, and the reply is a TestStateResult.
  ''' </summary>
  <OperationContract(Action:="Nortavio/StatusMonitor/IMonitorService/SetItemDisabled", ReplyAction:="Nortavio/StatusMonitor/IMonitorService/SetItemDisabledResponse")>
  Function SetItemDisabledAsync(ItemID As String, Disabled As Boolean) As Task(Of TestStateResult)

End Interface
#End If
