' Extends StateResult with a Count that defaults to 0.
Option Infer On
Option Strict On

Namespace DataItems
    Public Class CountStateResult
        Inherits StateResult

        Public Sub New()
        End Sub

        Public Property Count As Integer = 0
    End Class
End Namespace
