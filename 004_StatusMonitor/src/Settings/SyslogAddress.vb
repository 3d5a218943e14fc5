' Holds one syslog destination: an on/off flag and an address string. The setting counts as
' defined only when the address is not blank. Validate clears an enabled entry that has no
' address. Clone is a shallow member copy, which is complete here because both fields are a
' Boolean and an immutable String.
Namespace Settings
Public Class SyslogAddress
	Implements ICloneable

	Public Property Enabled() As Boolean = False
	Public Property Address() As String = ""

	Public Function Clone() As SyslogAddress
		Return CType(Me.MemberwiseClone(), SyslogAddress)
	End Function

    ''' <summary>
    ''' Reads the backing field _Address directly. A value of Nothing, "" or "   " all count as
    ''' undefined.
    ''' </summary>
    Public ReadOnly Property IsDefined() As Boolean
        Get
            If (String.IsNullOrWhiteSpace(Me._Address) = True) Then Return False
            Return True
        End Get
    End Property

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
		Return Me.Clone()
	End Function

	Public Sub Clear()
		Me._Enabled = False
		Me._Address = ""
	End Sub

	''' <summary>
	''' Matching needs the same Enabled flag and StrComp equality of the addresses. Because StrComp
	''' treats Nothing as an empty string, Nothing and "" match. Any other type, or Nothing, gives
	''' False.
	''' </summary>
	Public Overrides Function Equals(obj As Object) As Boolean
		Dim result As Boolean = False
		Try
			Dim lSettings As SyslogAddress = TryCast(obj, SyslogAddress)
			If (lSettings IsNot Nothing) Then
				If (Me.Enabled <> lSettings.Enabled) Then
					result = False  'turned off
				ElseIf (StrComp(Me.Address, lSettings.Address) <> 0) Then
					result = False  'different address
				Else
					result = True   'same address
				End If
			End If

			Return result
		Catch ex As Exception
			Return result
		End Try
	End Function

	''' <summary>
	''' Example: Enabled=True with Address " " becomes Enabled=False and Address "". A disabled
	''' entry with a blank address is left unchanged.
	''' </summary>
	Public Sub Validate()
		Try
			'No defaults are defined; therefore, if Address is blank, clear the setting
			If (Me._Enabled = True AndAlso String.IsNullOrWhiteSpace(Me._Address) = True) Then Me.Clear()
		Catch ex As Exception
		End Try
	End Sub
End Class
End Namespace
