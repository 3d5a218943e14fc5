' Mutable data holder for tracker parameters: a version, a system identifier, an item count and
' four hash values kept as strings. The constructor gives the numbers 0 and every string the empty
' string. Getters on a new instance therefore return "" rather than Nothing until a caller assigns
' Nothing. The setters store values unchecked.
Namespace Trackers
Public Class TrackParams
    Private _Version As Integer
    Private _SystemID As String
    Private _TotalItems As Integer
    Private _DeviceHash As String
    Private _ParamsHash As String
    Private _StateHash As String
    Private _TestHash As String

    Public Sub New()
        Me.Version = 0
        Me.SystemID = ""
        Me.TotalItems = 0
        Me.DeviceHash = ""
        Me.ParamsHash = ""
        Me.StateHash = ""
        Me.TestHash = ""
    End Sub

    ''' <summary>
    ''' Unlike TrackBase, this setter accepts negative versions.
    ''' </summary>
    Public Property Version As Integer
        Get
            Return _Version
        End Get
        Set(value As Integer)
            _Version = value
        End Set
    End Property

    Public Property SystemID As String
        Get
            Return _SystemID
        End Get
        Set(value As String)
            _SystemID = value
        End Set
    End Property

    ''' <summary>
    ''' No range check is applied, so negative counts are stored as given.
    ''' </summary>
    Public Property TotalItems As Integer
        Get
            Return _TotalItems
        End Get
        Set(value As Integer)
            _TotalItems = value
        End Set
    End Property

    ''' <summary>
    ''' The hash properties hold any string. This class does not convert them from or to byte
    ''' arrays.
    ''' </summary>
    Public Property DeviceHash As String
        Get
            Return _DeviceHash
        End Get
        Set(value As String)
            _DeviceHash = value
        End Set
    End Property

    Public Property ParamsHash As String
        Get
            Return _ParamsHash
        End Get
        Set(value As String)
            _ParamsHash = value
        End Set
    End Property

    Public Property StateHash As String
        Get
            Return _StateHash
        End Get
        Set(value As String)
            _StateHash = value
        End Set
    End Property

    Public Property TestHash As String
        Get
            Return _TestHash
        End Get
        Set(value As String)
            _TestHash = value
        End Set
    End Property

End Class
End Namespace
