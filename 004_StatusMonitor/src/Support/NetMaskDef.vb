Namespace Support
Public Class NetMaskDef
    Public Const DEFAULT_CIDR As Integer = 24

    Private _NetMask As String
    Private _CIDR As Integer

    ''' <summary>
    ''' Starts with an empty mask and CIDR 0, so ToString returns an empty string until NetMask is
    ''' set.
    ''' </summary>
    Public Sub New()
        Me.NetMask = ""
        Me.CIDR = 0
    End Sub

    Public Property NetMask() As String
        Get
            Return Me._NetMask
        End Get
        Set(ByVal Value As String)
            Me._NetMask = Value
        End Set
    End Property

    Public Property CIDR() As Integer
        Get
            Return Me._CIDR
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given, with no range check or check that it matches NetMask.
            Me._CIDR = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' A blank or whitespace mask gives an empty string whatever CIDR holds.
        If String.IsNullOrWhiteSpace(Me._NetMask) Then
            Return String.Empty
        Else
            Return String.Format("{0} - ( /{1} )", Me._NetMask, Me._CIDR)
        End If
    End Function

End Class
End Namespace
