Option Explicit On
Option Strict On
Imports System.Threading

Namespace DataItems
'/// <summary>Wrapper to allow clients to respond to a MailServer test</summary>
Public Class TestClient
    Inherits TestBase
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Methods Added for TestClient"
    '/// <summary>Flag set to indicate item is selected for data operations</summary>
    Private m_IsSelected As Boolean = False
    Public Property IsSelected() As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(ByVal value As Boolean)
            If m_IsSelected <> value Then
                m_IsSelected = value
                Me.NotifyPropertyChanged(NameOf(IsSelected))
            End If
        End Set
    End Property

	'/// <summary>Associated network mask string [localhost only]</summary>
	Private m_NetMask As String = ""
	Public Property NetMask() As String
		Get
			Return m_NetMask
		End Get
		Set(ByVal value As String)
            ' StrComp treats Nothing and "" as equal, so switching between them stores nothing and
            ' raises no event.
            If (StrComp(m_NetMask, value) <> 0) Then
                m_NetMask = value 'Store new mask value
                ' A mask change only flags a rebuild. Subnet keeps its old value until
                ' RefreshSubnet runs.
                m_BuildSubnet = True 'Force rebuild of subnet
                Me.NotifyPropertyChanged(NameOf(NetMask))
            End If
        End Set
	End Property

	'/// <summary>Associated IP network string [localhost only]</summary>
	Private m_Subnet As String = ""
	Public ReadOnly Property Subnet() As String
		Get
			Return m_Subnet
		End Get
	End Property

	'/// <summary>Flag indicating that the subnet value must be rebuilt</summary>
	Private m_BuildSubnet As Boolean = False

	'/// <summary>Forces rebuild of subnet value from client IP and mask values</summary>
	Public Sub RefreshSubnet()
		RefreshSubnet(m_NetMask, False)
	End Sub

	'/// <summary>Forces rebuild of subnet value from client IP and mask values</summary>
	Public Sub RefreshSubnet(ByVal mask As String)
		RefreshSubnet(mask, False)
	End Sub

	'/// <summary>Forces rebuild of subnet value from client IP and mask values</summary>
	Public Sub RefreshSubnet(ByVal mask As String, ByVal ForceBuild As Boolean)
		Try
            'Store new value
            NetMask = mask
            If ForceBuild = True Or m_BuildSubnet = True Then	'Check for rebuild
                'Rebuild subnet value
                Dim NewSubnet As String = Support.IPSupport.GetNetworkString(DisplayIP, m_NetMask)
                If StrComp(m_Subnet, NewSubnet) <> 0 Then
                    m_Subnet = NewSubnet
                    Me.NotifyPropertyChanged(NameOf(Subnet))
                End If
                ' The flag is cleared only after a successful build. If GetNetworkString throws,
                ' the flag stays set and the next call retries.
                m_BuildSubnet = False 'Reset rebuild flag
            End If

        Catch e As Exception
            'Trace the error
            Trace.WriteLine(e.ToString)

        End Try
	End Sub

#End Region

