' Holds one monitored test item: its user-configured target (title, addresses, port, test method
' and type), its enabled state, and its runtime result with the parameter objects that the result
' came with. The Disabled and Result setters work together so that an item's result can only be
' Disabled while the item is disabled, and only something else while it is enabled. Instance
' methods clean, validate, copy, clone and compare items, and several of them call the shared
' helpers at the bottom. Those helpers decide which fields and ports a test method allows and how
' a result maps to a display state or log level.
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports StatusMonitor.Support

Namespace DataItems

    Public Class TestBase
        Implements ICloneable

        ' ********************************************************************************************************
        '   TestBase responsible for all test item related information
        '   TestBase manages the runtime result values and their output
        ' ********************************************************************************************************

#Region "************************ Basic Properties used by this Class ******************************"
#Region "******************** User Configured Items"

        ''' <summary>
        ''' User-configured items are the values compared by SettingsMatch and copied by
        ''' CopyProperties; the runtime items further down are handled separately by
        ''' CopyRuntimeState, ResultsMatch and InitRuntime.
        ''' </summary>
        Public Overridable Property ItemID As String = ""       ' GUID for each item
        Public Overridable Property Title As String = ""
        Public Overridable Property Description As String = ""
        Public Overridable Property MacAddress As String = ""
        ''' <summary>
        ''' A DevType of -1 and a Port of 0 are the unset defaults; CleanFields puts Port back to 0
        ''' for methods without a port range.
        ''' </summary>
        Public Overridable Property DevType As Integer = -1
        ''' <summary>
        ''' Assigning Nothing to an enum-typed property gives that enum's zero value.
        ''' </summary>
        Public Overridable Property TestMethod As Enums.TestMethods = Nothing
        Public Overridable Property ItemType As TestTypes = Nothing
        Public Overridable Property PrimaryIP As String = ""
        Public Overridable Property SecondaryIP As String = ""
        Public Overridable Property VirtualIP As String = ""
        Public Overridable Property Port As Integer = 0
#End Region

#Region "******************** Runtime Only items"

        ''' <summary>
        ''' NotifyStamp is compared with a case-sensitive binary compare in ResultsMatch, so any
        ''' change in text or case counts as a different result.
        ''' </summary>
        Public Overridable Property NotifyStamp As String = ""
        ''' <summary>
        ''' These runtime parameter objects are cleared by InitRuntime and copied through their own
        ''' Clone methods by Clone and CopyRuntimeState.
        ''' </summary>
        Public Overridable Property MonitorParams As MonitorResponse = Nothing
        Public Overridable Property ExtSuperParams As ExtSuperResponse = Nothing
        Public Overridable Property FirePanelParams As FirePanelData = Nothing

#End Region

