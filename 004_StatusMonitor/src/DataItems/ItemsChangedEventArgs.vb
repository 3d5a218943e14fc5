' Event arguments carrying a tracker ID string, empty by default, and a FreshStartAll flag, False
' by default. The three constructors set neither value, only the ID, or both.
Option Explicit On
Option Infer On
Option Strict On

Namespace DataItems

    Public Class ItemsChangedEventArgs
        Inherits System.EventArgs

        Public Sub New()
        End Sub

        Public Sub New(ByVal IDVal As String)
            TrackerID = IDVal
        End Sub

        Public Sub New(ByVal IDVal As String, FreshStartVal As Boolean)
            TrackerID = IDVal
            FreshStartAll = FreshStartVal
        End Sub

        Private _TrackerID As String = ""
        Public Property TrackerID() As String
            Get
                Return _TrackerID
            End Get
            Set(ByVal Value As String)
                _TrackerID = Value
            End Set
        End Property

        Private _FreshStartAll As Boolean = False
        Public Property FreshStartAll() As Boolean
            Get
                Return _FreshStartAll
            End Get
            Set(ByVal Value As Boolean)
                _FreshStartAll = Value
            End Set
        End Property

    End Class

End Namespace
