' Defines the version constants and the serializable types exchanged over the monitor and
' file-transfer contracts. Each feature constant in VersionData is at most CONTRACT_VERSION, and
' Connect receives a contract version from the client. The data contracts implement
' IExtensibleDataObject, which keeps unknown members received from a peer in ExtensionData and
' writes them out again on re-serialization. The message contracts put file names and checksums in
' headers marked MustUnderstand; the responses and the upload request carry a stream or a result
' as their single body member.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.IO

''' <summary>
''' Compared with a version number, a value of 5 reaches CV_MQTT_AREA_ID (5) but not
''' CV_MAIL_SCHEDULE (6).
''' </summary>
Public Class VersionData
    ''' <summary>
    ''' CV_MAIL_SECURE, CV_MAIL_INIT_MSG and CV_CLOSE_REMOTES all equal this value of 8.
    ''' </summary>
    Public Const CONTRACT_VERSION As Integer = 8
    Public Const CV_SERVICE_VERSION As Integer = 2
    ''' <summary>
    ''' Shares the value 2 with CV_SERVICE_VERSION.
    ''' </summary>
    Public Const CV_SYSLOG_OPTIONS As Integer = 2
    Public Const CV_VALERT_SETTINGS As Integer = 3
    Public Const CV_MQTT_SETTINGS As Integer = 4
    Public Const CV_MQTT_AREA_ID As Integer = 5
    Public Const CV_MAIL_SCHEDULE As Integer = 6
    Public Const CV_FIRE_PANEL As Integer = 7
    Public Const CV_MAIL_SECURE As Integer = 8
    Public Const CV_MAIL_INIT_MSG As Integer = 8
    Public Const CV_CLOSE_REMOTES As Integer = 8
End Class

#Region "Common Data Contracts"

<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class TestItem
    Implements IExtensibleDataObject

    ''' <summary>
    ''' Not a DataMember; the serializer fills and writes it through the IExtensibleDataObject
    ''' interface.
    ''' </summary>
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
    ''' <summary>
    ''' The string members default to empty and the numbers to zero, while the three parameter
    ''' objects below default to Nothing.
    ''' </summary>
    <DataMember()> Public Property ItemID As String = ""
    <DataMember()> Public Property Title As String = ""
    <DataMember()> Public Property Description As String = ""
    <DataMember()> Public Property MacAddress As String = ""
    <DataMember()> Public Property DevType As Integer = 0
    <DataMember()> Public Property TestMethod As Integer = 0
    <DataMember()> Public Property ItemType As Integer = 0
    <DataMember()> Public Property PrimaryIP As String = ""
    <DataMember()> Public Property SecondaryIP As String = ""
    <DataMember()> Public Property VirtualIP As String = ""
    <DataMember()> Public Property Port As Integer = 0
    <DataMember()> Public Property Disabled As Boolean = False
    <DataMember()> Public Property Result As Integer = 0
    <DataMember()> Public Property NotifyStamp As String = ""
    <DataMember()> Public Property MonitorParams As MonitorResponse = Nothing
    <DataMember()> Public Property ExtSuperParams As ExtSuperResponse = Nothing
    <DataMember()> Public Property FirePanelParams As FirePanelData = Nothing
End Class
<DataContract([Namespace]:="Nortavio/StatusMonitor")>
Public Class VAlertSettings
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
    ''' <summary>
    ''' Private backing field without DataMember, so it is serialized only through the Channels
    ''' property.
    ''' </summary>
    Dim m_Channels As List(Of String) = Nothing
    <DataMember()> Public Property Enabled As Boolean = False
    <DataMember()> Public Property InitMsg As Boolean = False
    <DataMember()> Public Property ServerName As String = ""
    <DataMember()> Public Property Token As String = ""
    <DataMember()> Public Property SendTimeout As Integer = 0
    <DataMember()> Public Property BufferTimeout As Integer = 0
    <DataMember()> Public Property BufferLimit As Integer = 0
    ''' <summary>
    ''' The setter never stores Nothing. Assigning Nothing creates an empty list when none exists,
    ''' or clears the current list so that holders of that reference also see it emptied.
    ''' </summary>
    <DataMember()> Public Property Channels As List(Of String)
        Get
            Return m_Channels
        End Get

        Set
            If (Value IsNot Nothing) Then
                m_Channels = Value
            Else
                If (m_Channels Is Nothing) Then
                    m_Channels = New List(Of String)()
                Else
                    m_Channels.Clear()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' DataContractSerializer does not call constructors, so these defaults apply only to objects
    ''' created in code.
    ''' </summary>
    Public Sub New()
        Me.Enabled = False
        Me.InitMsg = False
        Me.ServerName = ""
        Me.Token = ""
        ' Sets the non-zero defaults: 10 for the send timeout and the buffer limit, and 60 for the
        ' buffer timeout.
        Me.SendTimeout = 10
        Me.BufferTimeout = 60
        Me.BufferLimit = 10
        ' Passes a non-Nothing list through the Channels setter, so m_Channels becomes this new
        ' list.
        Me.Channels = New List(Of String)()
    End Sub
End Class

#End Region
#Region "Common Message Contracts"

''' <summary>
''' The file name travels as a header; the response carries the checksum as a header and the
''' stream as its only body member.
''' </summary>
<MessageContract()>
Public Class DownloadRequest
    ''' <summary>
    ''' With MustUnderstand set, a receiver that does not process this header rejects the message.
    ''' </summary>
    <MessageHeader([Namespace]:="Nortavio/StatusMonitor", MustUnderstand:=True)>
    Public Property FileName As String = ""
End Class
<MessageContract()>
Public Class DownloadResponse
    <MessageHeader([Namespace]:="Nortavio/StatusMonitor", MustUnderstand:=True)>
    Public Property CheckSum As String = ""
    ''' <summary>
    ''' A streamed message body may hold only the stream, so the checksum must travel as a header.
    ''' </summary>
    <MessageBodyMember([Namespace]:="Nortavio/StatusMonitor", Order:=1)>
    Public Property DataStream As Stream
End Class

<MessageContract()>
Public Class UploadRequest
    <MessageHeader([Namespace]:="Nortavio/StatusMonitor", MustUnderstand:=True)>
    Public Property FileName As String = ""
    <MessageHeader([Namespace]:="Nortavio/StatusMonitor", MustUnderstand:=True)>
    Public Property CheckSum As String = ""
    <MessageBodyMember([Namespace]:="Nortavio/StatusMonitor", Order:=1)>
    Public Property DataStream As Stream
End Class
<MessageContract()>
Public Class UploadResponse
    <MessageHeader([Namespace]:="Nortavio/StatusMonitor", MustUnderstand:=True)>
    Public Property FileName As String = ""
    ''' <summary>
    ''' Unlike the other message contracts, the body here is a Boolean result rather than a stream.
    ''' </summary>
    <MessageBodyMember([Namespace]:="Nortavio/StatusMonitor", Order:=1)>
    Public Property UploadSucceeded As Boolean = False
End Class

#End Region
