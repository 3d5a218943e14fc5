Namespace DataItems
'/// <summary>Class used to transmit test notification information</summary>
Public Class TestMailEventArgs
	Inherits EventArgs
	'/// <summary>Unique identifier for the client or item being notified</summary>
	Public Property MessageID() As String = ""

	'/// <summary>Relevant mail settings for test client</summary>
	Public Property TestVals() As Settings.MailSettings = Nothing
End Class
End Namespace
