' Keeps a set of Base64 digests that summarise a monitoring server's device types, configuration
' parameters, runtime state and per-test data, so other code can compare a short digest instead of
' the full data. Each Build...Hash method writes its input as comma-separated, line-feed-ended
' text in a fixed order, with fields added or left out according to the inherited Version, and
' hashes that text with the inherited CreateHash. Test items live in a dictionary of TrackTest
' objects. Their 16-byte hashes are laid out in key-sorted order in one byte buffer, and that
' buffer is hashed again to form TestHash. Public methods do their work under m_Lock, while the
' private helpers assume the caller already holds it. Errors are caught and written to Trace
' rather than thrown, and most functions then return False or an empty result.
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings

Namespace Trackers
''' <summary>
''' Tracks the attributes of devices/params/state/tests
''' </summary>
Public Class TrackState
    Inherits TrackBase

    ''' <summary>
    ''' Single monitor object guarding the fields below. SyncLock is re-entrant for the same thread,
    ''' which RemoveExtraTestItems relies on when it calls RemoveTestItems while already holding it.
    ''' </summary>
    Private m_Lock As Object = Nothing
    ''' <summary>
    ''' Set only by the New(Boolean) overload. When True, BuildTestBytes also records the key at
    ''' each sorted position in m_SortItems, so GetTestItemHashRange can page through items by
    ''' index.
    ''' </summary>
    Private m_TrackSortItems As Boolean = False
    Private m_SystemID As String = ""
    ''' <summary>
    ''' Each digest is the Base64 form of CreateHash output. It is an empty string when its source
    ''' was null or empty, and after Initialize.
    ''' </summary>
    Private m_DeviceHash As String = ""
    Private m_ParamsHash As String = ""
    Private m_StateHash As String = ""
    Private m_TestHash As String = ""
    ''' <summary>
    ''' Keyed by TestBase.ItemID. Each TrackTest holds one test's hash and its SortIndex, which is
    ''' the position last assigned by BuildTestBytes.
    ''' </summary>
    Private m_TestItems As Dictionary(Of String, TrackTest) = Nothing
    ''' <summary>
    ''' Concatenation of every test's 16-byte hash in ascending key order. The item at SortIndex n
    ''' occupies bytes n*16 to n*16+15, and slots for items without valid hash bytes stay zero. It
    ''' is Nothing when there are no items.
    ''' </summary>
    Private m_TestBytes() As Byte = Nothing

    ''' <summary>
    ''' Parallel to m_TestBytes: entry n is the key whose hash sits in slot n. It stays Nothing
    ''' unless m_TrackSortItems is True.
    ''' </summary>
    Private m_SortItems() As String = Nothing                   'array of Test ItemID used for sorted hash

    ''' <summary>
    ''' Creates the lock and an empty item dictionary, with sort-key tracking left off.
    ''' </summary>
    Public Sub New()
        m_Lock = New Object
        m_TestItems = New Dictionary(Of String, TrackTest)
    End Sub
    Public Sub New(ByVal TrackSortVal As Boolean)
        ' Chains to the parameterless constructor so the lock and dictionary exist before the flag
        ' is set.
        Me.New()
        m_TrackSortItems = TrackSortVal
    End Sub
    ''' <summary>
    ''' Plain accessor that reads and writes without m_Lock; GenerateSystemID is the locked way to
    ''' assign a new value.
    ''' </summary>
    Public Property SystemID As String
        Get
            Return m_SystemID
        End Get
        Set(value As String)
            m_SystemID = value
        End Set
    End Property
    Public ReadOnly Property DeviceHash As String
        Get
            Return m_DeviceHash
        End Get
    End Property
    Public ReadOnly Property ParamsHash As String
        Get
            Return m_ParamsHash
        End Get
    End Property
    Public ReadOnly Property StateHash As String
        Get
            Return m_StateHash
        End Get
    End Property
    Public ReadOnly Property TestHash As String
        Get
            Return m_TestHash
        End Get
    End Property
    ''' <summary>
    ''' Passes Vers to the base class, then blanks the SystemID and every digest and empties the
    ''' test items, all under the lock. An exception is traced, and the reset may then be left
    ''' partial.
    ''' </summary>
    Public Overrides Sub Initialize(Vers As Integer)
        Try
            SyncLock m_Lock
                MyBase.Initialize(Vers)

                m_SystemID = ""
                m_DeviceHash = ""
                m_ParamsHash = ""
                m_StateHash = ""

                ' InitTestItems also clears TestHash, the byte buffer and the sort keys, so the
                ' test digest is reset even though it is not assigned here.
                Call InitTestItems()
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Caller must hold m_Lock. Recreates the dictionary only if it is Nothing; otherwise it clears
    ''' the existing instance in place.
    ''' </summary>
    Private Sub InitTestItems()
        Try
            m_TestHash = ""
            m_TestBytes = Nothing
            m_SortItems = Nothing
            If (m_TestItems Is Nothing) Then
                m_TestItems = New Dictionary(Of String, TrackTest)
            Else
                m_TestItems.Clear()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Assigns a new random GUID as lower-case text, so each call yields a different identifier;
    ''' Initialize blanks it again.
    ''' </summary>
    Public Sub GenerateSystemID()
        Try
            SyncLock m_Lock
                m_SystemID = System.Guid.NewGuid.ToString.ToLower
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 if the dictionary is missing or if anything throws; that exception is swallowed
    ''' without tracing.
    ''' </summary>
    Public ReadOnly Property TestItemCount As Integer
        Get
            Dim RetVal As Integer = 0
            Try
                SyncLock m_Lock
                    If (m_TestItems IsNot Nothing) Then
                        RetVal = m_TestItems.Count
                    End If
                End SyncLock
            Catch ex As Exception

            End Try
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Returns True and sets an empty hash for a null or empty map. Otherwise it writes one line
    ''' per device type in ascending integer key order, so the digest does not depend on dictionary
    ''' insertion order. On an exception, such as a null DeviceType entry, it returns False and
    ''' keeps the previous DeviceHash, because the field is assigned only after hashing succeeds.
    ''' </summary>
    Public Function BuildDeviceHash(ByVal DevTypes As Dictionary(Of Integer, DeviceType)) As Boolean
        Dim RetVal As Boolean = False
        Try
            SyncLock m_Lock
                If (DevTypes Is Nothing) Then
                    m_DeviceHash = ""
                    RetVal = True
                ElseIf (DevTypes.Count = 0) Then
                    m_DeviceHash = ""
                    RetVal = True
                Else
                    ' Example: keys 7 and 3 are written as 3 then 7, each as
                    ' TypeID,TestMethod,Description followed by a line feed.
                    Dim Keys As List(Of Integer) = DevTypes.Keys.ToList
                    Keys.Sort()

                    ' The capacity of 50 characters per entry is only a starting size; the
                    ' StringBuilder grows beyond it as needed.
                    Dim SB As New System.Text.StringBuilder(Keys.Count * 50)
                    For Each key In Keys
                        Dim dSet As DeviceType = DevTypes(key)
                        SB.Append(dSet.TypeID)
                        SB.Append(",")
                        SB.Append(dSet.TestMethod)
                        SB.Append(",")
                        SB.Append(dSet.Description)
                        SB.Append(vbLf)
                    Next
                    ' The Base64 text of the CreateHash bytes is what callers compare.
                    Dim Hash() As Byte = CreateHash(SB.ToString)
                    m_DeviceHash = Convert.ToBase64String(Hash)
                    RetVal = True
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Writes the server parameters section by section, each as a bracketed tag followed by
    ''' comma-separated values and a line feed, then hashes the text. The inherited Version decides
    ''' which fields and sections appear, so identical parameters only give identical digests under
    ''' the same Version. Null params gives an empty hash and True; an exception returns False and
    ''' leaves the previous ParamsHash in place.
    ''' </summary>
    Public Function BuildParamsHash(params As ServerParams) As Boolean
        Dim RetVal As Boolean = False
        Try
            SyncLock m_Lock
                ' Shared loop variable for the Mail_SecureTypes, MQTT_Formats, TestMethods and
                ' TestTypes lists below.
                Dim iVal As Integer
                If (params Is Nothing) Then
                    m_ParamsHash = ""
                    RetVal = True
                Else
                    Dim SB As New Text.StringBuilder(1000)

                    'File,[DataTag],[DataVersion]
                    SB.Append("[File]")
                    SB.Append(",")
                    SB.Append(params.File_DataTag)
                    SB.Append(",")
                    SB.Append(params.File_DataVersion)
                    SB.Append(vbLf)

                    'Secure,[MinPasswdLen]
                    SB.Append("[Secure]")
                    SB.Append(",")
                    SB.Append(params.Secure_MinPasswdLen)
                    SB.Append(vbLf)

                    'Control,[UDPPort],[MinTestDelay],[MaxTestDelay],[DefTestDelay],[MinDeviceTimeout],[MaxDeviceTimeout],[DefDeviceTimeout]
                    '[MinThresh],[MaxThresh],[DefThresh]
                    SB.Append("[Control]")
                    SB.Append(",")
                    ' Field order is fixed. Reordering or inserting a value changes the digest
                    ' even when the parameters themselves have not changed.
                    SB.Append(params.Ctrl_DefUDPPort)
                    SB.Append(",")
                    SB.Append(params.Ctrl_MinTestDelay)
                    SB.Append(",")
                    SB.Append(params.Ctrl_MaxTestDelay)
                    SB.Append(",")
                    SB.Append(params.Ctrl_DefTestDelay)
                    SB.Append(",")
                    SB.Append(params.Ctrl_MinDeviceTimeout)
                    SB.Append(",")
                    SB.Append(params.Ctrl_MaxDeviceTimeout)
                    SB.Append(",")
                    SB.Append(params.Ctrl_DefDeviceTimeout)
                    SB.Append(",")
                    SB.Append(params.Ctrl_MinDelayThreshold)
                    SB.Append(",")
                    SB.Append(params.Ctrl_MaxDelayThreshold)
                    SB.Append(",")
                    SB.Append(params.Ctrl_DefDelayThreshold)
                    SB.Append(",")
                    SB.Append(params.Ctrl_MinFailsBeforeNotify)
                    SB.Append(",")
                    SB.Append(params.Ctrl_MaxFailsBeforeNotify)
                    SB.Append(",")
                    SB.Append(params.Ctrl_DefFailsBeforeNotify)
                    SB.Append(vbLf)

                    'Heartbeat,[Enable],[PingFallback],[CtrlPort],[MinInterval],[MaxInterval],[DefInterval],[MinThr],[MaxThr],[DefThr]
                    SB.Append("[Heartbeat]")
                    SB.Append(",")
                    ' Before version 3 these two booleans are appended directly, giving
                    ' Boolean.ToString text. From version 3 on they go through BoolToStringValue,
                    ' like the other boolean fields.
                    If (Version >= 3) Then
                        SB.Append(BoolToStringValue(params.HB_DefEnabled))
                        SB.Append(",")
                        SB.Append(BoolToStringValue(params.HB_DefPingFallback))
                    Else
                        SB.Append(params.HB_DefEnabled)
                        SB.Append(",")
                        SB.Append(params.HB_DefPingFallback)
                    End If
                    SB.Append(",")
                    SB.Append(params.HB_DefCtrlPort)
                    SB.Append(",")
                    SB.Append(params.HB_MinSendInterval)
                    SB.Append(",")
                    SB.Append(params.HB_MaxSendInterval)
                    SB.Append(",")
                    SB.Append(params.HB_DefSendInterval)
                    SB.Append(",")
                    SB.Append(params.HB_MinFailThreshold)
                    SB.Append(",")
                    SB.Append(params.HB_MaxFailThreshold)
                    SB.Append(",")
                    SB.Append(params.HB_DefFailThreshold)
                    SB.Append(vbLf)

                    'Mail,[DefPort],BufferMulti,[MinBuffer],[MaxBuffer],[DefBuffer],[MinTimeout],[MaxTimeout],[DefTimeout]
                    'Mode, SendNormal, SecureFormat, SendHello
                    SB.Append("[Mail]")
                    SB.Append(",")
                    SB.Append(params.Mail_DefPort)
                    SB.Append(",")
                    SB.Append(BoolToStringValue(params.Mail_DefBufferMultiple))
                    SB.Append(",")
                    SB.Append(params.Mail_MinBufferTimeout)
                    SB.Append(",")
                    SB.Append(params.Mail_MaxBufferTimeout)
                    SB.Append(",")
                    SB.Append(params.Mail_DefBufferTimeout)
                    SB.Append(",")
                    SB.Append(params.Mail_MinServerTimeout)
                    SB.Append(",")
                    SB.Append(params.Mail_MaxServerTimeout)
                    SB.Append(",")
                    SB.Append(params.Mail_DefServerTimeout)
                    ' Version 6 adds mode and send-normal, and version 8 adds secure type and init
                    ' message. All of these go on the same [Mail] line, before its line feed.
                    If (Version >= 6) Then
                        SB.Append(",")
                        SB.Append(params.Mail_DefMode)
                        SB.Append(",")
                        SB.Append(BoolToStringValue(params.Mail_DefSendNormal))
                    End If
                    If (Version >= 8) Then
                        SB.Append(",")
                        SB.Append(params.Mail_DefSecureType)
                    End If
                    If (Version >= 8) Then
                        'v8 added DefInitMsg
                        SB.Append(",")
                        SB.Append(BoolToStringValue(params.Mail_DefInitMsg))
                    End If
                    SB.Append(vbLf)

                    'Mail_SecureTypes,[type1],...,[typeN]
                    If (Version >= 8) AndAlso (params.Mail_AllSecureTypes IsNot Nothing) AndAlso (params.Mail_AllSecureTypes.Count > 0) Then
                        SB.Append("[Mail_SecureTypes]")
                        For Each iVal In params.Mail_AllSecureTypes
                            SB.Append(",")
                            SB.Append(iVal)
                        Next
                        SB.Append(vbLf)
                    End If

                    'Relay,[Max],[Port]
                    SB.Append("[Relay]")
                    SB.Append(",")
                    SB.Append(params.Relay_MaxCount)
                    SB.Append(",")
                    SB.Append(params.Relay_DefPort)
                    SB.Append(",")
                    SB.Append(BoolToStringValue(params.Relay_DefManualReset))
                    SB.Append(vbLf)

                    'Syslog,[MaxServers],[DefLogLevel]
                    SB.Append("[Syslog]")
                    SB.Append(",")
                    SB.Append(params.Syslog_MaxAddresses)
                    SB.Append(",")
                    SB.Append(params.Syslog_DefLogLevel)
                    ' Version 2 and later extend the [Syslog] line with the init-message flag and
                    ' the status-time limits.
                    If (Version >= 2) Then
                        SB.Append(",")
                        SB.Append(BoolToStringValue(params.Syslog_DefInitMsg))
                        SB.Append(",")
                        SB.Append(params.Syslog_MinStatusTime)
                        SB.Append(",")
                        SB.Append(params.Syslog_MaxStatusTime)
                        SB.Append(",")
                        SB.Append(params.Syslog_DefStatusTime)
                    End If
                    SB.Append(vbLf)

                    'VAlert,[DefInitMsg],[MinSend],[MaxSend],[DefSend],[MinBuffer],[MaxBuffer],[DefBuffer]
                    If (Version >= 3) Then
                        SB.Append("[VAlert]")
                        SB.Append(",")
                        SB.Append(BoolToStringValue(params.VAlert_DefInitMsg))
                        SB.Append(",")
                        SB.Append(params.VAlert_MinSendTimeout)
                        SB.Append(",")
                        SB.Append(params.VAlert_MaxSendTimeout)
                        SB.Append(",")
                        SB.Append(params.VAlert_DefSendTimeout)
                        SB.Append(",")
                        SB.Append(params.VAlert_MinBufferTimeout)
                        SB.Append(",")
                        SB.Append(params.VAlert_MaxBufferTimeout)
                        SB.Append(",")
                        SB.Append(params.VAlert_DefBufferTimeout)
                        SB.Append(",")
                        SB.Append(params.VAlert_MinBufferLimit)
                        SB.Append(",")
                        SB.Append(params.VAlert_MaxBufferLimit)
                        SB.Append(",")
                        SB.Append(params.VAlert_DefBufferLimit)
                        SB.Append(vbLf)
                    End If

                    'MQTT,[AllowSecure],[DefNormalPort],[DefSecurePort],[DefInitMsg],[DefUseSecure],[DefFormat]
                    'MQTT_Formats,[TypeA],..,[TypeN]
                    If (Version >= 4) Then
                        SB.Append("[MQTT]")
                        SB.Append(",")
                        SB.Append(BoolToStringValue(params.MQTT_AllowSecure))
                        SB.Append(",")
                        SB.Append(params.MQTT_DefNormalPort)
                        SB.Append(",")
                        SB.Append(params.MQTT_DefSecurePort)
                        SB.Append(",")
                        SB.Append(BoolToStringValue(params.MQTT_DefInitMsg))
                        SB.Append(",")
                        SB.Append(BoolToStringValue(params.MQTT_DefUseSecure))
                        SB.Append(",")
                        SB.Append(params.MQTT_DefFormat)
                        If (Version >= 5) Then
                            'v5 added MaxAreaLength
                            SB.Append(",")
                            SB.Append(params.MQTT_MaxAreaLength)
                        End If
                        SB.Append(vbLf)
                        If (params.MQTT_AvailFormats IsNot Nothing) AndAlso (params.MQTT_AvailFormats.Count > 0) Then
                            SB.Append("[MQTT_Formats]")
                            For Each iVal In params.MQTT_AvailFormats
                                SB.Append(",")
                                SB.Append(iVal)
                            Next
                            SB.Append(vbLf)
                        End If
                    End If

                    'Fire,[DefPort],[MinInterval],[MaxInterval],[DefInterval]
                    If (Version >= 7) Then
                        SB.Append("[Fire]")
                        SB.Append(",")
                        SB.Append(params.FirePanel_DefPort)
                        SB.Append(",")
                        SB.Append(params.FirePanel_MinInterval)
                        SB.Append(",")
                        SB.Append(params.FirePanel_MaxInterval)
                        SB.Append(",")
                        SB.Append(params.FirePanel_DefInterval)
                        SB.Append(vbLf)
                    End If

                    'Test,[MaxTitleLength],[MaxDescLength], [DefMethod]
                    'TestMethods,[Method1],....,[MethodN]
                    'TestTypes,[Type1],...,[TypeN]
                    SB.Append("[Test]")
                    SB.Append(",")
                    SB.Append(params.Test_MaxTitleLength)
                    SB.Append(",")
                    SB.Append(params.Test_MaxDescLength)
                    SB.Append(",")
                    SB.Append(params.Test_DefMethod)
                    SB.Append(vbLf)

                    If (params.Test_AvailMethods IsNot Nothing) AndAlso (params.Test_AvailMethods.Count > 0) Then
                        SB.Append("[TestMethods]")
                        For Each iVal In params.Test_AvailMethods
                            SB.Append(",")
                            SB.Append(iVal)
                        Next
                        SB.Append(vbLf)
                    End If
                    If (params.Test_AvailTypes IsNot Nothing) AndAlso (params.Test_AvailTypes.Count > 0) Then
                        SB.Append("[TestTypes]")
                        For Each iVal In params.Test_AvailTypes
                            SB.Append(",")
                            SB.Append(iVal)
                        Next
                        SB.Append(vbLf)
                    End If

                    ' As in the other Build methods, the field is set only after hashing succeeds.
                    Dim Hash() As Byte = CreateHash(SB.ToString)
                    m_ParamsHash = Convert.ToBase64String(Hash)
                    RetVal = True
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Writes a ServerState as one comma-separated line with no section tag, then stores its
    ''' digest. Null state gives an empty hash and True; an exception returns False and keeps the
    ''' previous StateHash.
    ''' </summary>
    Public Function BuildStateHash(obj As ServerState) As Boolean
        Dim RetVal As Boolean = False
        Try
            SyncLock m_Lock
                If (obj Is Nothing) Then
                    m_StateHash = ""
                    RetVal = True
                Else
                    Dim SB As New Text.StringBuilder(250)
                    'State,[MainState],[Paused],[TotalItems],
                    '[Unknown],[Normal],[Warning],[Failed],[Disabled]
                    '[Alarm] v7
                    '[FireTests] v7
                    '[FileResult],[UDPPort],[UDPState],[HBPort],[HBState],
                    '[RelayState],[RelayManual],[RelayMustReset],
                    '[RemoteState],[RemotePort],[RemoteConnects],
                    '[RemoteNet.ID],[RemoteNet.Desc],[]RemoteNet.Addr,[]RemoteNet.Type,
                    '[]RemoteNet.State,[]RemoteNet.IsActive

                    SB.Append(obj.MainState)
                    SB.Append(",")
                    SB.Append(BoolToStringValue(obj.Paused))
                    SB.Append(",")
                    SB.Append(obj.TotalItems)
                    SB.Append(",")
                    SB.Append(obj.UnknownCount)
                    SB.Append(",")
                    SB.Append(obj.NormalCount)
                    SB.Append(",")
                    SB.Append(obj.WarningCount)
                    SB.Append(",")
                    SB.Append(obj.FailureCount)
                    SB.Append(",")
                    SB.Append(obj.DisabledCount)
                    SB.Append(",")
                    ' From version 7, the alarm count and fire-test count are inserted between
                    ' DisabledCount and FileResult, each followed by its own comma.
                    If (Version >= 7) Then
                        'v7 added AlarmCount
                        SB.Append(obj.AlarmCount)
                        SB.Append(",")
                        SB.Append(obj.NumFireTests)
                        SB.Append(",")
                    End If
                    SB.Append(obj.FileResult)
                    SB.Append(",")
                    SB.Append(obj.UDPPort)
                    SB.Append(",")
                    SB.Append(obj.UDPState)
                    SB.Append(",")
                    SB.Append(obj.HBPort)
                    SB.Append(",")
                    SB.Append(obj.HBState)
                    SB.Append(",")
                    SB.Append(BoolToStringValue(obj.RelayState))
                    SB.Append(",")
                    SB.Append(BoolToStringValue(obj.RelayManual))
                    SB.Append(",")
                    SB.Append(BoolToStringValue(obj.RelayMustReset))
                    SB.Append(",")
                    SB.Append(obj.RemoteState)
                    SB.Append(",")
                    SB.Append(obj.RemotePort)
                    SB.Append(",")
                    SB.Append(obj.RemoteConnects)
                    ' Network details are appended only when NetInfo is set; without it the line
                    ' ends at RemoteConnects.
                    If (obj.NetInfo IsNot Nothing) Then
                        SB.Append(",")
                        SB.Append(obj.NetInfo.ID)
                        SB.Append(",")
                        SB.Append(obj.NetInfo.Description)
                        SB.Append(",")
                        SB.Append(obj.NetInfo.IPAddr)
                        SB.Append(",")
                        SB.Append(obj.NetInfo.NetType)
                        SB.Append(",")
                        SB.Append(obj.NetInfo.Status)
                        SB.Append(",")
                        SB.Append(BoolToStringValue(obj.NetInfo.IsActive))
                    End If
                    SB.Append(vbLf)

                    Dim Hash() As Byte = CreateHash(SB.ToString)
                    m_StateHash = Convert.ToBase64String(Hash)
                    RetVal = True
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Caller must hold m_Lock. Rebuilds the byte buffer, and the key index when tracking sort
    ''' items, from scratch, and reassigns every item's SortIndex, which UpdateTestBytes later
    ''' relies on. It must run after any insert or removal, because those shift the positions of
    ''' later keys.
    ''' </summary>
    Private Sub BuildTestBytes()        'return array containing all of the unique test hashes in order;
        Dim iCurr As Integer
        Dim oCurr As TrackTest
        Dim iPos As Integer

        Try
            Dim DeviceBytes() As Byte = Nothing
            Dim IndexedItems() As String = Nothing

            If (m_TestItems IsNot Nothing) AndAlso (m_TestItems.Count > 0) Then
                Dim Keys = m_TestItems.Keys
                ' Keys are ordered by a LINQ Order By query, so positions follow key order rather
                ' than dictionary insertion order.
                Dim Sorted = (From key In Keys Order By key).ToList

                ' Example: three items give a 48-byte buffer, with the second key's hash at bytes
                ' 16 to 31. A new Byte array starts zero-filled, so an item with no valid hash
                ' leaves zeros in its slot.
                ReDim DeviceBytes((Sorted.Count * 16) - 1)           'each hash is 16 bytes
                If (m_TrackSortItems) Then
                    ReDim IndexedItems(Sorted.Count - 1)
                End If

                For iCurr = 0 To Sorted.Count - 1
                    oCurr = m_TestItems(Sorted(iCurr))
                    ' A null TrackTest is skipped: its slot stays zero and its key is not recorded
                    ' in the index.
                    If (oCurr IsNot Nothing) Then
                        oCurr.SortIndex = iCurr
                        If (m_TrackSortItems) Then
                            IndexedItems(iCurr) = Sorted(iCurr)
                        End If

                        If (oCurr.ValidHashBytes) Then
                            iPos = iCurr * 16
                            ' Copies exactly 16 bytes, so HashBytes must hold at least that many.
                            ' Otherwise Array.Copy throws and the fields keep their old buffers.
                            Array.Copy(oCurr.HashBytes, 0, DeviceBytes, iPos, 16)
                        End If
                    End If
                Next
            End If

            ' The fields are replaced only after the loop finishes, so an exception midway leaves
            ' the previous buffer and key index in place. With no items, both end up Nothing.
            m_TestBytes = Nothing
            m_SortItems = Nothing
            m_TestBytes = DeviceBytes
            m_SortItems = IndexedItems
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Caller must hold m_Lock and must have refreshed m_TestBytes first. TestHash is the digest of
    ''' the whole buffer, or empty when the buffer is Nothing or zero length.
    ''' </summary>
    Private Sub BuildTestHash()
        Try
            If (m_TestBytes Is Nothing) Then
                m_TestHash = ""
            ElseIf (m_TestBytes.Length = 0) Then
                m_TestHash = ""
            Else
                Dim Hash() As Byte = CreateHash(m_TestBytes)
                m_TestHash = Convert.ToBase64String(Hash)
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Caller must hold m_Lock. Overwrites only one existing item's 16-byte slot in place. This is
    ''' valid only while that item's SortIndex still matches the buffer layout, meaning no item has
    ''' been added or removed since the last BuildTestBytes. If any check fails or something throws,
    ''' the Finally block falls back to a full rebuild.
    ''' </summary>
    Private Sub UpdateTestBytes(ItemID As String)
        Dim bDone As Boolean = False
        Try
            If (m_TestBytes IsNot Nothing) And (m_TestItems IsNot Nothing) Then
                If (m_TestItems.ContainsKey(ItemID)) Then
                    Dim oCurr As TrackTest = m_TestItems(ItemID)
                    If (oCurr IsNot Nothing) Then
                        Dim iItem As Integer = oCurr.SortIndex
                        ' Example: SortIndex 2 gives iPos 32, and the write needs a buffer of at
                        ' least 48 bytes; otherwise bDone stays False.
                        If (iItem >= 0) And (iItem < m_TestItems.Count) Then
                            Dim iPos As Integer = iItem * 16
                            If (iPos + 16 <= m_TestBytes.Length) Then
                                Dim bTmp As Byte()
                                If (oCurr.ValidHashBytes) Then
                                    bTmp = oCurr.HashBytes.ToArray
                                Else
                                    ' An item without valid hash bytes gets 16 zero bytes,
                                    ' matching what BuildTestBytes leaves for such items.
                                    ReDim bTmp(16 - 1)
                                End If
                                Array.Copy(bTmp, 0, m_TestBytes, iPos, 16)
                                bDone = True
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            ' The rebuild covers a missing buffer, an unknown ID, a SortIndex out of range and any
            ' exception, so the buffer matches the dictionary again unless the rebuild itself
            ' fails.
            If (Not bDone) Then
                Call BuildTestBytes()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Locked wrapper around InitTestItems. Empties the items and blanks TestHash without touching
    ''' the other digests or SystemID.
    ''' </summary>
    Public Sub ClearTestItems()
        Try
            SyncLock m_Lock
                Call InitTestItems()
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the stored hash text of one item, or an empty string for a blank ID, an unknown ID
    ''' or an exception.
    ''' </summary>
    Public Function GetTestItemHash(ItemID As String) As String
        Dim RetVal As String = ""
        Try
            If (Not String.IsNullOrWhiteSpace(ItemID)) Then
                SyncLock m_Lock
                    If (m_TestItems.ContainsKey(ItemID)) Then
                        RetVal = m_TestItems(ItemID).HashString
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = ""
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Returns key-to-hash pairs for a window of items in sorted-key order, for paging. It returns
    ''' entries only when the tracker was built with sort tracking on and a buffer rebuild has run
    ''' with items present; otherwise the result is empty.
    ''' </summary>
    Public Function GetTestItemHashRange(StartIndex As Integer, Count As Integer) As Dictionary(Of String, String)
        Dim RetVal As New Dictionary(Of String, String)
        Try
            SyncLock m_Lock
                If (m_TrackSortItems) And (Count > 0) Then
                    If (m_SortItems IsNot Nothing) Then
                        If (m_SortItems.Count > 0) Then
                            Dim iMax As Integer = m_SortItems.GetUpperBound(0)
                            If (StartIndex <= iMax) Then
                                ' The window is clamped to the last index. With 10 items (iMax 9),
                                ' StartIndex 8 and Count 5 give iLast = min(12, 9) = 9, so items 8
                                ' and 9 are returned. A StartIndex past iMax returns nothing. A
                                ' negative StartIndex makes the first array access throw, which is
                                ' traced, and an empty dictionary is returned.
                                Dim iLast As Integer = StartIndex + Count - 1
                                iLast = Math.Min(iLast, iMax)

                                For iCtr = StartIndex To iLast
                                    Dim sKey As String = m_SortItems(iCtr)
                                    ' Slots whose TrackTest was null during the rebuild hold
                                    ' Nothing and are skipped here.
                                    If (Not String.IsNullOrWhiteSpace(sKey)) Then
                                        If (Not RetVal.ContainsKey(sKey)) Then        'does not happen
                                            If (m_TestItems.ContainsKey(sKey)) Then
                                                Dim sHash As String = m_TestItems(sKey).HashString
                                                RetVal.Add(sKey, sHash)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Removes every item whose key is absent from ItemsToKeep; a null set removes all items.
    ''' Returns True when nothing needed removing.
    ''' </summary>
    Public Function RemoveExtraTestItems(ItemsToKeep As HashSet(Of String)) As Boolean
        Dim RetVal As Boolean = True
        Try
            SyncLock m_Lock
                If (m_TestItems IsNot Nothing) Then
                    If (m_TestItems.Count > 0) Then
                        ' Keys are collected first and removed afterwards, because removing from a
                        ' Dictionary while enumerating it throws.
                        Dim KeysToRemove As New List(Of String)

                        Dim oEnum = m_TestItems.GetEnumerator
                        Do While oEnum.MoveNext
                            Dim sKey As String = oEnum.Current.Key

                            If (ItemsToKeep Is Nothing) Then
                                KeysToRemove.Add(sKey)
                            ElseIf (Not ItemsToKeep.Contains(sKey)) Then
                                KeysToRemove.Add(sKey)
                            End If
                        Loop

                        If (KeysToRemove.Count > 0) Then
                            ' RemoveTestItems takes m_Lock again on the same thread, which
                            ' SyncLock allows. It rebuilds the buffer and TestHash once for the
                            ' whole batch.
                            If (Not RemoveTestItems(KeysToRemove)) Then
                                RetVal = False
                            End If
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = False
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Returns False for a blank or unknown ID. A removal shifts the sorted positions of later
    ''' keys, so the whole buffer and TestHash are rebuilt rather than patched.
    ''' </summary>
    Public Function RemoveTestItem(ItemID As String) As Boolean
        Dim RetVal As Boolean = False
        Try
            If (Not String.IsNullOrWhiteSpace(ItemID)) Then
                SyncLock m_Lock
                    If (m_TestItems.ContainsKey(ItemID)) Then
                        If (m_TestItems.Remove(ItemID)) Then
                            Call BuildTestBytes()
                            Call BuildTestHash()

                            RetVal = True
                        End If
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Removes a batch with one rebuild at the end instead of one per ID. Blank or unknown IDs are
    ''' ignored and still count as success; only an exception makes the result False. A null or
    ''' empty list returns True without taking the lock.
    ''' </summary>
    Public Function RemoveTestItems(IDs As List(Of String)) As Boolean
        Dim RetVal As Boolean = True
        Try
            If (IDs IsNot Nothing) Then
                If (IDs.Count > 0) Then
                    SyncLock m_Lock
                        Dim bRebuild As Boolean = False
                        Try
                            For Each sID In IDs
                                ' A Try around each ID keeps one failing removal from stopping the
                                ' rest of the batch.
                                Try
                                    If (Not String.IsNullOrWhiteSpace(sID)) Then
                                        If (m_TestItems.ContainsKey(sID)) Then
                                            If (m_TestItems.Remove(sID)) Then
                                                bRebuild = True
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    RetVal = False
                                    Trace.WriteLine(ex.ToString)
                                End Try
                            Next
                        Catch ex As Exception
                            RetVal = False
                            Trace.WriteLine(ex.ToString)
                        Finally
                            ' The Finally block runs the rebuild even if the loop throws, but only
                            ' when at least one item was actually removed.
                            If (bRebuild) Then
                                Call BuildTestBytes()
                                Call BuildTestHash()
                            End If
                        End Try
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = False
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Adds or refreshes one test item and recomputes TestHash. A null item, or one without a valid
    ''' ID, is ignored and returns False.
    ''' </summary>
    Public Function SaveTestItem(Item As TestBase) As Boolean
        Dim RetVal As Boolean = False
        Try
            If (Item IsNot Nothing) AndAlso (Item.HasValidID) Then
                Dim sID As String = Item.ItemID
                SyncLock m_Lock
                    If (m_TestItems.ContainsKey(sID)) Then
                        ' For an existing key, positions do not change, so only this item's slot
                        ' is patched.
                        m_TestItems(sID).UpdateItem(Item)
                        UpdateTestBytes(sID)
                    Else
                        ' For a new key, the TrackTest is created with the tracker's Version. Its
                        ' insertion can shift later keys, so the whole buffer is rebuilt.
                        Dim tNew As New TrackTest(Version)
                        tNew.UpdateItem(Item)
                        m_TestItems.Add(sID, tNew)
                        BuildTestBytes()
                    End If
                    ' TestHash must be recomputed after the buffer update in either branch.
                    BuildTestHash()
                    RetVal = True
                End SyncLock
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Bulk form of SaveTestItem that rebuilds once after the whole batch. With ClearFirst the
    ''' existing items are dropped, so the set becomes the valid items in Items; otherwise those
    ''' items are merged in and matching keys are updated. Entries that throw are skipped and make
    ''' the result False, while the remaining entries are still saved.
    ''' </summary>
    Public Function SaveTestItems(Items As IEnumerable(Of TestBase), ClearFirst As Boolean) As Boolean
        Dim RetVal As Boolean = True
        Try
            SyncLock m_Lock
                If (ClearFirst) Then
                    ' With ClearFirst and a null or empty Items, this reset alone leaves no items
                    ' and an empty TestHash.
                    Call InitTestItems()
                End If

                ' Count here is the LINQ extension, which may enumerate Items once before the loop
                ' below enumerates it again.
                If (Items IsNot Nothing) AndAlso (Items.Count > 0) Then
                    Try
                        Dim sID As String
                        Dim tbItem As TestBase, tNew As TrackTest
                        Using oEnum As IEnumerator(Of TestBase) = Items.GetEnumerator
                            Do While oEnum.MoveNext
                                tbItem = oEnum.Current
                                Try
                                    If (tbItem IsNot Nothing) AndAlso (tbItem.HasValidID) Then
                                        sID = tbItem.ItemID
                                        If (m_TestItems.ContainsKey(sID)) Then
                                            m_TestItems(sID).UpdateItem(tbItem)
                                        Else
                                            tNew = New TrackTest(Version)
                                            tNew.UpdateItem(tbItem)
                                            m_TestItems.Add(sID, tNew)
                                        End If
                                    End If
                                Catch ex As Exception
                                    RetVal = False
                                    Trace.WriteLine(ex.ToString)
                                End Try
                            Loop
                        End Using
                    Catch ex As Exception
                        RetVal = False
                        Trace.WriteLine(ex.ToString)
                    Finally
                        ' The rebuild runs in the Finally block so items saved before an exception
                        ' still appear in the buffer and TestHash.
                        Call BuildTestBytes()
                        Call BuildTestHash()
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = False
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Refreshes the state of an item that is already tracked and patches its slot. Unlike
    ''' SaveTestItem it never adds, so an unknown ID returns False and changes nothing.
    ''' </summary>
    Public Function UpdateTestItemState(Item As TestBase) As Boolean
        'State,[State],[Fails],[LastTestTime],[LastRsltTime],[UnknownTime],[WarnTime],[FailTime],[UnavailTime],[LastChangeTime]  v7 added AlarmTime
        'Result,[TestResult],[TestVal],[LastDescription],[LastErrorLevel],[LastSmsResult],[LastEmailResult],[FailureOpen]
        Dim RetVal As Boolean = False
        Try
            If (Item IsNot Nothing) AndAlso (Item.HasValidID) Then
                Dim sID As String = Item.ItemID
                SyncLock m_Lock
                    If (m_TestItems.ContainsKey(sID)) Then
                        m_TestItems(sID).UpdateState(Item)
                        ' The key set is unchanged, so the in-place patch is enough; TestHash is
                        ' then recomputed from the updated buffer.
                        UpdateTestBytes(sID)
                        BuildTestHash()
                        RetVal = True
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
        Return RetVal
    End Function
End Class
End Namespace
