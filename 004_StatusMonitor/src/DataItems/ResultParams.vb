Namespace DataItems
'/// <summary>Class used to convey most recent test result information</summary>
Public Class ResultParams
	Private _ItemID As String

	'/// <summary>Unique identifier for the item being tested</summary>
	Public Property ItemID() As String
		Get
			Return _ItemID
		End Get
		Set(ByVal value As String)
			_ItemID = value
		End Set
	End Property

	Private _Result As Enums.TestResults

	'/// <summary>The latest test result code</summary>
	Public Property Result() As Enums.TestResults
		Get
			Return _Result
		End Get
		Set(ByVal value As Enums.TestResults)
			_Result = value
		End Set
	End Property

	Private _NotifyStamp As String

	'/// <summary>Timestamp string for the most recent notification</summary>
	Public Property NotifyStamp() As String
		Get
			Return _NotifyStamp
		End Get
		Set(ByVal value As String)
			_NotifyStamp = value
		End Set
	End Property

	'=============================================================================================================
	Private _MonitorParams As MonitorResponse
	'/// <summary>Optional property bag for parameters or response information from remote monitor tests</summary>
	Public Property MonitorParams() As MonitorResponse
		Get
			Return _MonitorParams
		End Get
		Set(ByVal value As MonitorResponse)
			_MonitorParams = value
		End Set
	End Property

	Private _ExtSuperParams As ExtSuperResponse
	'/// <summary>Optional property bag for parameters or response information from remote extended super tests</summary>
	Public Property ExtSuperParams() As ExtSuperResponse
		Get
			Return _ExtSuperParams
		End Get
		Set(ByVal value As ExtSuperResponse)
			_ExtSuperParams = value
		End Set
	End Property

	Private _FirePanelParams As FirePanelData
    '/// <summary>Optional property bag for parameters or response information from remote fire panel tests</summary>
    Public Property FirePanelParams() As FirePanelData
        Get
            Return _FirePanelParams
        End Get
        Set(ByVal value As FirePanelData)
            _FirePanelParams = value
        End Set
    End Property
    '=============================================================================================================

    '/// <summary>Class constructor method [Default]</summary>
    Public Sub New()
		' The result bags are left Nothing by every constructor.
		ItemID = ""
		Result = Enums.TestResults.NoTestsRun
		NotifyStamp = ""
	End Sub

	'/// <summary>Class constructor method [ID string provided]</summary>
	Public Sub New(ByVal IDVal As String)
		' All three values are reset first. The supplied ID is then written straight to the field,
		' bypassing the setter, and Nothing is stored as given.
		ItemID = "" : Result = Enums.TestResults.NoTestsRun : NotifyStamp = ""
		Try
			'Store ID value
			_ItemID = IDVal

		Catch e As Exception
			'Trace this error
			System.Diagnostics.Trace.WriteLine(e.ToString)

		End Try
	End Sub

	'/// <summary>Class constructor method [TestResult value provided]</summary>
	Public Sub New(ByVal ResultVal As Enums.TestResults)
		' The ID stays empty; only the result code is taken from the argument.
		ItemID = "" : Result = Enums.TestResults.NoTestsRun : NotifyStamp = ""
		Try
			'Store result value
			_Result = ResultVal

		Catch e As Exception
			'Trace this error
			System.Diagnostics.Trace.WriteLine(e.ToString)

		End Try
	End Sub

	'/// <summary>Class constructor method [ID string/TestResult value provided]</summary>
	Public Sub New(ByVal IDVal As String, ByVal ResultVal As Enums.TestResults)
		' Both the ID and the result are written to the fields after the defaults are set.
		ItemID = "" : Result = Enums.TestResults.NoTestsRun : NotifyStamp = ""
		Try
			'Store ID/Result values
			_ItemID = IDVal
			_Result = ResultVal

		Catch e As Exception
			'Trace this error
			System.Diagnostics.Trace.WriteLine(e.ToString)

		End Try
	End Sub

End Class
End Namespace
