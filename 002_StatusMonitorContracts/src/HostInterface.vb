' Plain data contracts for the DataContractSerializer, all in one contract namespace, carrying
' network, relay and security settings, item results, and the outcomes of mail, MQTT and VAlert
' sends. None of them has logic except RelaySettings, whose Items setter guarantees a non-null
' list. Each class implements IExtensibleDataObject, so members it does not declare survive a
' read-then-write round trip. The serializer skips constructors and field initializers, so the
' defaults declared here apply only to instances built in code.
Imports System.Runtime.Serialization

''' <summary>
''' The namespace string is part of the wire contract, so both ends must use the identical value or
''' members will not match.
''' </summary>
<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class NetworkSettings
    Implements IExtensibleDataObject
    Public Sub New()

    End Sub
    <DataMember()>
    Public Property InterfaceID As String = ""

#Region "IExtensibleDataObject Implementation"
    ''' <summary>
    ''' Holds unknown members read from incoming data and writes them back out, so an older build
    ''' relaying a newer payload keeps the extra fields.
    ''' </summary>
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
#End Region
End Class

<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class RelayItem
    Implements IExtensibleDataObject
    Public Sub New()

    End Sub

    <DataMember()>
    Public Property IPAddr As String = ""

    <DataMember()>
    Public Property Port As Integer = 0

    <DataMember()>
    Public Property RelayNum As Integer = 0

#Region "IExtensibleDataObject Implementation"
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
#End Region
End Class
<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class RelaySettings
    Implements IExtensibleDataObject
    ''' <summary>
    ''' Deserialization bypasses the constructor, so this can still be Nothing when the Items setter
    ''' runs; the setter handles that.
    ''' </summary>
    Private m_Items As List(Of RelayItem) = Nothing

    <DataMember()>
    Public Property ManualReset As Boolean = False

    <DataMember()>
    Public Property Items As List(Of RelayItem)
        Get
            Return m_Items
        End Get
        Set(ByVal value As List(Of RelayItem))
            ' A non-null list is stored by reference, not copied; Nothing yields an empty list
            ' instead, so Items is non-null after any set.
            If value IsNot Nothing Then
                m_Items = value
            ElseIf m_Items Is Nothing Then
                m_Items = New List(Of RelayItem)
            Else
                ' The existing list is emptied in place rather than replaced, so anyone holding
                ' that same reference also sees it empty. Example: with three items, setting Items
                ' = Nothing keeps the same object with Count 0.
                m_Items.Clear()
            End If
        End Set
    End Property
#Region "IExtensibleDataObject Implementation"
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
#End Region

    Public Sub New()
        ' Guarantees a non-null Items for instances created in code.
        m_Items = New List(Of RelayItem)
    End Sub
End Class

''' <summary>
''' The three nested parameter objects default to Nothing, so readers must check each before use.
''' NotifyStamp is a plain string whose format is set by whoever fills it.
''' </summary>
<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class ResultParams
    Implements IExtensibleDataObject

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Result item ID
    ''' </summary>
    <DataMember()>
    Public Property ItemID As String = ""

    ''' <summary>
    ''' Result value
    ''' </summary>
    <DataMember()>
    Public Property Result As Integer = 0

    ''' <summary>
    ''' Timestamp
    ''' </summary>
    <DataMember()>
    Public Property NotifyStamp As String = ""


    ''' <summary>
    ''' Monitor params
    ''' </summary>
    <DataMember()>
    Public Property MonitorParams As MonitorResponse = Nothing

    ''' <summary>
    ''' Extension Supervisory params
    ''' </summary>
    <DataMember()>
    Public Property ExtSuperParams As ExtSuperResponse = Nothing

    ''' <summary>
    ''' Fire panel params
    ''' </summary>
    <DataMember()>
    Public Property FirePanelParams As FirePanelData = Nothing

#Region "IExtensibleDataObject Implementation"
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
#End Region
End Class

<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class SecureSettings
    Implements IExtensibleDataObject
    Public Sub New()

    End Sub
    <DataMember()>
    Public Property Password As String = ""

    <DataMember()>
    Public Property UseCurrent As Boolean = False

    <DataMember()>
    Public Property ProtectLocal As Boolean = False

    <DataMember()>
    Public Property AllowRemote As Boolean = False

    <DataMember()>
    Public Property RemotePortDefault As Integer = 0

    ''' <summary>
    ''' This class neither chooses between the default and override ports nor checks their range;
    ''' both are 0 after construction.
    ''' </summary>
    <DataMember()>
    Public Property RemotePortOverride As Integer = 0

#Region "IExtensibleDataObject Implementation"
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
#End Region
End Class

<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class SendMailResult
    Implements IExtensibleDataObject
    Public Sub New()

    End Sub

    <DataMember()>
    Public Property MessageID As String = ""

    <DataMember()>
    Public Property ErrorMsg As String = ""

    ''' <summary>
    ''' This member is named Result, while the MQTT and VAlert results use SendResult. Member names
    ''' are the serialized names, so renaming one breaks compatibility with existing data.
    ''' </summary>
    <DataMember()>
    Public Property Result As Boolean = False

    <DataMember()>
    Public Property IsTestMessage As Boolean = False

#Region "IExtensibleDataObject Implementation"
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
#End Region
End Class

<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class SendMQTTResult
    Implements IExtensibleDataObject
    Public Sub New()

    End Sub
    <DataMember()>
    Public Property MessageID As String = ""

    <DataMember()>
    Public Property ErrorMsg As String = ""

    ''' <summary>
    ''' Same shape as SendVAlertResult, but kept as a separate contract type, so each keeps its own
    ''' serialized type name.
    ''' </summary>
    <DataMember()>
    Public Property SendResult As Boolean = False

    <DataMember()>
    Public Property IsTestMessage As Boolean = False

#Region "IExtensibleDataObject Implementation"
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
#End Region
End Class

<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class SendVAlertResult
    Implements IExtensibleDataObject
    Public Sub New()

    End Sub
    <DataMember()>
    Public Property MessageID As String = ""

    <DataMember()>
    Public Property ErrorMsg As String = ""

    <DataMember()>
    Public Property SendResult As Boolean = False

    <DataMember()>
    Public Property IsTestMessage As Boolean = False

#Region "IExtensibleDataObject Implementation"
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
#End Region
End Class
