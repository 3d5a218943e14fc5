' Holds two fire-panel integer settings, a send interval and a device timeout, and lets callers
' copy, clone, compare and repair them. Validate asks the supplied ServerParams whether each value
' is acceptable. If a value is rejected, it substitutes the server default, and if that default is
' zero it uses a built-in default. Clone gives an independent copy because both members are
' integers, which are value types.
Imports MonitorGlobals.StringUtils

Namespace Settings

    Public Class FirePanelSettings : Inherits EventArgs : Implements ICloneable

        Public Property SendInterval() As Integer = FIRE_PANEL_DEF_INTERVAL

        Public Property DeviceTimeout() As Integer = 5

        'Properties / Methods

        Public Function CopyProperties(SrcItem As FirePanelSettings) As Boolean
            Dim bReturn As Boolean = True
            Try
                If SrcItem Is Nothing Then
                    bReturn = False
                Else
                    SendInterval = SrcItem.SendInterval
                    DeviceTimeout = SrcItem.DeviceTimeout
                End If
            Catch ex As Exception
                bReturn = False
                Trace.WriteLine(ex.ToString)
            End Try
            Return bReturn
        End Function

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
        Public Function Clone() As FirePanelSettings
            Return CType(MemberwiseClone(), FirePanelSettings)
        End Function

        ''' <summary>
        ''' Two instances are equal only when both SendInterval and DeviceTimeout match; anything
        ''' that is not a FirePanelSettings, including Nothing, gives False.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Try
                Dim bRtn As Boolean = False
                Dim pn As FirePanelSettings = TryCast(obj, FirePanelSettings)
                If pn IsNot Nothing Then
                    If Me.SendInterval <> pn.SendInterval Then
                        bRtn = False
                    ElseIf Me.DeviceTimeout <> pn.DeviceTimeout Then
                        bRtn = False
                    Else
                        bRtn = True
                    End If
                End If
                Return bRtn
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Validate(params As ServerParams)
            Try
                If Not params.ValidFirePanelInterval(SendInterval) Then
                    SendInterval = params.FirePanel_DefInterval
                    ' Example: if the interval is rejected and FirePanel_DefInterval is 0,
                    ' SendInterval ends up as FIRE_PANEL_DEF_INTERVAL.
                    If SendInterval = 0 Then SendInterval = FIRE_PANEL_DEF_INTERVAL
                End If

                If Not params.ValidCtrlDeviceTimeout(DeviceTimeout) Then
                    DeviceTimeout = params.Ctrl_DefDeviceTimeout
                    If DeviceTimeout = 0 Then DeviceTimeout = 5
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

    End Class

End Namespace
