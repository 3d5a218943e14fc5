' Holds five integer control settings (UDP port, test delay, device timeout, delay threshold and
' failures before notification), each starting from a compile-time default constant. Validate
' repairs each out-of-range value against a ServerParams: first with that server's default, then
' with the constant if the server default is 0. Equals compares all five values field by field,
' and Clone copies them.
Namespace Settings
Public Class ControlSettings
    Implements ICloneable

    ' *** Variables
    Private _UDPPort As Integer
    Private _TestDelay As Integer
    Private _DeviceTimeout As Integer
    Private _DelayThreshold As Integer
    Private _FailsBeforeNotify As Integer

    ' *** Properties
    Public Property UDPPort() As Integer
        Get
            Return _UDPPort
        End Get
        Set(ByVal value As Integer)
            _UDPPort = value
        End Set
    End Property
    Public Property TestDelay() As Integer
        Get
            Return _TestDelay
        End Get
        Set(ByVal value As Integer)
            _TestDelay = value
        End Set
    End Property
    Public Property DeviceTimeout() As Integer
        Get
            Return _DeviceTimeout
        End Get
        Set(ByVal value As Integer)
            _DeviceTimeout = value
        End Set
    End Property
    Public Property DelayThreshold() As Integer
        Get
            Return _DelayThreshold
        End Get
        Set(ByVal value As Integer)
            _DelayThreshold = value
        End Set
    End Property
    Public Property FailsBeforeNotify() As Integer
        Get
            Return _FailsBeforeNotify
        End Get
        Set(ByVal value As Integer)
            _FailsBeforeNotify = value
        End Set
    End Property

    ' *** Constructor(s)
    Public Sub New()
        ' These defaults are also the last-resort fallbacks in Validate.
        Me.UDPPort = CTRL_DEF_UDP_PORT
        Me.TestDelay = CTRL_DEF_TEST_DELAY
        Me.DeviceTimeout = CTRL_DEF_DEVICE_TIMEOUT
        Me.DelayThreshold = CTRL_DEF_DELAY_THRESHOLD
        Me.FailsBeforeNotify = CTRL_DEF_FAILS_BEFORE_NOTIFY
    End Sub

    ' *** Interfaces
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Returns False for Nothing or for an argument that is not a ControlSettings, because lRet
        ' starts False and is set True only when every field matches. Any exception also yields
        ' False.
        Try
            Dim lRet As Boolean = False
            Dim new_obj As ControlSettings = TryCast(obj, ControlSettings)
            If new_obj IsNot Nothing Then
                If Me.UDPPort <> new_obj.UDPPort Then
                    lRet = False
                ElseIf Me.TestDelay <> new_obj.TestDelay Then
                    lRet = False
                ElseIf Me.DeviceTimeout <> new_obj.DeviceTimeout Then
                    lRet = False
                ElseIf Me.DelayThreshold <> new_obj.DelayThreshold Then
                    lRet = False
                ElseIf Me.FailsBeforeNotify <> new_obj.FailsBeforeNotify Then
                    lRet = False
                Else
                    lRet = True
                End If
            End If
            Return lRet
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ICloneable.Clone forwards to the typed Clone, so both give the same kind of copy.
    ''' </summary>
    Private Function IClone_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    ' *** Functions
    Public Function Clone() As ControlSettings
        ' Every field is an Integer, so MemberwiseClone gives a copy that shares no state with the
        ' original.
        Dim new_instance As ControlSettings = DirectCast(Me.MemberwiseClone(), ControlSettings)
        Return new_instance
    End Function

    ' *** Methods
    Public Sub Validate(ByVal [params] As ServerParams)
        Try
            ' The port is checked with PortRange.ValidNormPort, not with a ServerParams rule as
            ' the other four fields are.
            If Not StatusMonitor.Support.PortRange.ValidNormPort(Me.UDPPort) Then
                Me.UDPPort = [params].Ctrl_DefUDPPort
                ' A zero server default is treated as unset, so the constructor's default is used
                ' instead.
                If Me.UDPPort = 0 Then Me.UDPPort = CTRL_DEF_UDP_PORT

            End If
            If Not [params].ValidCtrlTestDelay(Me.TestDelay) Then
                Me.TestDelay = [params].Ctrl_DefTestDelay
                If Me.TestDelay = 0 Then Me.TestDelay = CTRL_DEF_TEST_DELAY

            End If
            If Not [params].ValidCtrlDeviceTimeout(Me.DeviceTimeout) Then
                Me.DeviceTimeout = [params].Ctrl_DefDeviceTimeout
                If Me.DeviceTimeout = 0 Then Me.DeviceTimeout = CTRL_DEF_DEVICE_TIMEOUT

            End If
            If Not [params].ValidCtrlDelayThreshold(Me.DelayThreshold) Then
                Me.DelayThreshold = [params].Ctrl_DefDelayThreshold
                If Me.DelayThreshold = 0 Then Me.DelayThreshold = CTRL_DEF_DELAY_THRESHOLD

            End If
            If Not [params].ValidCtrlFailsBeforeNotify(Me.FailsBeforeNotify) Then
                Me.FailsBeforeNotify = [params].Ctrl_DefFailsBeforeNotify
                If Me.FailsBeforeNotify = 0 Then Me.FailsBeforeNotify = CTRL_DEF_FAILS_BEFORE_NOTIFY

            End If
        Catch ex As Exception
            ' Exceptions are only traced. A Nothing params throws as soon as a field needs a
            ' ServerParams check or default, so earlier fields keep their repaired values and
            ' later ones stay unchecked.
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

End Class
End Namespace
