' Describes one relay target by address string, port and relay number, with defaults of an empty
' address, RELAY_DEF_PORT and relay 0. Signature joins the three values into one string, Equals
' compares them field by field, and Clone copies them. Validate repairs the port and relay number
' against a ServerParams.
Namespace Settings
Public Class RelayItem
    Implements ICloneable

    ' *** Variables
    Private _IPAddr As String
    Private _Port As Integer
    Private _RelayNum As Integer

    ' *** Properties
    Public Property IPAddr() As String
        Get
            Return _IPAddr
        End Get
        Set(ByVal value As String)
            _IPAddr = value
        End Set
    End Property
    Public Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
        End Set
    End Property
    Public Property RelayNum() As Integer
        Get
            Return _RelayNum
        End Get
        Set(ByVal value As Integer)
            _RelayNum = value
        End Set
    End Property
    ''' <summary>
    ''' Joins the values with semicolons: IPAddr "host", Port 5000 and RelayNum 2 give
    ''' "host;5000;2".
    ''' </summary>
    Public ReadOnly Property Signature() As String
        Get
            Return $"{Me.IPAddr};{Me.Port};{Me.RelayNum}"
        End Get
    End Property

    ' *** Constructor(s)
    Public Sub New()
        MyBase.New()
        Me.IPAddr = ""
        Me.Port = RELAY_DEF_PORT
        Me.RelayNum = 0
    End Sub

    ' *** Interfaces
    Private Function IClone_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function
    ''' <summary>
    ''' Returns False for Nothing, another type or an exception, because lRet is set True only when
    ''' all three fields match.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim lRet As Boolean = False
        Try
            Dim new_obj As RelayItem = TryCast(obj, RelayItem)
            If new_obj IsNot Nothing Then
                If StrComp(Me.IPAddr, new_obj.IPAddr) <> 0 Then
                    lRet = False
                ElseIf Me.Port <> new_obj.Port Then
                    lRet = False
                ElseIf Me.RelayNum <> new_obj.RelayNum Then
                    lRet = False
                Else
                    lRet = True
                End If
            End If
        Catch ex As Exception
        End Try
        Return lRet
    End Function

    ' *** Functions
    Public Function Clone() As RelayItem
        ' The fields are strings and Integers, so the memberwise copy shares nothing that can be
        ' changed through the other instance.
        Return DirectCast(Me.MemberwiseClone(), RelayItem)
    End Function

    ''' <summary>
    ''' An invalid port takes params.Relay_DefPort, or RELAY_DEF_PORT when that default is 0. A
    ''' negative relay number is clamped to 0, while larger values are kept. IPAddr is not checked.
    ''' </summary>
    Public Sub Validate(ByVal [params] As ServerParams)
        Try
            If Not StatusMonitor.Support.PortRange.ValidNormPort(Me.Port) Then
                Me.Port = [params].Relay_DefPort
                If Me.Port = 0 Then Me.Port = RELAY_DEF_PORT
            End If
            If Me.RelayNum < 0 Then Me.RelayNum = 0
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
End Class
End Namespace
