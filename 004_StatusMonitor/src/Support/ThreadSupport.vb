Imports System.Threading
Imports System.Runtime.CompilerServices

Namespace Support
	Public Class ThreadSupport
		''' <summary>
		''' Replaces Token only when it is Nothing or already canceled; a live source is kept. The
		''' old source is disposed only after Token points to the new one.
		''' </summary>
		Public Shared Sub InitCancelToken(ByRef Token As CancellationTokenSource)
			Dim DisposeObj As CancellationTokenSource = Nothing

			Try
				' Dispose of the current token object and create a new one.

				' Dispose of the current source if it has been canceled.
				If Token Is Nothing Then
					Token = New CancellationTokenSource()
				ElseIf Token.IsCancellationRequested Then
					DisposeObj = Token
					Token = New CancellationTokenSource()
				End If

				' Dispose of the old object, if we have one.
				If DisposeObj IsNot Nothing Then
					DisposeObj.Dispose()
					DisposeObj = Nothing
				End If

			Catch ex As Exception
				Trace.WriteLine(ex.ToString())
			End Try

		End Sub

		''' <summary>
		''' Blocks a thread-pool thread for up to Timeout ms. The result is the index of the
		''' signaled handle, or WaitHandle.WaitTimeout.
		''' </summary>
		Public Shared Async Function WaitAnyAsync(ByVal wh() As WaitHandle, ByVal Timeout As Integer) As Task(Of Integer)
			Return Await Task.Run(Function() WaitHandle.WaitAny(wh, Timeout))
		End Function

		Public Shared Async Function WaitOneAsync(ByVal handle As WaitHandle, ByVal Timeout As Integer) As Task(Of Boolean)
			Return Await Task.Run(Function() handle.WaitOne(Timeout))
		End Function

	End Class
End Namespace
