' Carries event data on whether remote access is allowed, plus a default and an override remote
' port, all starting as off or zero.
Namespace Settings

    Public Class RemoteEventArgs : Inherits EventArgs

        Public Sub New()
            Me.AllowRemote = False
            Me.RemotePortDefault = 0
            Me.RemotePortOverride = 0
        End Sub

        Public Property AllowRemote() As Boolean

        Public Property RemotePortDefault() As Integer
        Public Property RemotePortOverride() As Integer

    End Class

End Namespace