#Region "Property Overrides"
	'/// <summary>The unique identifier for this TestBase object</summary>
	Public Overrides Property ItemID() As String
		Get
			Return MyBase.ItemID
		End Get
		Set(ByVal value As String)
            If StrComp(MyBase.ItemID, value) <> 0 Then
                MyBase.ItemID = value
                Me.NotifyPropertyChanged(NameOf(ItemID))
                ' HasValidID is derived from ItemID, so bindings to it must refresh too.
                Me.NotifyPropertyChanged(NameOf(HasValidID))
            End If
        End Set
	End Property

	'/// <summary>Alternate identifier string (usually IP/Port) for display</summary>
	Public Overrides Property Title() As String
		Get
			Return MyBase.Title
		End Get
		Set(ByVal value As String)
            If StrComp(MyBase.Title, value) <> 0 Then
                MyBase.Title = value
                Me.NotifyPropertyChanged(NameOf(Title))
            End If
        End Set
	End Property

	'/// <summary>User specified description or additional information</summary>
	Public Overrides Property Description() As String
		Get
			Return MyBase.Description
		End Get
		Set(ByVal value As String)
            If StrComp(MyBase.Description, value) <> 0 Then
                MyBase.Description = value
                Me.NotifyPropertyChanged(NameOf(Description))
            End If
        End Set
	End Property

	'/// <summary>Optional MAC address for this device</summary>
	Public Overrides Property MacAddress() As String
		Get
			Return MyBase.MacAddress
		End Get
		Set(ByVal value As String)
            If StrComp(MyBase.MacAddress, value) <> 0 Then
                MyBase.MacAddress = value
                Me.NotifyPropertyChanged(NameOf(MacAddress))
            End If
        End Set
	End Property

	'/// <summary>Optional specific device type mapped to service table</summary>
	Public Overrides Property DevType() As Integer
		Get
			Return MyBase.DevType
		End Get
		Set(ByVal value As Integer)
            If MyBase.DevType <> value Then
                MyBase.DevType = value
                Me.NotifyPropertyChanged(NameOf(DevType))
            End If
        End Set
	End Property

	'/// <summary>Testing method</summary>
	Public Overrides Property TestMethod() As Enums.TestMethods
		Get
			Return MyBase.TestMethod
		End Get
		Set(ByVal value As Enums.TestMethods)
            If MyBase.TestMethod <> value Then
                MyBase.TestMethod = value
                Me.NotifyPropertyChanged(NameOf(TestMethod))
            End If
        End Set
	End Property

	'/// <summary>Local client connection type</summary>
	Public Overrides Property ItemType() As Enums.TestTypes
		Get
			Return MyBase.ItemType
		End Get
		Set(ByVal value As Enums.TestTypes)
            If MyBase.ItemType <> value Then
                MyBase.ItemType = value
                m_BuildSubnet = True
                Me.NotifyPropertyChanged(NameOf(ItemType))
                ' The connection type changes which address DisplayIP reports, so the subnet must
                ' be rebuilt and DisplayIP re-read.
                Me.NotifyPropertyChanged(NameOf(DisplayIP))
            End If
        End Set
	End Property

	'/// <summary>Primary string identifier for test endpoint [IP address or comport]</summary>
	Public Overrides Property PrimaryIP() As String
		Get
			Return MyBase.PrimaryIP
		End Get
		Set(ByVal value As String)
            If StrComp(MyBase.PrimaryIP, value) <> 0 Then
                MyBase.PrimaryIP = value
                m_BuildSubnet = True
                Me.NotifyPropertyChanged(NameOf(PrimaryIP))
                Me.NotifyPropertyChanged(NameOf(DisplayIP))
            End If
        End Set
	End Property

	'/// <summary>Optional secondary local identifier for this TestBase object</summary>
	Public Overrides Property SecondaryIP() As String
		Get
			Return MyBase.SecondaryIP
		End Get
		Set(ByVal value As String)
            If StrComp(MyBase.SecondaryIP, value) <> 0 Then
                MyBase.SecondaryIP = value
                Me.NotifyPropertyChanged(NameOf(SecondaryIP))
            End If
        End Set
	End Property

	'/// <summary>Optional tertiary local identifier for this TestBase object</summary>
	Public Overrides Property VirtualIP() As String
		Get
			Return MyBase.VirtualIP
		End Get
		Set(ByVal value As String)
            If StrComp(MyBase.VirtualIP, value) <> 0 Then
                MyBase.VirtualIP = value
                m_BuildSubnet = True
                Me.NotifyPropertyChanged(NameOf(VirtualIP))
                Me.NotifyPropertyChanged(NameOf(DisplayIP))
            End If
        End Set
	End Property

	'/// <summary>Optional port value for socket based testing</summary>
	Public Overrides Property Port() As Integer
		Get
			Return MyBase.Port
		End Get
		Set(ByVal value As Integer)
            If MyBase.Port <> value Then
                MyBase.Port = value
                Me.NotifyPropertyChanged(NameOf(Port))
            End If
        End Set
	End Property

	'/// <summary>If True, test has been disabled</summary>
	Public Overrides Property Disabled() As Boolean
		Get
			Return MyBase.Disabled
		End Get
		Set(ByVal value As Boolean)
            If MyBase.Disabled <> value Then
                MyBase.Disabled = value
                Me.NotifyPropertyChanged(NameOf(Disabled))
                ' ResultMsg and TestAllowed both depend on Disabled and are refreshed with it.
                Me.NotifyPropertyChanged(NameOf(ResultMsg))
                Me.NotifyPropertyChanged(NameOf(TestAllowed))
            End If
        End Set
	End Property

	'/// <summary>Current test result value</summary>
	Public Overrides Property Result() As Enums.TestResults
		Get
			Return MyBase.Result
		End Get
		Set(ByVal value As Enums.TestResults)
            If MyBase.Result <> value Then
                ' Status is derived from Result. It is captured before and after the change so
                ' that Status is announced only when it actually moves.
                Dim OldStatus As Enums.TestStates = MyBase.Status
                MyBase.Result = value
                Dim NewStatus As Enums.TestStates = MyBase.Status
                Me.NotifyPropertyChanged(NameOf(Result))
                Me.NotifyPropertyChanged(NameOf(ResultMsg))
                If OldStatus <> NewStatus Then Me.NotifyPropertyChanged(NameOf(Status))
            End If
        End Set
	End Property

	'/// <summary>Timestamp string for the most recent notification</summary>
	Public Overrides Property NotifyStamp() As String
		Get
			Return MyBase.NotifyStamp
		End Get
		Set(ByVal value As String)
            If StrComp(MyBase.NotifyStamp, value) <> 0 Then
                MyBase.NotifyStamp = value
                Me.NotifyPropertyChanged(NameOf(NotifyStamp))
            End If
        End Set
	End Property

	'=============================================================================================================
	'/// <summary>Optional property bag for storing monitor parameters [Ignored by test execution engine]</summary>
	'/// <remarks>Generally contains information from the response received during the most recent monitor test</remarks>
	Public Overrides Property MonitorParams() As MonitorResponse
		Get
			Return MyBase.MonitorParams
		End Get
		Set(ByVal value As MonitorResponse)
			' An event is raised when the bag appears, disappears or its settings differ. When
			' both bags are present and match, the new reference is still stored silently. When
			' both are Nothing, nothing happens.
			Dim DoNotify As Boolean = False
			Try
				If MyBase.MonitorParams Is Nothing And Not value Is Nothing Then
					MyBase.MonitorParams = value
					DoNotify = True
				ElseIf Not MyBase.MonitorParams Is Nothing And value Is Nothing Then
					MyBase.MonitorParams = Nothing
					DoNotify = True
				ElseIf Not MyBase.MonitorParams Is Nothing And Not value Is Nothing Then
					If Not MyBase.MonitorParams.SettingsMatch(value) Then DoNotify = True
					MyBase.MonitorParams = value
				End If

			Catch e As Exception
				'Set new value and notify
				DoNotify = True
				' If the comparison throws, the bag is cleared and listeners are told, so no stale
				' values stay bound.
				MyBase.MonitorParams = Nothing
				Trace.WriteLine(e.ToString)

			Finally
				If DoNotify Then Me.NotifyPropertyChanged(NameOf(MonitorParams))
			End Try
		End Set
	End Property

	'/// <summary>Optional property bag for storing extended super parameters [Ignored by test execution engine]</summary>
	'/// <remarks>Generally contains information from the response received during the most recent extended super test</remarks>
	Public Overrides Property ExtSuperParams() As ExtSuperResponse
		Get
			Return MyBase.ExtSuperParams
		End Get
		Set(ByVal value As ExtSuperResponse)
			' Same store and notify rules as MonitorParams.
			Dim DoNotify As Boolean = False
			Try
				If MyBase.ExtSuperParams Is Nothing And Not value Is Nothing Then
					MyBase.ExtSuperParams = value
					DoNotify = True
				ElseIf Not MyBase.ExtSuperParams Is Nothing And value Is Nothing Then
					MyBase.ExtSuperParams = Nothing
					DoNotify = True
				ElseIf Not MyBase.ExtSuperParams Is Nothing And Not value Is Nothing Then
					If Not MyBase.ExtSuperParams.SettingsMatch(value) Then DoNotify = True
					MyBase.ExtSuperParams = value
				End If

			Catch e As Exception
				'Set new value and notify
				DoNotify = True
				MyBase.ExtSuperParams = Nothing
				Trace.WriteLine(e.ToString)

			Finally
				If DoNotify Then Me.NotifyPropertyChanged(NameOf(ExtSuperParams))
			End Try
		End Set
	End Property

    '/// <summary>Optional property bag for storing fire panel parameters [Ignored by test execution engine]</summary>
    '/// <remarks>Generally contains information from the response received during the most recent fire panel test with device status</remarks>
    Public Overrides Property FirePanelParams() As FirePanelData
        Get
            Return MyBase.FirePanelParams
        End Get
        Set(ByVal value As FirePanelData)
            ' Same store and notify rules as MonitorParams.
            Dim DoNotify As Boolean = False
            Try
                If MyBase.FirePanelParams Is Nothing And Not value Is Nothing Then
                    MyBase.FirePanelParams = value
                    DoNotify = True
                ElseIf Not MyBase.FirePanelParams Is Nothing And value Is Nothing Then
                    MyBase.FirePanelParams = Nothing
                    DoNotify = True
                ElseIf Not MyBase.FirePanelParams Is Nothing And Not value Is Nothing Then
                    If Not MyBase.FirePanelParams.SettingsMatch(value) Then DoNotify = True
                    MyBase.FirePanelParams = value
                End If

            Catch e As Exception
                'Set new value and notify
                DoNotify = True
                MyBase.FirePanelParams = Nothing
                Trace.WriteLine(e.ToString)

            Finally
                If DoNotify Then Me.NotifyPropertyChanged(NameOf(FirePanelParams))
            End Try
        End Set
    End Property
#End Region

    '/// <summary>Event triggered when individual property values have changed</summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handler exceptions are traced and swallowed so a setter never fails on a subscriber.
    ''' Handlers after the failing one in the invocation list are not called for that change.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))

        Catch e As Exception
            'Trace this error
            Trace.WriteLine(e.ToString)

        End Try
    End Sub

End Class
End Namespace
