' Holds mail alert settings as a data contract whose ExtensionData keeps unknown members across a
' round trip. The MailTimes list is kept non-null: the constructor creates it, the setter turns
' Nothing into an empty list, and the OnDeserializing hook supplies one when the serializer skips
' the constructor.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.Runtime.CompilerServices

<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class MailSettings
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Public Property ExtensionData() As ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

    ''' <summary>
    ''' Backing list for MailTimes; on a deserialized object it stays Nothing only until the
    ''' OnDeserializing hook assigns a list.
    ''' </summary>
    Private m_MailTimes As List(Of Integer) = Nothing

    <DataMember()> _
    Public Property Enabled As Boolean = False

    <DataMember()> _
    Public Property FromAddress As String = ""

    <DataMember()> _
    Public Property ToAddressList As String = ""

    <DataMember()> _
    Public Property Domain As String = ""

    <DataMember()> _
    Public Property Host As String = ""

    <DataMember()> _
    Public Property Port As Integer = 0

    <DataMember()> _
    Public Property ServerTimeout As Integer = 0

    <DataMember()> _
    Public Property UseSSL As Boolean = False

    <DataMember()> _
    Public Property AuthRequired As Boolean = False

    <DataMember()> _
    Public Property UserName As String = ""

    <DataMember()> _
    Public Property Passwd As String = ""

    <DataMember()> _
    Public Property UseCurrentPasswd As Boolean = False

    ' * - flag to send individual alarm emails or multiple alarm emails in buffer
    <DataMember()> _
    Public Property BufferMultiple As Boolean = False

    <DataMember()> _
    Public Property BufferTimeout As Integer = 0

    <DataMember()> _
    Public Property MailMode As Integer = 0

    <DataMember()> _
    Public Property SendNormal As Boolean = False

    <DataMember()> _
    Public Property MailTimes As List(Of Integer)
        Get
            Return m_MailTimes
        End Get
        Set(value As List(Of Integer))
            If value IsNot Nothing Then
                m_MailTimes = value
            Else
                If m_MailTimes Is Nothing Then
                    m_MailTimes = New List(Of Integer)
                Else
                    m_MailTimes.Clear()
                End If
            End If
        End Set
    End Property

    <DataMember()> _
    Public Property SecureType As Integer = 0

    <DataMember()> _
    Public Property IgnoreCerts As Boolean = False

    <DataMember()> _
    Public Property InitMsg As Boolean = False

    Public Sub New()
        m_MailTimes = New List(Of Integer)
    End Sub

    ''' <summary>
    ''' Runs before members are read, so these act as the values for data written without them;
    ''' SecureType becomes 1 here although a new instance starts at 0.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserializing()> _
    Private Sub InitOnDeserializing(ByVal context As StreamingContext)

        '* - set defaults for new values
        MailMode = 0
        SendNormal = False
        MailTimes = New List(Of Integer)()
        SecureType = 1
        IgnoreCerts = False
        InitMsg = False

    End Sub
End Class
