' Holds heartbeat settings: an on/off switch, a ping fallback flag, a control port, a send
' interval and a failure threshold, with copy, clone, comparison and repair methods. There are two
' comparisons: CtrlEquals looks only at the two Boolean flags, while Equals checks all five
' values, so callers can tell a flag change from a change in the numbers. Validate repairs the
' three numeric values in turn. Each rejected value is replaced by a server default from
' ServerParams, and then by a built-in constant if that default is zero.
Imports StatusMonitor.Support

Namespace Settings

    Public Class HeartbeatSettings : Inherits EventArgs : Implements ICloneable

        Public Property EnableHB() As Boolean = False

        Public Property PingFallback() As Boolean = True

        Public Property ControlPort As Integer = HB_DEF_CTRL_PORT

        Public Property SendInterval As Integer = HB_DEF_SEND_INTERVAL

        Public Property FailThreshold As Integer = HB_DEF_FAIL_THRESHOLD

        'Properties / Methods

        Public Function CopyProperties(SrcItem As HeartbeatSettings) As Boolean
            Dim bReturn As Boolean = True
            Try
                If SrcItem Is Nothing Then
                    bReturn = False
                Else
                    '   CopyProperties base properties
                    Me.EnableHB = SrcItem.EnableHB
                    Me.PingFallback = SrcItem.PingFallback
                    Me.ControlPort = SrcItem.ControlPort
                    Me.SendInterval = SrcItem.SendInterval
                    Me.FailThreshold = SrcItem.FailThreshold

                End If
            Catch ex As Exception
                bReturn = False
                Trace.WriteLine(ex.ToString)
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Compares only EnableHB and PingFallback, so two settings that differ just in port,
        ''' interval or threshold still count as equal here.
        ''' </summary>
        Public Overloads Function CtrlEquals(obj As Object) As Boolean
            Dim bRtn As Boolean
            Try
                bRtn = False
                Dim pn As HeartbeatSettings = TryCast(obj, HeartbeatSettings)
                If pn IsNot Nothing Then
                    If Me.EnableHB <> pn.EnableHB Then
                        bRtn = False
                    ElseIf Me.PingFallback <> pn.PingFallback Then
                        bRtn = False
                    Else
                        bRtn = True
                    End If
                End If
            Catch ex As Exception
                bRtn = False
            End Try
            Return bRtn
        End Function

        ''' <summary>
        ''' Equal only when all five values match; a non-HeartbeatSettings argument or Nothing gives
        ''' False.
        ''' </summary>
        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            Dim bRtn As Boolean
            Try
                bRtn = False
                Dim pn As HeartbeatSettings = TryCast(obj, HeartbeatSettings)
                If pn IsNot Nothing Then
                    If Me.EnableHB <> pn.EnableHB Then
                        bRtn = False
                    ElseIf Me.PingFallback <> pn.PingFallback Then
                        bRtn = False
                    ElseIf Me.ControlPort <> pn.ControlPort Then
                        bRtn = False
                    ElseIf Me.SendInterval <> pn.SendInterval Then
                        bRtn = False
                    ElseIf Me.FailThreshold <> pn.FailThreshold Then
                        bRtn = False
                    Else
                        bRtn = True
                    End If
                End If
            Catch ex As Exception
                bRtn = False
            End Try
            Return bRtn
        End Function

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
        Public Function Clone() As HeartbeatSettings
            Return CType(MemberwiseClone(), HeartbeatSettings)
        End Function

        ''' <summary>
        ''' EnableHB and PingFallback are never touched here; a Nothing params throws when it is
        ''' first read, and the exception is caught and traced, so the values not yet checked stay
        ''' as they were.
        ''' </summary>
        Public Sub Validate(params As ServerParams)
            Try
                'ControlPort
                If Not PortRange.ValidNormPort(Me.ControlPort) Then
                    Me.ControlPort = params.HB_DefCtrlPort
                    If Me.ControlPort = 0 Then Me.ControlPort = HB_DEF_CTRL_PORT
                End If

                If Not params.ValidHBSendInterval(Me.SendInterval) Then
                    Me.SendInterval = params.HB_DefSendInterval
                    If Me.SendInterval = 0 Then Me.SendInterval = HB_DEF_SEND_INTERVAL
                End If

                If Not params.ValidHBFailThreshold(Me.FailThreshold) Then
                    Me.FailThreshold = params.HB_DefFailThreshold
                    ' Example: a rejected threshold with HB_DefFailThreshold of 0 becomes
                    ' HB_DEF_FAIL_THRESHOLD.
                    If Me.FailThreshold = 0 Then Me.FailThreshold = HB_DEF_FAIL_THRESHOLD
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

        End Sub

    End Class

End Namespace
