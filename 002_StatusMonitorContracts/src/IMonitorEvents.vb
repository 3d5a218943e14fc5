' Declares the callback contract the monitor service uses to push notifications to a client.
' IMonitorService names it as its CallbackContract, so these calls travel back over the client's
' session channel. Every operation is one-way, so the service does not wait for the client to
' handle a notification.
Imports System.ServiceModel

#Region "Callback Contracts"

<ServiceContract([Namespace]:=Constants.ContractNS)>
Public Interface IMonitorEvents

    ''' <summary>
    ''' Carries no payload, unlike the other notifications, and pairs with CloseAllRemotes on the
    ''' service contract.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub CloseAllRemotesRequested()

    <OperationContract(IsOneWay:=True)>
    Sub ConfigFileOpened(ByVal obj As ServerState)

    <OperationContract(IsOneWay:=True)>
    Sub MultiItemsChanged(ByVal obj As ServerState)

    <OperationContract(IsOneWay:=True)>
    Sub MultiStateChanged(ByVal obj As TestMultiResult)

    <OperationContract(IsOneWay:=True)>
    Sub NewSessionCreated(ByVal obj As ServerState)

    <OperationContract(IsOneWay:=True)>
    Sub NotifyClearComplete(ByVal obj As TestStateResult)

    ''' <summary>
    ''' SendMailComplete, SendMQTTComplete and SendVAlertComplete match SendTestEmail, SendTestMQTT
    ''' and SendTestVAlert, each carrying its own result type.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub SendMailComplete(ByVal obj As SendMailResult)

    <OperationContract(IsOneWay:=True)>
    Sub SendMQTTComplete(ByVal obj As SendMQTTResult)

    <OperationContract(IsOneWay:=True)>
    Sub SendVAlertComplete(ByVal obj As SendVAlertResult)

    ''' <summary>
    ''' Pushes the same TrackParams type that a client can request with GetTrackParams.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub ServerPulse(ByVal obj As TrackParams)

    <OperationContract(IsOneWay:=True)>
    Sub ServerStateChanged(ByVal obj As ServerState)

    <OperationContract(IsOneWay:=True)>
    Sub TestItemAdded(ByVal obj As TestStateResult)

    <OperationContract(IsOneWay:=True)>
    Sub TestItemModified(ByVal obj As TestStateResult)

    <OperationContract(IsOneWay:=True)>
    Sub TestItemRemoved(ByVal obj As TestStateResult)

    <OperationContract(IsOneWay:=True)>
    Sub TestItemStateChanged(ByVal obj As TestStateResult)

End Interface

#End Region
