' Holds the syslog options (log level, whether to send an initial message, status interval) and a
' list of SyslogAddress destinations. Every read or write of that list happens under m_ListLock.
' Reads hand out either cloned addresses or plain address strings, while SetAddressList stores the
' caller's own instances. Entries that are Nothing or whose address is blank are removed by both
' SetAddressList and Validate. Validate also resets an out-of-range log level or status time to
' the defaults in ServerParams.
Imports MonitorGlobals

Namespace Settings
''' <summary>
''' A Collection of all SysLog Settings
''' </summary>
Public Class SyslogSettings
	Inherits EventArgs
	Implements ICloneable

	''' <summary>
	''' Guards m_Addrs only. LogLevel, InitMsg and StatusTime are read and written without this
	''' lock.
	''' </summary>
	Private m_ListLock As New Object
	Private m_Addrs As List(Of SyslogAddress) = Nothing
	Public Property LogLevel() As Enums.LogLevels
	Public Property InitMsg() As Boolean
	Public Property StatusTime() As Integer

	Public Sub New()
		Me.LogLevel = Enums.LogLevels.All
		Me.InitMsg = True
		Me.StatusTime = SYSLOG_DEF_STATUS_TIME
		Me.m_Addrs = New List(Of SyslogAddress)
	End Sub

	Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
		Return Me.Clone()
	End Function

	Public Function Clone() As SyslogSettings
		Dim l_Addr As SyslogAddress
		Dim l_NewAddr As SyslogAddress
		Dim l_NewSettings As SyslogSettings
		Dim lstAddrs As List(Of SyslogAddress)

		Try
			' Holding the lock while copying means the address list cannot change partway through
			' the copy. The new object has its own lock and its own list.
			SyncLock Me.m_ListLock
				l_NewSettings = New SyslogSettings
				l_NewSettings.LogLevel = Me.LogLevel
				l_NewSettings.InitMsg = Me.InitMsg
				l_NewSettings.StatusTime = Me.StatusTime

				lstAddrs = New List(Of SyslogAddress)
				If (Me.m_Addrs IsNot Nothing) Then
					For Each l_Addr In Me.m_Addrs
						If (l_Addr IsNot Nothing) Then
							l_NewAddr = l_Addr.Clone
							lstAddrs.Add(l_NewAddr)
						End If
					Next
				End If
				' SetAddressList skips addresses that are not defined, so the copy can hold fewer
				' entries than the original.
				l_NewSettings.SetAddressList(lstAddrs)
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
			' On failure the method returns Nothing, which ServerSettings.Clone then stores as the
			' copy's Syslog section.
			Return Nothing
		End Try

		Return l_NewSettings
	End Function

	''' <summary>
	''' The scalar options are compared first. Only if they all match are the address lists
	''' compared. If obj is not a SyslogSettings, or an exception is caught, result stays at its
	''' default of False.
	''' </summary>
	Public Overrides Function Equals(obj As Object) As Boolean
		Dim result As Boolean
		Try
			Dim l_Item As Integer
			Dim lSettings As SyslogSettings = TryCast(obj, SyslogSettings)
			If (lSettings IsNot Nothing) Then
				If (Me.LogLevel <> lSettings.LogLevel) Then
					result = False   'different loglevel
				ElseIf (Me.InitMsg <> lSettings.InitMsg) Then
					result = False   'different initmsg
				ElseIf (Me.StatusTime <> lSettings.StatusTime) Then
					result = False   'different statustime
				Else
					'check addresses
					Dim l_NewList As List(Of SyslogAddress) = lSettings.GetAddressList

					' The other side's list comes from GetAddressList, which holds clones of its
					' defined entries only. This side's m_Addrs is used as stored.
					SyncLock Me.m_ListLock
						If (Me.m_Addrs.Count <> l_NewList.Count) Then
							result = False
						ElseIf (Me.m_Addrs.Count = 0) Then
							result = True
						Else
							' The comparison is by position. Lists holding [A,B] and [B,A] are not
							' equal. result is set True only when the last index matches.
							For l_Item = 0 To Me.m_Addrs.Count - 1
								If (Me.m_Addrs(l_Item).Equals(l_NewList(l_Item)) = False) Then
									result = False
									Exit For
								ElseIf (l_Item = (Me.m_Addrs.Count - 1)) Then
									result = True
								End If
							Next
						End If
					End SyncLock
				End If
			End If
		Catch ex As Exception
		End Try
		Return result
	End Function

	''' <summary>
	''' Returns True at the first address that is both enabled and defined. Leaving through Return
	''' inside SyncLock still releases the lock.
	''' </summary>
	Public Function AnyActive() As Boolean
		Try
			SyncLock Me.m_ListLock
				If (Me.m_Addrs IsNot Nothing) Then
					For Each l_Addr In Me.m_Addrs
						If (l_Addr IsNot Nothing) Then
							If (l_Addr.Enabled = True AndAlso l_Addr.IsDefined = True) Then Return True
						End If
					Next
				End If
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return False
	End Function

	''' <summary>
	''' Duplicate addresses are kept only once. Two enabled, defined entries with Address "A" plus
	''' one with "B" give ["A","B"] in list order. Disabled entries are left out even when their
	''' address is defined.
	''' </summary>
	Public Function GetActiveList() As List(Of String)
		Dim lItems As New List(Of String)
		Try
			SyncLock Me.m_ListLock
				If (Me.m_Addrs IsNot Nothing) Then
					For Each l_Addr In Me.m_Addrs
						If (l_Addr IsNot Nothing) Then
							If (l_Addr.Enabled = True AndAlso l_Addr.IsDefined = True) Then
								If (lItems.Contains(l_Addr.Address) = False) Then
									lItems.Add(l_Addr.Address)
								End If
							End If
						End If
					Next
				End If
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return lItems
	End Function

	''' <summary>
	''' Creates a copy of the list of Syslog Addresses and retults
	''' </summary>
	Public Function GetAddressList() As List(Of SyslogAddress)
		' The caller gets clones, so changing the returned items or the returned list does not
		' affect the stored settings. Entries with a blank address are left out.
		Dim lItems As New List(Of SyslogAddress)
		Try
			SyncLock Me.m_ListLock
				If (Me.m_Addrs IsNot Nothing) Then
					For Each l_Addr In Me.m_Addrs
						If (l_Addr IsNot Nothing AndAlso l_Addr.IsDefined = True) Then lItems.Add(l_Addr.Clone)
					Next
				End If
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
		Return lItems
	End Function

	''' <summary>
	''' Sets the list of Syslog addresses
	''' </summary>
	Public Function SetAddressList(ByVal lst As List(Of SyslogAddress)) As Boolean
		' The stored list keeps the caller's own SyslogAddress instances rather than clones, so
		' later changes the caller makes to those objects show through. Passing Nothing empties
		' the list. The method returns False only when an exception is caught.
		Try
			SyncLock Me.m_ListLock
				If (Me.m_Addrs Is Nothing) Then
					Me.m_Addrs = New List(Of SyslogAddress)
				Else
					Me.m_Addrs.Clear()
				End If
				If (lst IsNot Nothing) Then
					For Each l_Item In lst
						If (l_Item IsNot Nothing AndAlso l_Item.IsDefined = True) Then Me.m_Addrs.Add(l_Item)
					Next
				End If
			End SyncLock
			Return True
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
			Return False
		End Try
	End Function

	Public Sub Validate(params As ServerParams)
		Dim l_Index As Integer

		Try
			'If Status Time has not been defined, set default
			If ([Enum].IsDefined(GetType(Enums.LogLevels), Me.LogLevel) = False) Then Me.LogLevel = params.Syslog_DefLogLevel
			If (params.ValidSyslogStatusTime(Me.StatusTime) = False) Then Me.StatusTime = params.Syslog_DefStatusTime

			SyncLock Me.m_ListLock
				'If Syslog Addresses were not collected, create an object
				If (Me.m_Addrs Is Nothing) Then
					Me.m_Addrs = New List(Of SyslogAddress)
				ElseIf (Me.m_Addrs.Count > 0) Then
					'Validate each address
					For l_Index = Me.m_Addrs.Count - 1 To 0 Step -1
						' The loop runs backwards so that RemoveAt only shifts indexes that have
						' already been visited.
						If (Me.m_Addrs(l_Index) Is Nothing) Then
							Me.m_Addrs.RemoveAt(l_Index)
						Else
							' Validate clears an enabled entry with a blank address, so the
							' IsDefined check that follows removes it. Disabled blank entries are
							' removed by the same check.
							Me.m_Addrs(l_Index).Validate()
							If (Me.m_Addrs(l_Index).IsDefined = False) Then Me.m_Addrs.RemoveAt(l_Index)
						End If
					Next
				End If
			End SyncLock
		Catch ex As Exception
			Trace.WriteLine(ex.ToString)
		End Try
	End Sub
End Class
End Namespace
