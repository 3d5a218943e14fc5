Imports MonitorContracts.Enums
Imports MonitorGlobals.StringUtils
Imports StatusMonitor.Support

Namespace Settings

    ''' <summary>
    ''' Broker publishing options. Passwd is blanked before download to clients, and
    ''' UseCurrentPasswd asks the server to restore the stored password on merge.
    ''' </summary>
    Public Class MQTTSettings : Implements ICloneable

        Public Property Enabled As Boolean = False

        Public Property InitMsg As Boolean = False

        Public Property ServerName As String = ""

        Public Property ServerPort As Integer = 0

        Public Property Topic As String = ""

        Public Property AuthRequired As Boolean = False

        Public Property UserName As String = ""

        Public Property Passwd As String = ""

        Public Property UseCurrentPasswd As Boolean = False

        Public Property UseSecure As Boolean = False

        Public Property MsgFormat As MQTTFormats = MQTTFormats.Decimal

        Public Property AreaID As String = ""

        'Readonly Properties
        Public ReadOnly Property AllowPublish() As Boolean
            Get
                Dim bRtn As Boolean
                ' Publishing needs Enabled plus a non-blank ServerName and Topic. ServerPort and
                ' credentials are not checked here.
                If (Me.Enabled) AndAlso (Not String.IsNullOrWhiteSpace(Me.ServerName)) AndAlso (Not String.IsNullOrWhiteSpace(Me.Topic)) Then
                    bRtn = True
                End If
                Return bRtn
            End Get
        End Property

        'Constructors
        Public Sub New()
            ' 1883 is the standard unencrypted MQTT port. It replaces the 0 from the property
            ' initializer.
            Me.ServerPort = MQTT_NORMAL_PORT
        End Sub

        'Methods
        Public Overrides Function Equals(obj As Object) As Boolean
            ' Compares every field, including Passwd. StrComp without a compare method is binary,
            ' so case differences count. Returns False for other types or if an exception is
            ' raised.
            Dim bRtn As Boolean
            Dim pn As MQTTSettings
            Try
                bRtn = False
                pn = TryCast(obj, MQTTSettings)
                If pn IsNot Nothing Then
                    If Me.Enabled <> pn.Enabled Then
                        bRtn = False
                    ElseIf Me.InitMsg <> pn.InitMsg Then
                        bRtn = False
                    ElseIf (StrComp(Me.ServerName, pn.ServerName) <> 0) Then
                        bRtn = False
                    ElseIf Me.ServerPort <> pn.ServerPort Then
                        bRtn = False
                    ElseIf (StrComp(Me.Topic, pn.Topic) <> 0) Then
                        bRtn = False
                    ElseIf Me.AuthRequired <> pn.AuthRequired Then
                        bRtn = False
                    ElseIf (StrComp(Me.UserName, pn.UserName) <> 0) Then
                        bRtn = False
                    ElseIf (StrComp(Me.Passwd, pn.Passwd) <> 0) Then
                        bRtn = False
                    ElseIf Me.UseCurrentPasswd <> pn.UseCurrentPasswd Then
                        bRtn = False
                    ElseIf Me.UseSecure <> pn.UseSecure Then
                        bRtn = False
                    ElseIf Me.MsgFormat <> pn.MsgFormat Then
                        bRtn = False
                    ElseIf (StrComp(Me.AreaID, pn.AreaID) <> 0) Then
                        bRtn = False
                    Else
                        bRtn = True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return bRtn
        End Function
        ''' <summary>
        ''' Compares only the fields that affect the broker connection. A change in only InitMsg,
        ''' UseCurrentPasswd, MsgFormat or AreaID still returns True. Returns False when CurrObj is
        ''' Nothing.
        ''' </summary>
        Public Function ConnectSettingsMatch(CurrObj As MQTTSettings) As Boolean
            Dim bRtn As Boolean
            Try
                bRtn = False
                If CurrObj IsNot Nothing Then
                    If Me.Enabled <> CurrObj.Enabled Then
                        bRtn = False
                    ElseIf (StrComp(Me.ServerName, CurrObj.ServerName) <> 0) Then
                        bRtn = False
                    ElseIf Me.ServerPort <> CurrObj.ServerPort Then
                        bRtn = False
                    ElseIf (StrComp(Me.Topic, CurrObj.Topic) <> 0) Then
                        bRtn = False
                    ElseIf Me.AuthRequired <> CurrObj.AuthRequired Then
                        bRtn = False
                    ElseIf (StrComp(Me.UserName, CurrObj.UserName) <> 0) Then
                        bRtn = False
                    ElseIf (StrComp(Me.Passwd, CurrObj.Passwd) <> 0) Then
                        bRtn = False
                    ElseIf Me.UseSecure <> CurrObj.UseSecure Then
                        bRtn = False
                    Else
                        bRtn = True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return bRtn
        End Function

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
        Public Function Clone() As MQTTSettings
            ' Every field is a value type or an immutable string, so the shallow copy shares
            ' nothing mutable.
            Return CType(Me.MemberwiseClone(), MQTTSettings)
        End Function

        ''' <summary>
        ''' Clears Passwd in place, so the instance this runs on loses its password.
        ''' UseCurrentPasswd records whether one existed.
        ''' </summary>
        Public Sub InitForDownload()
            If String.IsNullOrEmpty(Me.Passwd) Then
                '   We have no passwd string, then don't allow users to try to use it.
                Me.UseCurrentPasswd = False
            Else
                '   Want to allow users to use the current passwd, when possible.
                Me.UseCurrentPasswd = True
            End If
            '   No password to display on the client machines
            Me.Passwd = ""
        End Sub

        ''' <summary>
        ''' Merges settings sent back by a client, with obj as the copy on file. Returns True once
        ''' Passwd is settled: the user supplied one, authentication is off, or the user name
        ''' matches obj case-insensitively. Otherwise it returns False, with Passwd empty and
        ''' UseCurrentPasswd False.
        ''' </summary>
        Public Function CheckForMergePassword(obj As MQTTSettings) As Boolean
            Dim bRtn As Boolean
            Try
                If Me.UseCurrentPasswd = False Then
                    '   The user provided a password to use, so no more processing is needed.
                    bRtn = True
                Else
                    '   The user wants to use the existing password. 
                    '   If the user still wants to use a passwd, then try to match the userIDs, otherwise, use the current one on file.
                    Me.UseCurrentPasswd = False

                    '   Clear out the possible encrypted password from the file
                    Me.Passwd = ""

                    If Me.AuthRequired = False Then
                        '   The new desire is to NOT authenticate; therefore no userID or Passwd.
                        Me.UserName = ""
                        bRtn = True
                    ElseIf (obj IsNot Nothing) AndAlso (Me.AuthRequired = obj.AuthRequired) AndAlso (StrComp(Me.UserName, obj.UserName, CompareMethod.Text) = 0) Then
                        '   Both client and server want to authenticate. And same authentication userID; Therefore get pwd from file
                        Me.Passwd = obj.Passwd
                        bRtn = True
                    Else
                        '   Either no file was found, or we changed the userID on the client. 
                        '   Do nothing; the recipient will need to provide the userID.
                    End If
                End If
                Return bRtn
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function
        Public Sub Validate(params As ServerParams)
            Dim bFound As Boolean
            Try
                'Validate UserName, Passwd
                If Me.AuthRequired = False Then
                    ' Credentials are dropped whenever authentication is off.
                    Me.UserName = ""
                    Me.Passwd = ""
                End If

                If String.IsNullOrEmpty(Me.Passwd) Then
                    ' Nothing is left for UseCurrentPasswd to reuse.
                    Me.UseCurrentPasswd = False
                End If

                '   if UseSecure, make sure that's allowed
                If Me.UseSecure Then
                    ' Secure is turned off when the server disallows it. The port moves only if it
                    ' was the secure default, so a custom port is kept.
                    If Not params.MQTT_AllowSecure Then
                        Me.UseSecure = False
                        'Change Port?
                        If Me.ServerPort = params.MQTT_DefSecurePort Then
                            Me.ServerPort = params.MQTT_DefNormalPort
                        End If
                    End If
                End If

                'Validate ServerPort
                If Not PortRange.ValidFullPort(Me.ServerPort) Then
                    '   Invalid ServerPort; set to new default
                    Me.ServerPort = If(Me.UseSecure, params.MQTT_DefSecurePort, params.MQTT_DefNormalPort)
                    ' This runs after the UseSecure correction, so the default follows the
                    ' corrected value. A zero server default counts as missing, so 8883 or 1883 is
                    ' used: the standard MQTT TLS and plain ports.
                    If Me.ServerPort = 0 Then
                        '   The new default port is missing
                        Me.ServerPort = If(Me.UseSecure, MQTT_SECURE_PORT, MQTT_NORMAL_PORT)
                    End If
                End If

                'Validate MsgFormat
                If params.MQTT_AvailFormats IsNot Nothing Then
                    ' MsgFormat is kept only if it is in MQTT_AvailFormats. Otherwise the server
                    ' default is used if listed, else Decimal. A Nothing list always ends in
                    ' Decimal.
                    If params.MQTT_AvailFormats.Contains(Me.MsgFormat) Then bFound = True
                End If
                If Not bFound Then
                    If params.MQTT_AvailFormats IsNot Nothing Then
                        If params.MQTT_AvailFormats.Contains(params.MQTT_DefFormat) Then
                            bFound = True
                            Me.MsgFormat = params.MQTT_DefFormat
                        End If
                    End If
                    '   Invalid formats are not kept in the list.
                    '   Since Decimal is always available, start there as the default for the future
                    If Not bFound Then Me.MsgFormat = MQTTFormats.Decimal
                End If

                'Validate AreaID
                If String.IsNullOrWhiteSpace(Me.AreaID) Then
                    Me.AreaID = String.Empty
                Else
                    Me.AreaID = Trim(Me.AreaID)
                    ' Trimmed, then cut to MQTT_MaxAreaLength. A limit of 0 or less means no
                    ' limit. Example: "  Zone-12  " with a limit of 4 becomes "Zone".
                    If (Me.AreaID.Length > params.MQTT_MaxAreaLength) And (params.MQTT_MaxAreaLength > 0) Then
                        Me.AreaID = Mid(Me.AreaID, 1, params.MQTT_MaxAreaLength)
                    End If
                End If

            Catch ex As Exception
                ' Steps that already ran keep their changes. The remaining steps are skipped.
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub


    End Class


End Namespace
