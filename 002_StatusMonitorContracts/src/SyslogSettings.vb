' Data contracts for syslog settings: SyslogSettings holds integer and flag options plus a list of
' SyslogAddress entries, each an address string with an enable flag.
Imports System.Runtime.Serialization

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class SyslogAddress
   Implements IExtensibleDataObject

   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property Enabled As Boolean = False
   <DataMember> Public Property Address As String = ""

End Class

<DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class SyslogSettings
   Implements IExtensibleDataObject
   Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

   'Accessors: Get/Set
   <DataMember> Public Property LogLevel As Integer = 0
   <DataMember> Public Property InitMsg As Boolean = False
   <DataMember> Public Property StatusTime As Integer = 0
   Private m_Addrs As List(Of SyslogAddress) = Nothing

   <DataMember>
   Public Property Addresses() As List(Of SyslogAddress)
      Get
         Return m_Addrs
      End Get
      Set(ByVal value As List(Of SyslogAddress))
         ' Assigning Nothing never stores Nothing: it empties the current list, or creates one if
         ' none exists, so the getter returns a list after any set.
         If value IsNot Nothing Then
            m_Addrs = value
         Else
            If m_Addrs Is Nothing Then
               m_Addrs = New List(Of SyslogAddress)
            Else
               m_Addrs.Clear()
            End If
         End If
      End Set
   End Property

   Public Sub New()
      m_Addrs = New List(Of SyslogAddress)()
   End Sub

   ''' <summary>
   ''' Runs before members are read, so data lacking InitMsg or StatusTime yields True and 60, not
   ''' zero defaults; the constructor is skipped, so m_Addrs stays Nothing unless Addresses is
   ''' present.
   ''' </summary>
   <OnDeserializing()>
   Private Sub InitOnDeserializing(context As StreamingContext)
      ' All of this logic exists to overcome the shortcoming in the UI for version 2.1.0.9 or earlier.
      InitMsg = True
      StatusTime = 60
   End Sub
End Class
