' Holds the VAlert notification options: on/off and initial-message flags, server name, token,
' send and buffer timeouts, buffer limit, and a list of channel strings. Clone copies the fields
' and gives the copy its own channel list. Equals compares every field and then the channels by
' position. Validate turns the feature off unless a server name, a token and at least one channel
' are all present. It also replaces any rejected timeout or limit with the ServerParams default,
' or with the built-in constant when that default is 0.
Namespace Settings
Public Class VAlertSettings
	Implements ICloneable

	Public Property Enabled As Boolean
	Public Property InitMsg As Boolean

	''' <summary>
	''' Domain name of VAlert Server
	''' </summary>
	Public Property ServerName() As String
	''' <summary>
	''' Authorization Token (API Key) provided by VAlert
	''' </summary>
	Public Property Token() As String
	Public Property SendTimeout() As Integer
	Public Property BufferTimeout() As Integer
	Public Property BufferLimit() As Integer

	Public Sub New()
		Me.Enabled = False
		Me.InitMsg = False
		Me.ServerName = ""
		Me.Token = ""
		Me.SendTimeout = VALERT_DEF_SEND_TIMEOUT
		Me.BufferTimeout = VALERT_DEF_BUFFER_TIMEOUT
		Me.BufferLimit = VALERT_DEF_BUFFER_LIMIT
		Try
			' Although m_Channels is declared below with the initializer Nothing, field
			' initializers run before the constructor body, so this new list is the value that
			' remains.
			Me.m_Channels = New List(Of String)
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private m_Channels As List(Of String) = Nothing
	''' <summary>
	''' Example: BufferLimit 1 gives False and 2 gives True. A limit of 1 or less means buffering is
	''' not allowed.
	''' </summary>
	Public ReadOnly Property BufferAllowed() As Boolean
		Get
			If (Me.BufferLimit > 1) Then Return True
			Return False
		End Get
	End Property
	Public Property Channels() As List(Of String)
		Get
			Return Me.m_Channels
		End Get
		Set(value As List(Of String))
			' Setting Nothing empties the existing list and keeps the same list object. Any other
			' value replaces the reference, so the object then shares that list with the caller.
			If (value Is Nothing) Then
				Me.m_Channels.Clear()
			Else
				Me.m_Channels = value
			End If
		End Set
	End Property

	Public Overrides Function Equals(obj As Object) As Boolean
		Try
			Dim l_Index As Integer
			Dim result As Boolean = False
			Dim lSettings As VAlertSettings = TryCast(obj, VAlertSettings)
			If (lSettings IsNot Nothing) Then
				If (Me.Enabled <> lSettings.Enabled) Then
					result = False  'different state
				ElseIf (Me.InitMsg <> lSettings.InitMsg) Then
					result = False   'different initmsg
				ElseIf (StrComp(Me.ServerName, lSettings.ServerName) <> 0) Then
					result = False  'different server name
				ElseIf (StrComp(Me.Token, lSettings.Token) <> 0) Then
					result = False  'different token
				ElseIf (Me.SendTimeout <> lSettings.SendTimeout) Then
					result = False  'different sendtimeout
				ElseIf (Me.BufferTimeout <> lSettings.BufferTimeout) Then
					result = False  'different buffertimeout
				ElseIf (Me.BufferLimit <> lSettings.BufferLimit) Then
					result = False  'different bufferlimit
				Else
					result = True   'same so far
				End If
				If (result = True) Then
					Dim l_NewList As List(Of String) = lSettings.Channels
					' Channels are compared by position using StrComp. ["x","y"] and ["y","x"]
					' therefore differ even though the lists have the same count.
					If (Me.m_Channels.Count <> l_NewList.Count) Then
						result = False
					ElseIf (Me.m_Channels.Count > 0) Then
						For l_Index = 0 To Me.m_Channels.Count - 1
							If (StrComp(Me.m_Channels(l_Index), l_NewList(l_Index)) <> 0) Then
								result = False
								Exit For
							End If
						Next
					End If
				End If
			End If
			Return result
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function Clone() As VAlertSettings
		' MemberwiseClone alone would leave both objects sharing one m_Channels list. Assigning a
		' new list through the setter gives the copy its own list before the strings are added.
		Dim l_NewSettings As VAlertSettings = CType(Me.MemberwiseClone(), VAlertSettings)
		l_NewSettings.Channels = New List(Of String)
		If (Me.m_Channels IsNot Nothing) Then
			For Each l_Str In Me.m_Channels
				l_NewSettings.Channels.Add(l_Str)
			Next
		End If
		Return l_NewSettings
	End Function

	Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
		Return Me.Clone()
	End Function

	''' <summary>
	''' If Enabled is True and any requirement is missing, the method only clears Enabled. The
	''' server name, token and channels are left as they are.
	''' </summary>
	Public Sub Validate(params As ServerParams)
		Try
			'If Enabled, ServerName & Token must be declared.
			If (Me.Enabled = True) Then
				If (String.IsNullOrWhiteSpace(Me.ServerName) = True) Then
					Me.Enabled = False
				ElseIf (String.IsNullOrWhiteSpace(Me.Token) = True) Then
					Me.Enabled = False
				ElseIf (Me.m_Channels.Count = 0) Then
					Me.Enabled = False
				End If
			End If

			'If VAlert Send Timeout value was not declared, set default
			If (params.ValidVAlertSendTimeout(Me.SendTimeout) = False) Then
				' The fallback comes from params. If params supplies 0, the built-in constant is
				' used instead, so the timeout never ends up as 0 through this path. The two
				' blocks below follow the same rule.
				Me.SendTimeout = params.VAlert_DefSendTimeout
				If (Me.SendTimeout = 0) Then Me.SendTimeout = VALERT_DEF_SEND_TIMEOUT
			End If

			'If Buffer Timeout value was not declared, set default
			If (params.ValidVAlertBufferTimeout(Me.BufferTimeout) = False) Then
				Me.BufferTimeout = params.VAlert_DefBufferTimeout
				If (Me.BufferTimeout = 0) Then Me.BufferTimeout = VALERT_DEF_BUFFER_TIMEOUT
			End If

			'If Buffer Limit value was not declared, set default
			If (params.ValidVAlertBufferLimit(Me.BufferLimit) = False) Then
				Me.BufferLimit = params.VAlert_DefBufferLimit
				If (Me.BufferLimit = 0) Then Me.BufferLimit = VALERT_DEF_BUFFER_LIMIT
			End If
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub
End Class
End Namespace