#Region "******************** Properties with permanent or calculated values"

        ''' <summary>
        ''' Disabled and Result are stored in private fields rather than auto-properties because the
        ''' setters enforce a rule between them.
        ''' </summary>
        Public Overridable Property Disabled As Boolean
            Get
                Return m_Disabled
            End Get
            Set(ByVal value As Boolean)
                ' Nothing happens when the value does not change, so re-applying the same Disabled
                ' value leaves a real result such as CommSuccessful in place.
                If m_Disabled <> value Then
                    ' m_Disabled must be updated before Result is assigned, because the Result
                    ' setter checks m_Disabled. Disabling an item sets m_Disabled to True, then
                    ' Result = Disabled passes the guard; enabling it sets m_Disabled to False,
                    ' then StatusUnknown passes. With the order reversed, both assignments would
                    ' be silently rejected.
                    m_Disabled = value
                    If m_Disabled Then _
                        Result = TestResults.Disabled Else _
                        Result = TestResults.StatusUnknown
                End If
            End Set
        End Property


        ''' <summary>
        ''' Assigning Result keeps the rule that the Disabled result goes with a disabled item and
        ''' with nothing else.
        ''' </summary>
        Public Overridable Property Result As TestResults
            Get
                Return m_Result
            End Get
            Set(value As TestResults)
                If m_Result = value Then Exit Property              'No Change

                ' A rejected value is dropped without an error. On a disabled item, assigning
                ' CommSuccessful leaves the result at Disabled; on an enabled item, assigning
                ' Disabled leaves the old result unchanged.
                Dim Okay As Boolean = True
                If m_Disabled Then
                    If value <> TestResults.Disabled Then Okay = False
                Else
                    If value = TestResults.Disabled Then Okay = False
                End If

                If Okay Then m_Result = value
            End Set
        End Property

        ''' <summary>
        ''' A Failover item is shown by its virtual address; every other item type is shown by its
        ''' primary address.
        ''' </summary>
        Public Overridable ReadOnly Property DisplayIP As String
            Get
                If ItemType = TestTypes.Failover Then Return VirtualIP
                Return PrimaryIP
            End Get
        End Property

        ''' <summary>
        ''' Only checks that ItemID is not blank; IsValidItem is the method that also checks that it
        ''' parses as a GUID.
        ''' </summary>
        Public Overridable ReadOnly Property HasValidID As Boolean
            Get
                Dim RetVal As Boolean = False

                If Not String.IsNullOrWhiteSpace(ItemID) Then RetVal = True

                Return RetVal
            End Get
        End Property

        ''' <summary>
        ''' Both conditions must hold, so a FirePanelAlarm result on an item whose method is not
        ''' FirePanel does not count as an active fire alarm.
        ''' </summary>
        Public Overridable ReadOnly Property IsFireAlarmActive As Boolean
            Get
                If Result = TestResults.FirePanelAlarm AndAlso IsFirePanelTest Then Return True

                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property IsFirePanelTest As Boolean
            Get
                If TestMethod = TestMethods.FirePanel Then Return True

                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property IsHeartbeatTest As Boolean
            Get
                If TestMethod = TestMethods.HeartBeat Then Return True

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Turns the stored result into the text shown to users; it reads m_Result directly, so it
        ''' reflects the last value that the Result setter accepted.
        ''' </summary>
        Public Overridable ReadOnly Property ResultMsg As String
            Get
                Dim RetVal As String = ""

                Select Case m_Result
                    Case TestResults.StatusUnknown
                        RetVal = "Status Unknown"

                    Case TestResults.Disabled
                        RetVal = "Test Item Disabled"

                    Case TestResults.CommSuccessful
                        RetVal = "Communications Successful"

                    Case TestResults.CommFailPrimary
                        RetVal = "Failed to Contact Primary"

                    Case TestResults.CommFailSecondary
                        RetVal = "Failed to Contact Secondary"

                    Case TestResults.CommFailVirtual
                        RetVal = "Failed to Contact Virtual"

                    Case TestResults.EsPaused
                        RetVal = "Remote Monitor is Paused"

                    Case TestResults.EsHasUnknowns
                        RetVal = "Remote Monitor Has Unknown Items"

                    Case TestResults.EsWarnings
                        RetVal = "Remote Monitor Reports Warnings"

                    Case TestResults.EsFailures
                        RetVal = "Remote Monitor Reports Failures"

                    Case TestResults.EsAlarms
                        RetVal = "Remote Monitor Reports Alarms"

                    Case TestResults.EsHasDisabled
                        RetVal = "Remote Monitor Has Disabled Items"

                    Case TestResults.NotSupported
                        RetVal = "Test Method Not Supported"

                    Case TestResults.Undetermined
                        RetVal = "Unrecognized Status Detected"

                    Case TestResults.NotMonitored
                        RetVal = "Heartbeat Testing Disabled"

                    Case TestResults.FirePanelAlarm
                        RetVal = "Panel Alarm"

                    Case TestResults.FirePanelFailure
                        RetVal = "Panel Failure"

                    Case TestResults.FirePanelWarning
                        RetVal = "Panel Warning"

                    ' Any result value that has no case of its own is reported as a general
                    ' failure to contact the device.
                    Case Else
                        RetVal = "Failed to Contact Device"
                End Select

                Return RetVal
            End Get
        End Property

        ''' <summary>
        ''' Derived each time from the current result through the shared GetStatusFromResult
        ''' mapping, so it cannot drift out of step with Result.
        ''' </summary>
        Public Overridable ReadOnly Property Status As TestStates
            Get
                Return GetStatusFromResult(m_Result)
            End Get
        End Property

        Public Overridable ReadOnly Property TestAllowed As Boolean
            Get
                Return Not m_Disabled
            End Get
        End Property

        ''' <summary>
        ''' A blank or whitespace-only Title falls back to a fixed label, so lists showing items
        ''' never display an empty entry.
        ''' </summary>
        Public Overrides Function ToString() As String
            If String.IsNullOrWhiteSpace(Title) Then Return "Status Item"
            Return Title
        End Function
