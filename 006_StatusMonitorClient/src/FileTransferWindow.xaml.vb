' Lets the user cancel an operation: the Cancel button signals whatever CancellationTokenSource a
' caller assigned to Token, and the code watching that token decides how to stop.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Class FileTransferWindow

    Private _Token As CancellationTokenSource

    Public Property Token() As CancellationTokenSource
        Get
            Return _Token
        End Get
        Set(ByVal value As CancellationTokenSource)
            _Token = value
        End Set
    End Property

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCancel.Click
        Try
            ' With no token assigned, the click does nothing.
            If Token IsNot Nothing Then
                Token.Cancel()
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
End Class
