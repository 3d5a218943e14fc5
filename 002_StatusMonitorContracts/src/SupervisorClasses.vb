Imports System
Imports System.Runtime.Serialization
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.Runtime.CompilerServices

<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class DetailsItem
    Implements System.Runtime.Serialization.IExtensibleDataObject

    ''' <summary>
    ''' ExtensionData lets the serializer keep members this contract does not recognise, so extra
    ''' fields from a newer sender survive a read-and-resend round trip.
    ''' </summary>
    Public Property ExtensionData() As ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

    <DataMember()> _
    Public Property DisplayID As Integer = 0
End Class

''' <summary>
''' Inherits DetailsItem, so each serialized item carries the base DisplayID before this class's own
''' members.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class ExtSuperItem
    Inherits DetailsItem

    <DataMember()> _
    Public Property InputFlag As Integer = 0

    <DataMember()> _
    Public Property FailCount As Integer = 0

    ''' <summary>
    ''' When deserialized data omits this member, the initializer does not run, so SyslogMsg can be
    ''' Nothing rather than an empty string.
    ''' </summary>
    <DataMember()> _
    Public Property SyslogMsg As String = ""

    Public Sub New()
    End Sub
End Class

<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class ExtSuperResponse
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Public Property ExtensionData() As ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

    <DataMember()> _
    Public Property Items As List(Of ExtSuperItem)
        Get
            Return m_Items
        End Get
        Set(value As List(Of ExtSuperItem))
            ' Nothing is never stored: it empties the current list in place, or creates one if
            ' none exists yet.
            If value IsNot Nothing Then
                ' The caller's list object itself is kept, so later changes through either
                ' reference show up in both.
                m_Items = value
            Else
                If m_Items Is Nothing Then
                    m_Items = New List(Of ExtSuperItem)
                Else
                    ' Clearing in place also empties that list for any caller still holding a
                    ' reference to it.
                    m_Items.Clear()
                End If
            End If
        End Set
    End Property
    Private m_Items As List(Of ExtSuperItem) = Nothing
    Public Sub New()
        ' The serializer bypasses this constructor and the field initializer, so Items stays
        ' Nothing when incoming data carries no Items member.
        m_Items = New List(Of ExtSuperItem)
    End Sub
End Class
