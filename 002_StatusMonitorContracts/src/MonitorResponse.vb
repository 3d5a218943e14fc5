' Reports the monitor's overall state, pause flag, item counts by status, tool version, and alarm
' and fire-test counts as a data contract, with ExtensionData for unknown members.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Runtime.CompilerServices


<System.Runtime.Serialization.DataContractAttribute(Namespace:="Nortavio/StatusMonitor")> _
Public Class MonitorResponse
    Implements System.Runtime.Serialization.IExtensibleDataObject

    Public Property ExtensionData() As ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData

    <DataMember()> _
    Public Property MainState() As Integer = 0

    <DataMember()> _
    Public Property Paused() As Boolean = False

    <DataMember()> _
    Public Property TotalItems() As Integer = 0

    <DataMember()> _
    Public Property UnknownCount() As Integer = 0

    <DataMember()> _
    Public Property NormalCount() As Integer = 0

    <DataMember()> _
    Public Property WarningCount() As Integer = 0

    <DataMember()> _
    Public Property FailureCount() As Integer = 0

    <DataMember()> _
    Public Property DisabledCount() As Integer = 0

    <DataMember()> _
    Public Property ToolVersion() As String = ""

    <DataMember()> _
    Public Property AlarmCount() As Integer = 0

    <DataMember()> _
    Public Property NumFireTests() As Integer = 0

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Runs before members are read, so data written without AlarmCount or NumFireTests leaves both
    ''' at 0; a missing ToolVersion stays Nothing, since the initializers and constructor are
    ''' skipped.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserializing()> _
    Private Sub InitOnDeserializing(ByVal context As StreamingContext)
        AlarmCount = 0
        NumFireTests = 0
    End Sub


End Class
