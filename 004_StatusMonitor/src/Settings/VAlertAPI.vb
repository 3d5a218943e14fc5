' Holds the VAlert send URL as a format template with one {0} placeholder in the host position.
' Clone is a shallow member copy.
Namespace Settings
Public Class VAlertAPI
	Implements ICloneable

	Public Property SendURL() As String = "https://{0}/api/device/sender"

	Public Function Clone() As VAlertAPI
		Return CType(Me.MemberwiseClone(), VAlertAPI)
	End Function

	Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
		Return Me.Clone()
	End Function

End Class
End Namespace
