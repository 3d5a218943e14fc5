' Holds MQTT publishing settings as a data contract; ExtensionData keeps members this class does
' not know across a read and write. New objects get their defaults from the constructor, while
' deserialized ones skip it and get only the incoming values plus the OnDeserializing reset.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Runtime.CompilerServices

<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class MQTTSettings
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Public Property ExtensionData() As ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

    <DataMember()> _
    Public Property Enabled As Boolean = False

    <DataMember()> _
    Public Property InitMsg As Boolean = False

    <DataMember()> _
    Public Property ServerName() As String = ""

    <DataMember()> _
    Public Property ServerPort() As Integer = 0

    <DataMember()> _
    Public Property Topic() As String = ""

    <DataMember()> _
    Public Property AuthRequired() As Boolean = False

    <DataMember()> _
    Public Property UserName() As String = ""

    <DataMember()> _
    Public Property Passwd() As String = ""

    <DataMember()> _
    Public Property UseCurrentPasswd() As Boolean = False

    <DataMember()> _
    Public Property UseSecure() As Boolean = False

    ' * - valid values: 0-full, 1-minimum
    <DataMember()> _
    Public Property MsgFormat() As Integer = 0

    <DataMember()> _
    Public Property AreaID() As String = ""

    ''' <summary>
    ''' Constructor values win over the property initializers, so a new object starts on port 1883,
    ''' the standard unencrypted MQTT port, and with MsgFormat 1, the minimum format.
    ''' </summary>
    Public Sub New()
        Enabled = False
        InitMsg = False
        ServerName = ""
        ServerPort = 1883
        Topic = ""
        AuthRequired = False
        UserName = ""
        Passwd = ""
        UseCurrentPasswd = False
        UseSecure = False
        MsgFormat = 1
        AreaID = ""
    End Sub

    ''' <summary>
    ''' Runs before members are read, so data written without AreaID leaves it empty instead of
    ''' Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserializing()> _
    Private Sub InitOnDeserializing(ByVal context As StreamingContext)
        AreaID = ""
    End Sub

End Class
