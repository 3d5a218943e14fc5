' Carries a test method, a port and a list of strings. The constructor replaces the Nothing
' default, so Items always starts as an empty list.
Option Infer On
Option Strict On

Namespace DataItems
    Public Class ChangeTestParams
        Public Property TestMethod As Enums.TestMethods = Enums.TestMethods.None
        Public Property Port As Integer = 0

        Public Property Items As List(Of String) = Nothing
        Public Sub New()
            Items = New List(Of String)
        End Sub
    End Class
End Namespace
