Namespace DataItems
'/// <summary>Class used to transmit notification of port state change events</summary>
Public Class PortStateEventArgs
    Inherits EventArgs

	'/// <summary>Local IP for the monitor port showing state change</summary>
	Private _LocalIP As String
	Public Property LocalIP() As String
		Get
			Return _LocalIP
		End Get
		Set(value As String)
			_LocalIP = value
		End Set
	End Property

	'/// <summary>The controlling port for the state change</summary>
	Private _Port As Integer
	Public Property Port() As Integer
		Get
			Return _Port
		End Get
		Set(value As Integer)
			_Port = value
		End Set
	End Property

    '/// <summary>Current port state, usually following a state change notify</summary>
    Private _State As Enums.PortStates
    Public Property State() As Enums.PortStates
        Get
            Return _State
        End Get
        Set(value As Enums.PortStates)
            _State = value
        End Set
    End Property

    '/// <summary>Default class constructor</summary>
    Public Sub New()
        ' The defaults are Closed, port 0 and an empty IP, so LocationID then returns "0".
        LocalIP = "" : Port = 0 : State = Enums.PortStates.Closed
    End Sub

    '/// <summary>Class constructor with values passed</summary>
    Public Sub New(ByVal StateVal As Enums.PortStates, ByVal IPVal As String, ByVal PortVal As Integer)
        'First initialize properties
        LocalIP = "" : Port = 0 : State = Enums.PortStates.Closed
        ' The values go straight to the fields and are not validated. A Nothing IP is kept as
        ' given.
        Try
            'Store values
            _LocalIP = IPVal
            _State = StateVal
            _Port = PortVal

        Catch e As Exception
            'Trace this error
            Trace.WriteLine(e.ToString)

        End Try
    End Sub

	'================================================================================================
    '/// <summary>Returns display string with unique identifier for this port [IP:Port]</summary>
	Public ReadOnly Property LocationID() As String
		Get
			If String.IsNullOrWhiteSpace(_LocalIP) = True Then
				Return CStr(_Port)
			Else
				Return String.Format("{0}:{1}", _LocalIP, _Port)
			End If
		End Get
	End Property
	'================================================================================================

End Class
End Namespace