#End Region

#End Region

#Region "************************ Public Functions and Subs ****************"
        ''' <summary>
        ''' The ICloneable implementation is private and forwards to the typed Clone, so callers
        ''' that use the class directly get a TestBase back without a cast.
        ''' </summary>
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' MemberwiseClone copies every field, including m_Disabled and m_Result, so the copy keeps
        ''' the same enabled state and result without going through the setters.
        ''' </summary>
        Public Overridable Function Clone() As TestBase
            Dim NewItem As TestBase

            NewItem = DirectCast(MemberwiseClone(), TestBase)
            ' The three parameter objects are then replaced by the result of each one's own Clone
            ' call, and the ?. operator keeps Nothing as Nothing.
            NewItem.MonitorParams = MonitorParams?.Clone
            NewItem.ExtSuperParams = ExtSuperParams?.Clone
            NewItem.FirePanelParams = FirePanelParams?.Clone

            Return NewItem
        End Function

        ''' <summary>
        ''' Clears the fields that the chosen test method does not use, so that later validation and
        ''' signatures only look at meaningful values.
        ''' </summary>
        Public Overridable Function CleanFields() As Boolean
            Try
                ' The order matters here. ItemType is forced to Standard first, so the next check
                ' then clears the failover addresses. For example, a HeartBeat item saved as
                ' Failover becomes Standard and loses its SecondaryIP and VirtualIP.
                If Not MethodAllowsFailover(TestMethod) Then _
                    ItemType = TestTypes.Standard

                ' MethodAllowsPort follows MethodPortRange(...).HasRange, so the port is kept only
                ' for methods whose range reports one.
                If Not MethodAllowsPort(TestMethod) Then _
                    Port = 0

                If ItemType <> TestTypes.Failover Then
                    SecondaryIP = ""
                    VirtualIP = ""
                End If

                Return True
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies the configured fields from SrcItem, and also copies the runtime state when
        ''' CopyRuntime is True. It returns False for a Nothing source, for a failed runtime copy,
        ''' or for any exception; fields copied before an exception stay copied.
        ''' </summary>
        Public Overridable Function CopyProperties(SrcItem As TestBase, CopyRuntime As Boolean) As Boolean
            Dim RetVal As Boolean = True

            Try
                If SrcItem Is Nothing Then
                    RetVal = False
                Else
                    ItemID = SrcItem.ItemID
                    Title = SrcItem.Title
                    Description = SrcItem.Description
                    MacAddress = SrcItem.MacAddress
                    DevType = SrcItem.DevType
                    TestMethod = SrcItem.TestMethod
                    ItemType = SrcItem.ItemType
                    PrimaryIP = SrcItem.PrimaryIP
                    SecondaryIP = SrcItem.SecondaryIP
                    VirtualIP = SrcItem.VirtualIP
                    Port = SrcItem.Port
                    ' Disabled is assigned through its property, so the Result of this item is
                    ' adjusted to match. This happens before CopyRuntimeState, so the copied
                    ' Result is checked against the new enabled state.
                    Disabled = SrcItem.Disabled

                    If CopyRuntime Then
                        If Not CopyRuntimeState(SrcItem) Then RetVal = False
                    End If
                End If
            Catch ex As Exception
                RetVal = False
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Copies the result, notify stamp and the three parameter objects from a ResultParams
        ''' source. Each non-Nothing parameter object is taken through its Clone method, and each
        ''' Nothing one clears the matching property here.
        ''' </summary>
        Public Overridable Function CopyRuntimeState(SrcParams As ResultParams) As Boolean
            Dim RetVal As Boolean = True

            Try
                If SrcParams Is Nothing Then
                    RetVal = False
                Else
                    ' This goes through the Result setter, so a result that conflicts with this
                    ' item's Disabled state is ignored while the other runtime values are still
                    ' copied.
                    Result = SrcParams.Result
                    NotifyStamp = SrcParams.NotifyStamp

                    If SrcParams.MonitorParams Is Nothing Then
                        MonitorParams = Nothing
                    Else
                        MonitorParams = SrcParams.MonitorParams.Clone
                    End If

                    If SrcParams.ExtSuperParams Is Nothing Then
                        ExtSuperParams = Nothing
                    Else
                        ExtSuperParams = SrcParams.ExtSuperParams.Clone
                    End If

                    If SrcParams.FirePanelParams Is Nothing Then
                        FirePanelParams = Nothing
                    Else
                        FirePanelParams = SrcParams.FirePanelParams.Clone
                    End If
                End If
            Catch ex As Exception
                RetVal = False
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Does the same work as the ResultParams overload, but reads from another TestBase. The
        ''' same rule applies: the Result setter may reject the copied result if it does not fit
        ''' this item's Disabled state.
        ''' </summary>
        Public Overridable Function CopyRuntimeState(SrcItem As TestBase) As Boolean
            Dim RetVal As Boolean = True

            Try
                If SrcItem Is Nothing Then
                    RetVal = False
                Else
                    Result = SrcItem.Result
                    NotifyStamp = SrcItem.NotifyStamp

                    If SrcItem.MonitorParams Is Nothing Then
                        MonitorParams = Nothing
                    Else
                        MonitorParams = SrcItem.MonitorParams.Clone
                    End If

                    If SrcItem.ExtSuperParams Is Nothing Then
                        ExtSuperParams = Nothing
                    Else
                        ExtSuperParams = SrcItem.ExtSuperParams.Clone
                    End If

                    If SrcItem.FirePanelParams Is Nothing Then
                        FirePanelParams = Nothing
                    Else
                        FirePanelParams = SrcItem.FirePanelParams.Clone
                    End If
                End If
            Catch ex As Exception
                RetVal = False
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Builds a comma-separated key from DevType, the numeric ItemType and the addresses. For
        ''' DevType 5, a Standard item with primary P gives "5,t,P", where t is the integer value of
        ''' ItemType. A Failover item adds ",S,V" for its secondary and virtual addresses. Title,
        ''' ID, method and port are not part of it, so items that differ only in those give the same
        ''' signature. An exception gives an empty string.
        ''' </summary>
        Public Overridable Function GetSignature() As String
            Dim RetVal As String
            Dim SigBuilder As New Text.StringBuilder

            Try
                SigBuilder = New Text.StringBuilder(100)

                SigBuilder.Append(DevType)
                SigBuilder.Append(",")
                SigBuilder.Append(CInt(ItemType))
                SigBuilder.Append(",")
                SigBuilder.Append(PrimaryIP)

                If ItemType = TestTypes.Failover Then
                    SigBuilder.Append(",")
                    SigBuilder.Append(SecondaryIP)
                    SigBuilder.Append(",")
                    SigBuilder.Append(VirtualIP)
                End If

                RetVal = SigBuilder.ToString
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                RetVal = ""
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Resets the runtime state to its starting values. The reset goes through the Result
        ''' setter, so a disabled item keeps its Disabled result instead of becoming StatusUnknown.
        ''' </summary>
        Public Overridable Sub InitRuntime(IsNewItem As Boolean)
            Try
                Result = TestResults.StatusUnknown
                NotifyStamp = ""
                MonitorParams = Nothing
                ExtSuperParams = Nothing
                FirePanelParams = Nothing
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Returns True only when every check passes. When CheckID is True, ItemID must parse as a
        ''' GUID. Title must not be blank. The addresses must suit ItemType, and the port must fit
        ''' the method's range when that range reports one. An ItemType other than Standard or
        ''' Failover never passes.
        ''' </summary>
        Public Overridable Function IsValidItem(CheckID As Boolean) As Boolean
            Dim RetVal As Boolean

            Try
                RetVal = False
                Dim ValidFields As Boolean

                If CheckID Then
                    Dim NewGUID As Guid
                    If Not String.IsNullOrWhiteSpace(ItemID) AndAlso
                            Guid.TryParse(ItemID, NewGUID) Then ValidFields = True
                Else
                    'Don't check ItemID
                    ValidFields = True
                End If

                ' Note that 'And' here evaluates both sides, but both sides are simple checks with
                ' no side effects, so the result is the same as with AndAlso.
                If ValidFields And Not String.IsNullOrWhiteSpace(Title) Then
                    Select Case ItemType
                        Case TestTypes.Standard
                            If Validation.ValidIPSyntax(PrimaryIP) Then RetVal = True

                        Case TestTypes.Failover
                            ' A Failover item needs three addresses with valid syntax that are
                            ' also pairwise different. The comparison is plain string equality, so
                            ' the same address written two different ways would still count as
                            ' distinct.
                            If Validation.ValidIPSyntax(PrimaryIP) AndAlso
                                    Validation.ValidIPSyntax(SecondaryIP) AndAlso
                                    Validation.ValidIPSyntax(VirtualIP) AndAlso
                                    (PrimaryIP <> SecondaryIP And
                                    PrimaryIP <> VirtualIP And
                                    SecondaryIP <> VirtualIP) Then RetVal = True
                    End Select

                    If RetVal Then
                        ' The port is only checked when the method's PortRange reports a range.
                        ' For other methods, any Port value is accepted here, and CleanFields will
                        ' already have set it to 0.
                        Dim PortVals As PortRange = MethodPortRange(TestMethod)
                        If PortVals.HasRange AndAlso Not PortVals.ValidPort(Port) Then RetVal = False
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                RetVal = False
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Checks this item's ExtSuperParams against the given object. Two Nothing values match. A
        ''' Nothing here with a non-Nothing argument does not match. Otherwise the comparison is
        ''' left to the stored object's SettingsMatch, which may receive Nothing. Any exception
        ''' counts as a mismatch and is not traced.
        ''' </summary>
        Public Overridable Function ExtSuperParamsMatch(params As ExtSuperResponse) As Boolean
            Dim RetVal As Boolean

            Try
                Dim Difference As Boolean = False

                If ExtSuperParams Is Nothing Then
                    If params IsNot Nothing Then Difference = True
                ElseIf Not ExtSuperParams.SettingsMatch(params) Then
                    Difference = True
                End If

                RetVal = Not Difference
            Catch ex As Exception
                RetVal = False
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Follows the same matching rules as ExtSuperParamsMatch, but applied to the fire panel
        ''' parameters.
        ''' </summary>
        Public Overridable Function FirePanelParamsMatch(params As FirePanelData) As Boolean
            Dim RetVal As Boolean

            Try
                Dim Difference As Boolean = False

                If FirePanelParams Is Nothing Then
                    If params IsNot Nothing Then Difference = True
                ElseIf Not FirePanelParams.SettingsMatch(params) Then
                    Difference = True
                End If

                RetVal = Not Difference
            Catch ex As Exception
                RetVal = False
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Follows the same matching rules as ExtSuperParamsMatch, but applied to the monitor
        ''' parameters.
        ''' </summary>
        Public Overridable Function MonitorParamsMatch(params As MonitorResponse) As Boolean
            Dim RetVal As Boolean

            Try
                Dim Difference As Boolean = False

                If MonitorParams Is Nothing Then
                    If params IsNot Nothing Then Difference = True
                ElseIf Not MonitorParams.SettingsMatch(params) Then
                    Difference = True
                End If

                RetVal = Not Difference
            Catch ex As Exception
                RetVal = False
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Compares only the runtime side: Result, NotifyStamp and the three parameter objects.
        ''' Checking stops at the first difference. A Nothing OtherItem is always a mismatch.
        ''' </summary>
        Public Overridable Function ResultsMatch(OtherItem As TestBase) As Boolean
            Dim RetVal As Boolean

            Try
                Dim Difference As Boolean = False

                If OtherItem Is Nothing Then
                    Difference = True
                ElseIf Result <> OtherItem.Result Then
                    Difference = True
                ElseIf StrComp(NotifyStamp, OtherItem.NotifyStamp, CompareMethod.Binary) <> 0 Then
                    Difference = True
                ElseIf Not MonitorParamsMatch(OtherItem.MonitorParams) Then
                    Difference = True
                ElseIf Not ExtSuperParamsMatch(OtherItem.ExtSuperParams) Then
                    Difference = True
                ElseIf Not FirePanelParamsMatch(OtherItem.FirePanelParams) Then
                    Difference = True
                End If

                RetVal = Not Difference
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                RetVal = False
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Compares every user-configured field plus Disabled, using case-sensitive binary
        ''' comparison for strings. Runtime values are ignored, so two items with different results
        ''' can still match here.
        ''' </summary>
        Public Overridable Function SettingsMatch(OtherItem As TestBase) As Boolean
            Dim RetVal As Boolean

            Try
                Dim Difference As Boolean = False

                If OtherItem Is Nothing Then
                    Difference = True
                ElseIf StrComp(ItemID, OtherItem.ItemID, CompareMethod.Binary) <> 0 Then
                    Difference = True
                ElseIf StrComp(Title, OtherItem.Title, CompareMethod.Binary) <> 0 Then
                    Difference = True
                ElseIf StrComp(Description, OtherItem.Description, CompareMethod.Binary) <> 0 Then
                    Difference = True
                ElseIf StrComp(MacAddress, OtherItem.MacAddress, CompareMethod.Binary) <> 0 Then
                    Difference = True
                ElseIf DevType <> OtherItem.DevType Then
                    Difference = True
                ElseIf TestMethod <> OtherItem.TestMethod Then
                    Difference = True
                ElseIf ItemType <> OtherItem.ItemType Then
                    Difference = True
                ElseIf StrComp(PrimaryIP, OtherItem.PrimaryIP, CompareMethod.Binary) <> 0 Then
                    Difference = True
                ElseIf StrComp(SecondaryIP, OtherItem.SecondaryIP, CompareMethod.Binary) <> 0 Then
                    Difference = True
                ElseIf StrComp(VirtualIP, OtherItem.VirtualIP, CompareMethod.Binary) <> 0 Then
                    Difference = True
                ElseIf Port <> OtherItem.Port Then
                    Difference = True
                ElseIf Disabled <> OtherItem.Disabled Then
                    Difference = True
                End If

                RetVal = Not Difference
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                RetVal = False
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Checks this item against the server's limits and, along the way, edits it in place: it
        ''' trims Title and Description, and calls CleanFields. Each step runs only if all earlier
        ''' steps passed. Edits made before a failing step are kept. A Nothing params causes an
        ''' exception, which is caught and returns False.
        ''' </summary>
        Public Overridable Function Validate(params As ServerParams, CheckID As Boolean) As Boolean
            Dim RetVal As Boolean = True

            Try

                '****************************************************************
                If RetVal Then
                    ' The item's TestMethod must be one of the methods the server offers, and a
                    ' missing list rejects every item.
                    If params.Test_AvailMethods Is Nothing Then
                        RetVal = False
                    ElseIf Not params.Test_AvailMethods.Contains(TestMethod) Then
                        RetVal = False
                    End If
                End If

                '****************************************************************
                If RetVal Then
                    ' The item's ItemType must be one of the types the server offers, and a
                    ' missing list rejects every item.
                    If params.Test_AvailTypes Is Nothing Then
                        RetVal = False
                    ElseIf Not params.Test_AvailTypes.Contains(ItemType) Then
                        RetVal = False
                    End If
                End If

                '****************************************************************
                If RetVal Then
                    'Fix Title Issues
                    If String.IsNullOrWhiteSpace(Title) Then
                        RetVal = False
                    ElseIf params.Test_MaxTitleLength <= 0 Then
                        ' A non-positive maximum title length rejects every non-blank title
                        ' instead of truncating it.
                        RetVal = False
                    ElseIf Title.Length > params.Test_MaxTitleLength Then
                        ' Titles that are too long are cut, not rejected. Mid is 1-based, so with
                        ' a limit of 10, a 15-character title keeps its first 10 characters.
                        Title = Mid(Title, 1, params.Test_MaxTitleLength)
                    End If
                End If

                '****************************************************************
                If RetVal Then
                    'Fix Description Issues
                    If String.IsNullOrWhiteSpace(Description) Then
                        ' A whitespace-only description is stored as an empty string, which passes
                        ' no matter what the length limit is.
                        Description = ""
                    ElseIf params.Test_MaxDescLength <= 0 Then
                        ' A non-positive maximum description length rejects any non-blank
                        ' description.
                        RetVal = False
                    ElseIf Description.Length > params.Test_MaxDescLength Then
                        ' Descriptions that are too long are cut to the limit in the same 1-based
                        ' way as titles.
                        Description = Mid(Description, 1, params.Test_MaxDescLength)
                    End If
                End If

                '****************************************************************
                If RetVal Then
                    'Clean Up Fields
                    If Not CleanFields() Then RetVal = False
                End If

                '****************************************************************
                If RetVal Then
                    'Check Validity of ID Requested
                    If Not IsValidItem(CheckID) Then RetVal = False
                End If
            Catch ex As Exception
                RetVal = False
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

#End Region

#Region "******************** Subs and Functions that should remain Shared ********************"

        ''' <summary>
        ''' Maps a result to the log level used when it is recorded. EsHasDisabled logs as a
        ''' Warning, while Disabled and NotMonitored log as Success, even though GetStatusFromResult
        ''' shows all three as Disabled. Any result without a case, such as CommFailVirtual,
        ''' EsFailures or FirePanelFailure, logs as Failure.
        ''' </summary>
        Public Shared Function GetLogLevelFromResult(ResultVal As TestResults) As LogLevels
            Dim RetVal As LogLevels

            Try
                Select Case ResultVal
                    Case TestResults.StatusUnknown, TestResults.EsHasUnknowns
                        RetVal = LogLevels.StatusChange

                    Case TestResults.Disabled, TestResults.CommSuccessful, TestResults.NotMonitored
                        RetVal = LogLevels.Success

                    Case TestResults.EsHasDisabled
                        RetVal = LogLevels.Warning

                    Case TestResults.CommFailPrimary, TestResults.CommFailSecondary,
                        TestResults.EsPaused, TestResults.EsWarnings,
                        TestResults.NotSupported, TestResults.Undetermined, TestResults.FirePanelWarning
                        RetVal = LogLevels.Problem

                    Case TestResults.FirePanelAlarm, TestResults.EsAlarms
                        RetVal = LogLevels.Alarm

                    Case Else
                        RetVal = LogLevels.Failure
                End Select
            Catch ex As Exception
                RetVal = LogLevels.Failure
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Maps a result to the display state that the Status property uses. CommFailPrimary and
        ''' CommFailSecondary only give a Warning. Any result without a case, including
        ''' CommFailVirtual, EsFailures and FirePanelFailure, gives Failure.
        ''' </summary>
        Public Shared Function GetStatusFromResult(ResultVal As TestResults) As TestStates
            Dim RetVal As TestStates

            Try
                Select Case ResultVal
                    Case TestResults.StatusUnknown, TestResults.EsHasUnknowns
                        RetVal = TestStates.Unknown

                    Case TestResults.Disabled, TestResults.NotMonitored, TestResults.EsHasDisabled
                        RetVal = TestStates.Disabled

                    Case TestResults.CommSuccessful
                        RetVal = TestStates.Good

                    Case TestResults.CommFailPrimary, TestResults.CommFailSecondary, TestResults.EsPaused,
                        TestResults.EsWarnings, TestResults.NotSupported, TestResults.Undetermined, TestResults.FirePanelWarning
                        RetVal = TestStates.Warning

                    Case TestResults.FirePanelAlarm, TestResults.EsAlarms
                        RetVal = TestStates.Alarm

                    Case Else
                        RetVal = TestStates.Failure
                End Select
            Catch ex As Exception
                RetVal = TestStates.Failure
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Returns True for the Active and Alarm panel states. Every other state leaves the Select
        ''' without a Return, so the function returns its default value, False.
        ''' </summary>
        Public Shared Function IsFirePanelAlarmState(StateVal As FirePanelStates) As Boolean
            Try
                Select Case StateVal
                    Case FirePanelStates.Active
                        Return True

                    Case FirePanelStates.Alarm
                        Return True
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Returns True for the Failure and SystemOffline panel states. Every other state falls
        ''' through to the default value, False.
        ''' </summary>
        Public Shared Function IsFirePanelFailureState(StateVal As FirePanelStates) As Boolean
            Try
                Select Case StateVal
                    Case FirePanelStates.Failure
                        Return True

                    Case FirePanelStates.SystemOffline
                        Return True
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Returns True for the trouble, supervise and silenced panel states. Every other state
        ''' falls through to the default value, False.
        ''' </summary>
        Public Shared Function IsFirePanelWarningState(StateVal As FirePanelStates) As Boolean
            Try
                Select Case StateVal
                    Case FirePanelStates.Trouble
                        Return True

                    Case FirePanelStates.Supervise
                        Return True

                    Case FirePanelStates.SilencedAlarm
                        Return True

                    Case FirePanelStates.SilencedTrouble
                        Return True
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Returns True only for the three FirePanel result values, and False by default for every
        ''' other result.
        ''' </summary>
        Public Shared Function IsFirePanelResult(ResultVal As TestResults) As Boolean
            Try
                Select Case ResultVal
                    Case TestResults.FirePanelAlarm
                        Return True

                    Case TestResults.FirePanelFailure
                        Return True

                    Case TestResults.FirePanelWarning
                        Return True
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Returns True for methods that carry fire panel or extended supervisor details.
        ''' MonitorStatus is not included, even though it has its own parameter object. All other
        ''' methods fall through to False.
        ''' </summary>
        Public Shared Function MethodAllowsDetails(MethodVal As TestMethods) As Boolean
            Try
                If MethodAllowsFirePanelParams(MethodVal) Then
                    Return True
                ElseIf MethodAllowsExtSuperParams(MethodVal) Then
                    Return True
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Only the ExtendSuper method carries ExtSuperResponse parameters.
        ''' </summary>
        Public Shared Function MethodAllowsExtSuperParams(MethodVal As TestMethods) As Boolean
            Dim RetVal As Boolean = False

            Try
                Select Case MethodVal
                    Case TestMethods.ExtendSuper
                        RetVal = True

                    Case Else
                        RetVal = False
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Only Ping and PortScan may use the Failover item type. CleanFields uses this to force
        ''' every other method back to Standard.
        ''' </summary>
        Public Shared Function MethodAllowsFailover(MethodVal As TestMethods) As Boolean

            Dim RetVal As Boolean = False

            Try
                Select Case MethodVal
                    Case TestMethods.Ping, TestMethods.PortScan
                        RetVal = True

                    Case Else
                        RetVal = False
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Only the FirePanel method carries FirePanelData parameters.
        ''' </summary>
        Public Shared Function MethodAllowsFirePanelParams(MethodVal As TestMethods) As Boolean
            Dim RetVal As Boolean = False

            Try
                Select Case MethodVal
                    Case TestMethods.FirePanel
                        RetVal = True

                    Case Else
                        RetVal = False
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Only the MonitorStatus method carries MonitorResponse parameters.
        ''' </summary>
        Public Shared Function MethodAllowsMonitorParams(MethodVal As TestMethods) As Boolean
            Dim RetVal As Boolean = False

            Try
                Select Case MethodVal
                    Case TestMethods.MonitorStatus
                        RetVal = True

                    Case Else
                        RetVal = False
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Returns True only when the method's PortRange reports a range. Otherwise, or after an
        ''' exception, it falls through to the default value, False.
        ''' </summary>
        Public Shared Function MethodAllowsPort(MethodVal As TestMethods) As Boolean
            Try
                If MethodPortRange(MethodVal).HasRange Then Return True
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Ping, PortScan and HeartBeat return True. Every other method returns False.
        ''' </summary>
        Public Shared Function MethodAllowsRange(MethodVal As TestMethods) As Boolean
            Dim RetVal As Boolean = False

            Try
                Select Case MethodVal
                    Case TestMethods.Ping, TestMethods.PortScan, TestMethods.HeartBeat
                        RetVal = True

                    Case Else
                        RetVal = False
                End Select
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Builds a new PortRange for each call. ExtendSuper and MonitorStatus get one built with a
        ''' single True argument, and FirePanel gets one built with two. Every other method gets the
        ''' parameterless one. HasRange and ValidPort on the result are what CleanFields,
        ''' MethodAllowsPort and IsValidItem use.
        ''' </summary>
        Public Shared Function MethodPortRange(MethodVal As TestMethods) As PortRange
            Select Case MethodVal
                Case TestMethods.ExtendSuper, TestMethods.MonitorStatus
                    Return New PortRange(True)

                Case TestMethods.FirePanel
                    Return New PortRange(True, True)

                Case Else
                    Return New PortRange()
            End Select
        End Function

#End Region

#Region "**************************** Private Fields ***************************************"
        ''' <summary>
        ''' These fields back the Disabled and Result properties. The setters keep them consistent
        ''' with each other, while MemberwiseClone copies them directly.
        ''' </summary>
        Private m_Disabled As Boolean = False

        ''' <summary>
        ''' Nothing gives the zero value of the TestResults enum until a result is assigned or
        ''' InitRuntime runs.
        ''' </summary>
        Private m_Result As TestResults = Nothing

#End Region
    End Class
End Namespace
