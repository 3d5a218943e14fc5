' Holds the e-mail notification configuration: sender and recipient strings, SMTP host and port,
' timeouts, security mode, credentials, buffering and mode flags, plus a list of send times stored
' as minutes after midnight. Only the time list is guarded by m_ListLock. GetMailTimes and
' SetMailTimes copy it out and in, so callers never hold the internal list, and Equals, Clone and
' Validate take the same lock. Validate repairs fields against a ServerParams, and
' SetTimesFromString parses a comma-separated list. InitForDownload blanks the password and
' records in UseCurrentPasswd that one existed; CheckForMergePassword later reads that flag to
' copy the password from another instance.
Namespace Settings
Public Class MailSettings
    Implements ICloneable

    ' *** Constants
    Private Const MAIL_TIME_MIN As Integer = 0
    Private Const MAIL_TIME_MAX As Integer = (23 * 60) + 59  ' 11:59 pm

    ' *** Variables
    Private m_ListLock As New Object
    ''' <summary>
    ''' The constructor replaces this with an empty list, but GetMailTimes, SetMailTimes and
    ''' Validate still handle Nothing.
    ''' </summary>
    Private m_MailTimes As List(Of Integer) = Nothing

    Private _Enabled As Boolean
    Private _FromAddress As String
    Private _ToAddressList As String
    Private _Domain As String
    Private _Host As String
    Private _Port As Integer
    Private _ServerTimeout As Integer
    Private _UseSSL As Boolean
    Private _SecureType As Enums.SecureMailTypes
    Private _IgnoreCerts As Boolean
    Private _AuthRequired As Boolean
    Private _UserName As String
    Private _Passwd As String
    Private _UseCurrentPasswd As Boolean
    Private _BufferMultiple As Boolean
    Private _BufferTimeout As Integer
    Private _MailMode As Enums.MailModes
    Private _SendNormal As Boolean
    Private _InitMsg As Boolean

    ' *** Properties
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property
    Public Property FromAddress() As String
        Get
            Return _FromAddress
        End Get
        Set(ByVal value As String)
            _FromAddress = value
        End Set
    End Property
    Public Property ToAddressList() As String
        Get
            Return _ToAddressList
        End Get
        Set(ByVal value As String)
            _ToAddressList = value
        End Set
    End Property
    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property
    Public Property Host() As String
        Get
            Return _Host
        End Get
        Set(ByVal value As String)
            _Host = value
        End Set
    End Property
    Public Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
        End Set
    End Property
    Public Property ServerTimeout() As Integer
        Get
            Return _ServerTimeout
        End Get
        Set(ByVal value As Integer)
            _ServerTimeout = value
        End Set
    End Property
    Public Property UseSSL() As Boolean
        Get
            Return _UseSSL
        End Get
        Set(ByVal value As Boolean)
            _UseSSL = value
        End Set
    End Property
    Public Property SecureType() As Enums.SecureMailTypes
        Get
            Return _SecureType
        End Get
        Set(ByVal value As Enums.SecureMailTypes)
            _SecureType = value
        End Set
    End Property
    Public Property IgnoreCerts() As Boolean
        Get
            Return _IgnoreCerts
        End Get
        Set(ByVal value As Boolean)
            _IgnoreCerts = value
        End Set
    End Property
    Public Property AuthRequired() As Boolean
        Get
            Return _AuthRequired
        End Get
        Set(ByVal value As Boolean)
            _AuthRequired = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    Public Property Passwd() As String
        Get
            Return _Passwd
        End Get
        Set(ByVal value As String)
            _Passwd = value
        End Set
    End Property
    ''' <summary>
    ''' InitForDownload sets this flag when a password was present, and CheckForMergePassword
    ''' consumes it (resets it to False). Validate also clears it whenever Passwd is empty.
    ''' </summary>
    Public Property UseCurrentPasswd() As Boolean
        'NOTE: This property is only used for clients, and only during the download operation (Server should not use this flag!)
        'NOTE: Another flag "PasswdIsSet", which is not strictly needed, could be used
        Get
            Return _UseCurrentPasswd
        End Get
        Set(ByVal value As Boolean)
            _UseCurrentPasswd = value
        End Set
    End Property
    Public Property BufferMultiple() As Boolean
        Get
            Return _BufferMultiple
        End Get
        Set(ByVal value As Boolean)
            _BufferMultiple = value
        End Set
    End Property
    Public Property BufferTimeout() As Integer
        Get
            Return _BufferTimeout
        End Get
        Set(ByVal value As Integer)
            _BufferTimeout = value
        End Set
    End Property
    Public Property MailMode() As Enums.MailModes
        Get
            Return _MailMode
        End Get
        Set(ByVal value As Enums.MailModes)
            _MailMode = value
        End Set
    End Property
    Public Property SendNormal() As Boolean
        Get
            Return _SendNormal
        End Get
        Set(ByVal value As Boolean)
            _SendNormal = value
        End Set
    End Property
    Public Property InitMsg() As Boolean
        Get
            Return _InitMsg
        End Get
        Set(ByVal value As Boolean)
            _InitMsg = value
        End Set
    End Property

    ' *** Constructor(s)
    Public Sub New()
        MyBase.New()
        ' *** Default Properties
        Me.Enabled = False
        Me.FromAddress = ""
        Me.ToAddressList = ""
        Me.Domain = ""
        Me.Host = ""
        Me.Port = MAIL_DEF_PORT
        Me.ServerTimeout = MAIL_DEF_SERVER_TIMEOUT
        Me.UseSSL = False
        ' The default SecureType is STARTTLS while UseSSL stays False; SynchUseSslFlag recomputes
        ' UseSSL from SecureType and Port only when it is called.
        Me.SecureType = Enums.SecureMailTypes.STARTTLS
        Me.IgnoreCerts = False
        Me.AuthRequired = False
        Me.UserName = ""
        Me.Passwd = ""
        Me.UseCurrentPasswd = False
        Me.BufferMultiple = True
        Me.BufferTimeout = MAIL_DEF_BUFFER_TIMEOUT
        Me.MailMode = Enums.MailModes.UseTime
        Me.SendNormal = False
        Me.InitMsg = False
        Me.m_MailTimes = New List(Of Integer)
    End Sub

    ' *** Functions
    Public Shared Function MailTimeToString(ByVal TimeVal As Integer, ByVal ShortFormat As Boolean) As String
        ' Convert mail time to hh:mm AM (or PM)

        Dim lRet As String = String.Empty
        Dim lHours As Integer
        Dim lMin As Integer
        Dim lAMPM As String

        Try
            If ValidMailTime(TimeVal) Then
                lHours = TimeVal \ 60
                lMin = TimeVal Mod 60
                If lHours < 12 Then
                    lAMPM = "AM"
                    If lHours = 0 Then lHours = 12
                Else
                    lAMPM = "PM"
                    If lHours > 12 Then lHours -= 12
                End If
                Dim lTempMin As String
                If lMin < 10 Then
                    lTempMin = $"0{lMin}"
                Else
                    lTempMin = CStr(lMin)
                End If
                ' The short form such as "1PM" has no room for minutes, so any nonzero minute
                ' forces the long format.
                If lMin > 0 Then ShortFormat = False
                If ShortFormat Then
                    lRet = $"{lHours}{lAMPM}"
                Else
                    lRet = $"{lHours}:{lTempMin} {lAMPM}"
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return lRet
    End Function
    ''' <summary>
    ''' Both ends are inclusive: 0 and 1439 are valid, while -1 and 1440 are not.
    ''' </summary>
    Public Shared Function ValidMailTime(ByVal value As Integer) As Boolean
        If (value >= MAIL_TIME_MIN) And (value <= MAIL_TIME_MAX) Then
            Return True
        Else
            Return False
        End If
    End Function

    ' *** Properties
    Public ReadOnly Property AllowBuffering() As Boolean
        Get
            If (Me.MailMode = Enums.MailModes.UseTime) AndAlso Me.BufferMultiple Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns True only when the settings are enabled, in UseTime mode and SendNormal is set.
    ''' Otherwise the getter ends without a Return and yields the Boolean default False.
    ''' </summary>
    Public ReadOnly Property AllowSendItemNormal() As Boolean
        Get
            If Me.Enabled AndAlso (Me.MailMode = Enums.MailModes.UseTime) AndAlso Me.SendNormal Then
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same conditions as AllowSendItemNormal plus InitMsg; otherwise it falls through to
    ''' False.
    ''' </summary>
    Public ReadOnly Property AllowSendInitMsg() As Boolean
        Get
            If Me.Enabled AndAlso (Me.MailMode = Enums.MailModes.UseTime) AndAlso Me.SendNormal And Me.InitMsg Then
                Return True
            End If
        End Get
    End Property

    ' *** Interfaces
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Compares every property in turn and stops at the first difference. Only when all scalar
        ' fields match are the two mail time lists compared.
        Try
            Dim lRet As Boolean = False
            Dim new_obj As MailSettings = TryCast(obj, MailSettings)
            If new_obj IsNot Nothing Then
                If Me.Enabled <> new_obj.Enabled Then
                    lRet = False
                ElseIf StrComp(Me.FromAddress, new_obj.FromAddress) <> 0 Then
                    lRet = False
                ElseIf StrComp(Me.ToAddressList, new_obj.ToAddressList) <> 0 Then
                    lRet = False
                ElseIf StrComp(Me.Domain, new_obj.Domain) <> 0 Then
                    lRet = False
                ElseIf StrComp(Me.Host, new_obj.Host) <> 0 Then
                    lRet = False
                ElseIf Me.Port <> new_obj.Port Then
                    lRet = False
                ElseIf Me.ServerTimeout <> new_obj.ServerTimeout Then
                    lRet = False
                ElseIf Me.UseSSL <> new_obj.UseSSL Then
                    lRet = False
                ElseIf Me.SecureType <> new_obj.SecureType Then
                    lRet = False
                ElseIf Me.IgnoreCerts <> new_obj.IgnoreCerts Then
                    lRet = False
                ElseIf Me.AuthRequired <> new_obj.AuthRequired Then
                    lRet = False
                ElseIf StrComp(Me.UserName, new_obj.UserName) <> 0 Then
                    lRet = False
                ElseIf StrComp(Me.Passwd, new_obj.Passwd) <> 0 Then
                    lRet = False
                ElseIf Me.UseCurrentPasswd <> new_obj.UseCurrentPasswd Then
                    lRet = False
                ElseIf Me.BufferMultiple <> new_obj.BufferMultiple Then
                    lRet = False
                ElseIf Me.BufferTimeout <> new_obj.BufferTimeout Then
                    lRet = False
                ElseIf Me.MailMode <> new_obj.MailMode Then
                    lRet = False
                ElseIf Me.SendNormal <> new_obj.SendNormal Then
                    lRet = False
                ElseIf Me.InitMsg <> new_obj.InitMsg Then
                    lRet = False
                Else
                    'NOTE: We need to check the mail times here on send... (Use Public Function)
                    Dim lNewTimes As List(Of Integer) = new_obj.GetMailTimes
                    SyncLock m_ListLock
                        ' Order matters here: [540, 600] and [600, 540] are unequal because
                        ' elements are compared index by index.
                        If Me.m_MailTimes.Count <> lNewTimes.Count Then
                            lRet = False
                        ElseIf Me.m_MailTimes.Count = 0 Then
                            lRet = True
                        Else
                            For X As Integer = 0 To Me.m_MailTimes.Count - 1
                                If Me.m_MailTimes(X) <> lNewTimes(X) Then
                                    lRet = False
                                    Exit For
                                ElseIf X = (Me.m_MailTimes.Count - 1) Then
                                    lRet = True
                                End If
                            Next
                        End If
                    End SyncLock
                End If
            End If
            Return lRet
        Catch ex As Exception
            ' Any exception during the comparison yields False.
            Return False
        End Try
    End Function
    Private Function IClone_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    ' *** Functions
    Public Function Clone() As MailSettings
        ' Holds the lock while copying; the GetMailTimes call below re-enters the same lock, which
        ' SyncLock allows on the same thread. The new instance gets its own list through
        ' SetMailTimes, so later changes to either time list do not affect the other.
        SyncLock m_ListLock
            Dim new_obj As New MailSettings
            new_obj.Enabled = Me.Enabled
            new_obj.FromAddress = Me.FromAddress
            new_obj.ToAddressList = Me.ToAddressList
            new_obj.Domain = Me.Domain
            new_obj.Host = Me.Host
            new_obj.Port = Me.Port
            new_obj.ServerTimeout = Me.ServerTimeout
            new_obj.UseSSL = Me.UseSSL
            new_obj.SecureType = Me.SecureType
            new_obj.IgnoreCerts = Me.IgnoreCerts
            new_obj.AuthRequired = Me.AuthRequired
            new_obj.UserName = Me.UserName
            new_obj.Passwd = Me.Passwd
            new_obj.UseCurrentPasswd = Me.UseCurrentPasswd
            new_obj.BufferMultiple = Me.BufferMultiple
            new_obj.BufferTimeout = Me.BufferTimeout
            new_obj.MailMode = Me.MailMode
            new_obj.SendNormal = Me.SendNormal
            new_obj.InitMsg = Me.InitMsg
            Dim lTmpTimes As List(Of Integer) = Me.GetMailTimes
            new_obj.SetMailTimes(lTmpTimes)
            Return new_obj
        End SyncLock
    End Function

    ' *** Methods
    Public Function GetMailTimes() As List(Of Integer)
        ' Returns a new list in every case, never Nothing and never the internal list; an
        ' exception leaves it empty.
        Dim lRet As New List(Of Integer)
        Try
            SyncLock m_ListLock
                If Me.m_MailTimes IsNot Nothing Then lRet.AddRange(Me.m_MailTimes)
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return lRet
    End Function
    ''' <summary>
    ''' Replaces the contents rather than the list object and copies the elements of lst, so the
    ''' caller's list stays separate. A Nothing argument empties the list. Values are not
    ''' range-checked here; Validate and SetTimesFromString do that.
    ''' </summary>
    Public Function SetMailTimes(ByVal lst As List(Of Integer)) As Boolean
        Try
            SyncLock Me.m_ListLock
                If Me.m_MailTimes Is Nothing Then
                    Me.m_MailTimes = New List(Of Integer)
                Else
                    Me.m_MailTimes.Clear()
                End If
                If lst IsNot Nothing Then Me.m_MailTimes.AddRange(lst)
            End SyncLock
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Derives UseSSL from SecureType: None gives False, STARTTLS gives True only when Port differs
    ''' from MAIL_DEF_PORT, and any other type gives True.
    ''' </summary>
    Public Function SynchUseSslFlag() As Boolean
        Try
            Select Case Me.SecureType
                Case Enums.SecureMailTypes.None
                    Me.UseSSL = False
                Case Enums.SecureMailTypes.STARTTLS
                    Me.UseSSL = If(Me.Port = MAIL_DEF_PORT, False, True)
                Case Else
                    Me.UseSSL = True
            End Select
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Trims each comma-separated entry and keeps only non-empty digit strings no longer than
    ''' "1439" (4 characters) whose value is in range. Repeats are dropped while first-seen order is
    ''' kept, so " 540, 1020,540, abc, 2000, " yields [540, 1020]. Null or whitespace input clears
    ''' the list. Returns True even if every entry was discarded; it returns False only on an
    ''' exception or a failed SetMailTimes.
    ''' </summary>
    Public Function SetTimesFromString(ByVal TimeStr As String) As Boolean
        Dim lRet As Boolean = True

        Try
            Dim lTmp As List(Of Integer) = New List(Of Integer)
            If Not String.IsNullOrWhiteSpace(TimeStr) Then
                Dim ary() As String = Split(TimeStr, ",")
                If ary.Length > 0 Then
                    Dim lHash As New HashSet(Of Integer)
                    Dim lMaxLen As Integer = CStr(MAIL_TIME_MAX).Length
                    For Each tmp_val As String In ary
                        tmp_val = Trim(tmp_val)
                        ' The length cap keeps CInt from seeing long digit strings; one side
                        ' effect is that "01439" is rejected even though its value is in range.
                        If (tmp_val.Length > 0) And (tmp_val.Length <= lMaxLen) Then
                            If StatusMonitor.Support.Validation.IsDigitString(tmp_val) Then
                                Dim lTmpVal As Integer = CInt(tmp_val)
                                If ValidMailTime(lTmpVal) AndAlso Not lHash.Contains(lTmpVal) Then
                                    lTmp.Add(lTmpVal)
                                    lHash.Add(lTmpVal)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            If Not SetMailTimes(lTmp) Then lRet = False
        Catch ex As Exception
            lRet = False
            Trace.WriteLine(ex.ToString)
        End Try
        Return lRet
    End Function
    ''' <summary>
    ''' Records in UseCurrentPasswd whether a password was present, then blanks Passwd.
    ''' CheckForMergePassword later uses the flag to recover the password from another instance.
    ''' </summary>
    Public Sub InitForDownload()
        If String.IsNullOrEmpty(Me.Passwd) Then
            Me.UseCurrentPasswd = False
        Else
            Me.UseCurrentPasswd = True
        End If
        Me.Passwd = ""
    End Sub
    ''' <summary>
    ''' If UseCurrentPasswd is not set, nothing changes and True is returned. Otherwise the flag and
    ''' Passwd are cleared first, so a failed match leaves no password. Without authentication,
    ''' UserName is also cleared. With authentication, the password is copied from obj only when obj
    ''' also requires authentication and its UserName matches ignoring case. Every other path,
    ''' including an exception, ends without a Return and yields False.
    ''' </summary>
    Public Function CheckForMergePassword(obj As MailSettings) As Boolean
        Try
            If Not Me.UseCurrentPasswd Then
                Return True
            Else
                Me.UseCurrentPasswd = False
                Me.Passwd = "" 'Ensure in case logic below fails
                If Not Me.AuthRequired Then
                    Me.UserName = ""  'Ensure in case logic below fails
                    Return True
                Else
                    If obj IsNot Nothing AndAlso Me.AuthRequired = obj.AuthRequired AndAlso StrComp(Me.UserName, obj.UserName, CompareMethod.Text) = 0 Then
                        Me.Passwd = obj.Passwd
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Function

    ' *** Methods
    Public Sub Validate(ByVal [params] As ServerParams)
        Try
            If Not Me.AuthRequired Then
                Me.UserName = ""
                Me.Passwd = ""
            End If
            If String.IsNullOrEmpty(Me.Passwd) Then
                Me.UseCurrentPasswd = False
            End If
            ' The mail port is checked with PortRange.ValidFullPort, a different check from the
            ' ValidNormPort used for the control and relay ports.
            If Not StatusMonitor.Support.PortRange.ValidFullPort(Me.Port) Then
                Me.Port = [params].Mail_DefPort
                If Me.Port = 0 Then Me.Port = MAIL_DEF_PORT
            End If
            If Not [params].ValidMailServerTimeout(Me.ServerTimeout) Then
                Me.ServerTimeout = [params].Mail_DefServerTimeout
                If Me.ServerTimeout = 0 Then Me.ServerTimeout = MAIL_DEF_SERVER_TIMEOUT
            End If
            If Not [params].ValidMailBufferTimeout(Me.BufferTimeout) Then
                Me.BufferTimeout = [params].Mail_DefBufferTimeout
                If Me.BufferTimeout = 0 Then Me.BufferTimeout = MAIL_DEF_BUFFER_TIMEOUT
            End If
            ' MailMode keeps a defined value; otherwise it takes the server default if that is
            ' defined, or else UseTime.
            If Not [Enum].IsDefined(GetType(Enums.MailModes), Me.MailMode) Then
                If [Enum].IsDefined(GetType(Enums.MailModes), [params].Mail_DefMode) Then
                    Me.MailMode = [params].Mail_DefMode
                Else
                    Me.MailMode = Enums.MailModes.UseTime
                End If
            End If
            ' SecureType is kept if params.Mail_AllSecureTypes lists it. Otherwise
            ' params.Mail_DefSecureType is used if listed, and STARTTLS is used if not. A Nothing
            ' list fails both checks, so the result is STARTTLS.
            Dim lSecureTypeMatch As Boolean
            If [params].Mail_AllSecureTypes IsNot Nothing AndAlso [params].Mail_AllSecureTypes.Contains(Me.SecureType) Then lSecureTypeMatch = True
            If Not lSecureTypeMatch Then 'Not currently supported - try default
                If [params].Mail_AllSecureTypes IsNot Nothing AndAlso [params].Mail_AllSecureTypes.Contains([params].Mail_DefSecureType) Then
                    lSecureTypeMatch = True
                    Me.SecureType = [params].Mail_DefSecureType
                End If
                If Not lSecureTypeMatch Then  'Default not supported, use opportunistic
                    Me.SecureType = Enums.SecureMailTypes.STARTTLS
                End If
            End If
            'Check for duplicates and ensure [if present] only within range
            SyncLock m_ListLock
                If Me.m_MailTimes Is Nothing Then
                    Me.m_MailTimes = New List(Of Integer)
                ElseIf Me.m_MailTimes.Count > 0 Then
                    ' Send times apply only in UseSchedule mode, so any other mode discards them.
                    If Me.MailMode <> Enums.MailModes.UseSchedule Then
                        Me.m_MailTimes.Clear()
                    Else
                        Dim lHash As New HashSet(Of Integer)
                        ' Walks backwards so that RemoveAt does not shift entries still to be
                        ' visited. The last occurrence of each value is kept: [540, 2000, 600,
                        ' 540] becomes [600, 540].
                        For X As Integer = (Me.m_MailTimes.Count - 1) To 0 Step -1
                            Dim zTime As Integer = Me.m_MailTimes(X)
                            If Not ValidMailTime(zTime) Then
                                Me.m_MailTimes.RemoveAt(X)
                            ElseIf lHash.Contains(zTime) Then
                                Me.m_MailTimes.RemoveAt(X)
                            Else
                                lHash.Add(zTime)
                            End If
                        Next
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

End Class
End Namespace
