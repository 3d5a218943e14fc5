' Holds an inclusive port range and checks ports against it or against fixed limits. The
' parameterless constructor leaves both bounds at 0, so HasRange is False and every instance check
' fails until the bounds are set. The InitRange constructors set either 1024 to 65535 or 1 to
' 65535. The shared checks ignore instance bounds entirely.
Imports System.Net.Sockets

Namespace Support
Public Class PortRange

    Public Const MIN_FULL As Integer = 1
    Public Const MIN_PORT As Integer = 1024
    Public Const MAX_PORT As Integer = 65535

    Private _MinPort As Integer
    Private _MaxPort As Integer

#Region " Constructors "

    Public Sub New()
    End Sub

    Public Sub New(ByVal InitRange As Boolean)
        Me.New(InitRange, False)
    End Sub

    ''' <summary>
    ''' UseFull selects 1 instead of 1024 as the lower bound. With InitRange False, both bounds stay
    ''' 0.
    ''' </summary>
    Public Sub New(ByVal InitRange As Boolean, ByVal UseFull As Boolean)
        If InitRange Then
            Me.MinPort = If(UseFull, MIN_FULL, MIN_PORT)
            Me.MaxPort = MAX_PORT
        End If
    End Sub

#End Region

#Region " Property Procedures "

    Public Property MinPort() As Integer
        Get
            Return Me._MinPort
        End Get
        Set(ByVal Value As Integer)
            Me._MinPort = Value
        End Set
    End Property

    Public Property MaxPort() As Integer
        Get
            Return Me._MaxPort
        End Get
        Set(ByVal Value As Integer)
            Me._MaxPort = Value
        End Set
    End Property

#End Region

#Region " Shared Routines "

    Public ReadOnly Property HasRange() As Boolean
        Get
            ' Both bounds must be positive and ordered; MinPort 5000 with MaxPort 4000 means no
            ' usable range.
            If (Me.MinPort > 0) And (Me.MaxPort > 0) And (Me.MinPort <= Me.MaxPort) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The result is CInt of a Boolean, so an in-range port gives -1 and anything else gives 0.
    ''' ValidPortString converts it back with CBool, where non-zero means True.
    ''' </summary>
    Public Function ValidPort(ByVal Port As Integer) As Integer
        Dim retVal As Boolean
        Try
            If (Port > 0) AndAlso (Me.HasRange) Then
                If (Port >= Me.MinPort) And (Port <= Me.MaxPort) Then retVal = True
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return CInt(retVal)
    End Function

    Public Function ValidPortString(ByVal PortStr As String) As Boolean
        Dim retVal As Boolean
        Try
            ' Only digit strings are tried. A digit string beyond Integer range makes CInt throw,
            ' which is caught and leaves the result False.
            If (Validation.IsDigitString(PortStr)) Then
                Dim testPort As Integer = CInt(PortStr)
                retVal = CBool(Me.ValidPort(testPort))
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return retVal
    End Function


    ''' <summary>
    ''' Checks against the fixed 1 to 65535 limits, regardless of any instance range.
    ''' </summary>
    Public Shared Function ValidFullPort(ByVal Port As Integer) As Boolean
        If (Port >= MIN_FULL) And (Port <= MAX_PORT) Then
            Return True
        Else
            Return False
        End If
    End Function

    '  Normal ports must be in the range 1024 thru 65535 (inclusive of both)
    Public Shared Function ValidNormPort(ByVal Port As Integer) As Boolean
        If (Port >= MIN_PORT) And (Port <= MAX_PORT) Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

End Class
End Namespace
