' Loads and saves the status monitor's data files: the device type table, the per-type import
' method overrides, CSV device imports, the sectioned status file, the encrypted settings,
' password and monitor ID files, and the alert service configuration. Each reader builds fresh
' result objects and reports problems through a Boolean or ReadResults value. Most readers keep
' going past a bad line, so one defect does not discard the rest of the file. ReadImportFile
' consults the dictionaries filled by ReadDeviceTypes and ReadImportMethods to choose each
' device's test method, so those two are loaded first. Writers that produce content build it in a
' temporary file and copy that over the target, using the tags and value formats their matching
' readers parse, so saved files load back the same way.
Imports System.Text.RegularExpressions
Imports StatusMonitor.DataItems
Imports StatusMonitor.Settings
Imports StatusMonitor.Support
Imports StatusMonitor.Support.Validation
Imports Enums

''' <summary>
''' Declares no fields; every method works only from its parameters and the files it touches, so an
''' instance carries no state from one call to the next. The shared members resolve and check data
''' file names without needing an instance.
''' </summary>
Friend Class FileManager
#Region "Sub Declarations"
    ''' <summary>
    ''' Identifies each data file the program keeps. GetFileName maps every member except None to a
    ''' fixed file name, and IsReservedFile walks all members, so a new member also needs a
    ''' GetFileName case or IsReservedFile skips it.
    ''' </summary>
    Public Enum DataFiles
        None = 0
        LocalData = 1
        DeviceTypes = 2
        Settings = 3
        MonitorInfo = 4
        FileBackupMain = 5
        FileBackupSec = 6
        EditBackupMain = 7
        EditBackupSec = 8
        UpgradeBackup = 9
        ImportMethods = 10
        VAlertAPI = 11
        VAlertConfig = 12
        MonitorID = 13
    End Enum
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Builds the device type table from comma-separated "type ID, test method, description"
    ''' records. It returns True only if the file exists and no line threw an exception. Lines that
    ''' fail validation are skipped quietly and do not change the result. The resulting table feeds
    ''' ReadImportFile, where each device's base test method and fallback title come from its type
    ''' entry.
    ''' </summary>
    Public Function ReadDeviceTypes(ByVal FileName As String, ByVal params As ServerParams, ByRef DevTypes As Dictionary(Of Integer, DeviceType)) As Boolean
        Dim objFile As IO.StreamReader = Nothing
        Dim strRec As String
        Dim MyData() As String
        Dim intTypeID As Integer
        Dim strTmp As String
        Dim intTmp As Integer
        Dim intTmp2 As Integer
        Dim objDT As DeviceType

        Try
            ReadDeviceTypes = True
            ' Replaced before the existence check, so a missing file still leaves the caller an
            ' empty, non-null dictionary alongside the False result.
            DevTypes = New Dictionary(Of Integer, DeviceType)
            If Not IO.File.Exists(FileName) Then
                ReadDeviceTypes = False
            Else
                objFile = IO.File.OpenText(FileName)
                ' Peek returns -1 only at the end of the stream, so every line is read, including
                ' blank ones, which the length test then skips.
                Do While objFile.Peek <> -1
                    Try
                        strRec = objFile.ReadLine
                        If strRec.Length > 0 Then
                            'Break the record into the appropriate data values
                            MyData = Nothing
                            ' Fields beyond the third are ignored, and a description that itself
                            ' contains a comma keeps only the text before that comma. Example:
                            ' "12, 3, Door Panel" yields ID 12, method code 3 and description
                            ' "Door Panel".
                            MyData = Split(strRec, ",")
                            If MyData.Length >= 3 Then
                                strTmp = Trim(MyData(0))
                                ' Type IDs must pass the digit check, otherwise the line is
                                ' dropped. A digit string too large for Integer makes CInt throw;
                                ' the per-line handler catches that, turns the overall result
                                ' False and lets reading continue.
                                If IsDigitString(strTmp) Then
                                    intTypeID = CInt(strTmp)
                                    ' The first record for a given ID wins; later duplicates are
                                    ' ignored without affecting the result.
                                    If Not DevTypes.ContainsKey(intTypeID) Then
                                        'Parse the test method if provided
                                        strTmp = Trim(MyData(1))
                                        ' The configured default method applies unless the file's
                                        ' method code passes all of these: it is numeric, a
                                        ' defined TestMethods value, not None, and listed among
                                        ' the available methods. Example: a code that is not
                                        ' defined in the enum falls back to the default instead of
                                        ' failing the line.
                                        intTmp2 = CInt(params.Test_DefMethod)
                                        If IsDigitString(strTmp) Then
                                            intTmp = CInt(strTmp)
                                            If System.Enum.IsDefined(GetType(TestMethods), intTmp) Then
                                                If intTmp <> TestMethods.None Then
                                                    If params.Test_AvailMethods.Contains(CType(intTmp, TestMethods)) Then
                                                        intTmp2 = intTmp
                                                    End If
                                                End If
                                            End If
                                        End If

                                        objDT = New DeviceType()
                                        With objDT
                                            .TypeID = intTypeID
                                            .Description = Trim(MyData(2))
                                            .TestMethod = CType(intTmp2, TestMethods)
                                        End With
                                        DevTypes.Add(intTypeID, objDT)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure on one line marks the whole read as failed, but the loop moves
                        ' on to the next line. Callers therefore receive a partial table together
                        ' with False.
                        ReadDeviceTypes = False
                        Trace.WriteLine(ex.ToString)
                    End Try
                Loop
            End If
        Catch ex As Exception
            ReadDeviceTypes = False
            Trace.WriteLine(ex.ToString)
        Finally
            ' Runs on success and failure alike, so the file handle is released even when reading
            ' throws.
            If Not objFile Is Nothing Then
                objFile.Close()
                objFile = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Parses a CSV export of devices into TestServer items. The header row locates each column by
    ''' name, so column order in the file does not matter. It returns OK with the list filled, or
    ''' FileNotFound, FileContentError or FileIOError with the list emptied. Rows that fail
    ''' validation are dropped one at a time without changing the result. DevTypes and MethodData
    ''' decide each device's test method and can supply its title when the row gives none.
    ''' </summary>
    Public Function ReadImportFile(ByVal FileName As String, ByVal params As ServerParams, ByVal DevTypes As Dictionary(Of Integer, DeviceType), ByVal MethodData As Dictionary(Of Integer, ImportMethodData), ByRef ItemList As List(Of TestServer)) As ReadResults
        Dim ArrHeaders() As String
        Dim intMacIdx As Integer
        Dim intIPIdx As Integer
        Dim intTypeIdx As Integer
        Dim intDescIdx As Integer
        Dim intNameIdx As Integer
        Dim intPrimProtIdx As Integer
        Dim intPeerIdx As Integer
        Dim intVIPIdx As Integer
        Dim intVerMajIdx As Integer
        Dim intVerMinIdx As Integer
        Dim ArrData() As String
        Dim strNameVal As String
        Dim lngMaxItems As Integer
        Dim strField As String
        Dim lngVerMaj As Integer
        Dim lngVerMin As Integer
        Dim strPrimIP As String
        Dim strSecIP As String
        Dim strVirtIP As String
        Dim blnPrimProt As Boolean
        Dim blnIPOK As Boolean
        Dim blnVIPOK As Boolean
        Dim objTmp As TestServer
        Dim objMethod As ImportMethodData
        Dim objFile As IO.StreamReader = Nothing

        Try
            ReadImportFile = ReadResults.Success
            ' Replaced up front so the Finally block can clear it on any outcome other than OK.
            ItemList = New List(Of TestServer)
            If Not IO.File.Exists(FileName) Then
                'File doesn't exist
                ReadImportFile = ReadResults.FileNotFound
            Else
                objFile = IO.File.OpenText(FileName)
                ' An empty file has no header row to work from, so it is treated as malformed
                ' content rather than as an empty import.
                If objFile.Peek = -1 Then
                    'File is empty
                    ReadImportFile = ReadResults.FileContentError
                Else
                    'Get the header row to find where each column is
                    ArrHeaders = Split(LCase(objFile.ReadLine), ",")
                    If ArrHeaders.Length = 0 Then
                        'No headers found on line 1
                        ReadImportFile = ReadResults.FileContentError
                    Else
                        ' Header names are matched exactly after lower-casing and are not trimmed,
                        ' so a header such as " ipaddress" with a leading space is not found.
                        ' Array.IndexOf returns -1 for an absent column, and the checks below
                        ' treat -1 as "column not present".
                        intMacIdx = Array.IndexOf(ArrHeaders, "macnum")
                        intIPIdx = Array.IndexOf(ArrHeaders, "ipaddress")
                        intTypeIdx = Array.IndexOf(ArrHeaders, "typeid")
                        intDescIdx = Array.IndexOf(ArrHeaders, "typedesc")
                        intNameIdx = Array.IndexOf(ArrHeaders, "boxname")
                        intPrimProtIdx = Array.IndexOf(ArrHeaders, "failoverprimary")
                        intVIPIdx = Array.IndexOf(ArrHeaders, "failovervirtualip")
                        intPeerIdx = Array.IndexOf(ArrHeaders, "failoverpeerip")
                        intVerMajIdx = Array.IndexOf(ArrHeaders, "revmajor")
                        intVerMinIdx = Array.IndexOf(ArrHeaders, "revminor")
                        ' The IP address, type ID and box name columns are mandatory for the whole
                        ' file; without any of them nothing is imported. The MAC, type description
                        ' and version columns are optional.
                        If intIPIdx < 0 Or intTypeIdx < 0 Or intNameIdx < 0 Then
                            'Missing required metadata columns
                            ReadImportFile = ReadResults.FileContentError
                        ElseIf intPrimProtIdx < 0 Or intVIPIdx < 0 Or intPeerIdx < 0 Then
                            ' The three failover columns are used only as a set. If any one is
                            ' absent, all three are marked absent and every row imports as a
                            ' Normal device.
                            intPrimProtIdx = -1
                            intVIPIdx = -1
                            intPeerIdx = -1
                        End If
                    End If

                    If ReadImportFile = ReadResults.Success Then
                        ' The status never changes inside this loop, so every remaining line is
                        ' read. Individual rows are rejected through the local flags instead.
                        Do While objFile.Peek <> -1 And ReadImportFile = ReadResults.Success
                            Try
                                'By default all items are OK
                                blnPrimProt = True
                                ' blnIPOK means the row is still importable, and blnVIPOK means
                                ' the row also carries usable failover data. Clearing blnVIPOK
                                ' only downgrades the row to a Normal device, while clearing
                                ' blnIPOK drops the row.
                                blnIPOK = True
                                blnVIPOK = True
                                lngVerMaj = 0
                                lngVerMin = 0
                                strPrimIP = ""
                                strSecIP = ""
                                strVirtIP = ""
                                ArrData = Nothing
                                ArrData = Split(objFile.ReadLine, ",")
                                If ArrData.Length = 0 Then
                                    'Blank line
                                    blnIPOK = False 'Will likely result in wasted space but eliminates confusing the end user
                                Else
                                    'Get the item to add
                                    objTmp = New TestServer()

                                    'Start with the data we need
                                    lngMaxItems = ArrData.GetUpperBound(0)
                                    ' lngMaxItems is the highest index present in this row, so an
                                    ' index beyond it means the row is shorter than the header.
                                    ' The primary address must be present and valid. It is stored
                                    ' in the form FixIP returns, the same form used for the peer
                                    ' and virtual addresses compared below.
                                    If blnIPOK Then
                                        If intIPIdx > lngMaxItems Then
                                            'Column has no data
                                            blnIPOK = False
                                        Else
                                            strField = Trim(ArrData(intIPIdx))
                                            If ValidIP(strField) Then
                                                strPrimIP = FixIP(strField)
                                            Else
                                                'Invalid IP address
                                                blnIPOK = False
                                            End If
                                        End If
                                    End If

                                    ' The peer and virtual addresses are only examined while the
                                    ' row still qualifies for failover. A missing or invalid peer
                                    ' skips the virtual address check entirely.
                                    If blnIPOK And blnVIPOK Then
                                        If intPeerIdx < 0 Or intPeerIdx > lngMaxItems Then
                                            'Column doesn't exist or has no data
                                            blnVIPOK = False
                                        Else
                                            strField = Trim(ArrData(intPeerIdx))
                                            If ValidIP(strField) Then
                                                strSecIP = FixIP(strField)
                                            Else
                                                'Invalid secondary IP provided
                                                blnVIPOK = False
                                            End If
                                        End If
                                    End If

                                    If blnIPOK And blnVIPOK Then
                                        If intVIPIdx < 0 Or intVIPIdx > lngMaxItems Then
                                            'Column doesn't exist or has no data
                                            blnVIPOK = False
                                        Else
                                            strField = Trim(ArrData(intVIPIdx))
                                            If ValidIP(strField) Then
                                                strVirtIP = FixIP(strField)
                                            Else
                                                'Invalid virtual IP provided
                                                blnVIPOK = False
                                            End If
                                        End If
                                    End If

                                    'Finally check if we have duplicate primary/virtual/peer addresses
                                    If blnIPOK And blnVIPOK Then
                                        ' Failover needs three distinct addresses. Example: if the
                                        ' row address and the virtual address are both A, the row
                                        ' imports as a Normal device on A, whatever the peer is.
                                        If strPrimIP = strSecIP Or strPrimIP = strVirtIP Or strSecIP = strVirtIP Then
                                            blnVIPOK = False
                                        End If
                                    End If

                                    If blnIPOK And blnVIPOK Then
                                        ' Any value other than exactly "1" means the row's own
                                        ' address is the secondary unit. A row too short to hold
                                        ' this column loses its failover data.
                                        If intPrimProtIdx < 0 Or intPrimProtIdx > lngMaxItems Then
                                            'Column doesn't exist or has no data
                                            blnVIPOK = False
                                        Else
                                            strField = Trim(ArrData(intPrimProtIdx))
                                            If strField = "1" Then
                                                blnPrimProt = True
                                            Else
                                                blnPrimProt = False
                                            End If
                                        End If
                                    End If

                                    'Set item type based on what data was provided loaded
                                    If blnIPOK Then
                                        ' Decides which physical unit is primary. Example:
                                        ' ipaddress A, peer B, virtual C with failoverprimary 0
                                        ' gives PrimaryIP B, SecondaryIP A and VirtualIP C. With
                                        ' failoverprimary 1 the result is PrimaryIP A and
                                        ' SecondaryIP B.
                                        If blnVIPOK Then
                                            objTmp.ItemType = TestTypes.Failover
                                            objTmp.VirtualIP = strVirtIP
                                            If blnPrimProt Then
                                                objTmp.PrimaryIP = strPrimIP
                                                objTmp.SecondaryIP = strSecIP
                                            Else
                                                objTmp.PrimaryIP = strSecIP
                                                objTmp.SecondaryIP = strPrimIP
                                            End If
                                        Else
                                            objTmp.ItemType = TestTypes.Normal
                                            objTmp.PrimaryIP = strPrimIP
                                            objTmp.SecondaryIP = ""
                                            objTmp.VirtualIP = ""
                                            ' Forced to True so the MAC step below treats every
                                            ' Normal row as describing the primary unit.
                                            blnPrimProt = True
                                        End If
                                    End If

                                    If blnIPOK Then
                                        ' The row's MAC belongs to the row's own address, so it is
                                        ' kept only when that address became PrimaryIP. For a row
                                        ' describing the secondary unit the MAC is discarded. An
                                        ' empty or malformed MAC is ignored without rejecting the
                                        ' row.
                                        If blnPrimProt Then
                                            If intMacIdx >= 0 And intMacIdx <= lngMaxItems Then
                                                strField = Trim(ArrData(intMacIdx))
                                                If strField.Length > 0 Then
                                                    If ValidMacAddress(strField) Then
                                                        objTmp.MacAddress = strField
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    If blnIPOK Then
                                        ' A missing or non-numeric type ID rejects the row. The
                                        ' value is not checked against DevTypes here, so rows with
                                        ' unknown types are still imported.
                                        If intTypeIdx > lngMaxItems Then
                                            'Column has no data
                                            blnIPOK = False
                                        Else
                                            strField = Trim(ArrData(intTypeIdx))
                                            If Not IsDigitString(strField) Then
                                                'Invalid device type
                                                blnIPOK = False
                                            Else
                                                objTmp.DevType = CInt(strField)
                                            End If
                                        End If
                                    End If

                                    If blnIPOK Then
                                        ' Both version columns must exist in the header and be
                                        ' present in the row. A valid major with an invalid minor
                                        ' resets both to 0, and an invalid major leaves both at 0.
                                        ' A half-valid version therefore never takes part in the
                                        ' threshold comparison below.
                                        If intVerMajIdx >= 0 And intVerMajIdx <= lngMaxItems _
                                                And intVerMinIdx >= 0 And intVerMinIdx <= lngMaxItems Then
                                            strField = Trim(ArrData(intVerMajIdx))
                                            If IsDigitString(strField) Then
                                                lngVerMaj = CInt(strField)
                                                strField = Trim(ArrData(intVerMinIdx))
                                                If IsDigitString(strField) Then
                                                    lngVerMin = CInt(strField)
                                                Else
                                                    'Don't use the major version at all
                                                    lngVerMaj = 0
                                                    lngVerMin = 0
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Attempt to determine what method should be used based on order of importance
                                    If blnIPOK Then
                                        'Standard method assigned to device type based on factory table
                                        If DevTypes.ContainsKey(objTmp.DevType) Then
                                            ' Precedence runs in three steps. First comes the
                                            ' device type's table method. MethodData's method
                                            ' replaces it when the row's version reaches that
                                            ' type's threshold. The result is cleared to None if
                                            ' it is not an available method. Rows with an unknown
                                            ' device type skip this block entirely.
                                            objTmp.TestMethod = DevTypes(objTmp.DevType).TestMethod
                                            If lngVerMaj > 0 Or lngVerMin > 0 Then
                                                If MethodData.ContainsKey(objTmp.DevType) Then
                                                    objMethod = MethodData(objTmp.DevType)
                                                    If objMethod.VersMajor > 0 Or objMethod.VersMinor > 0 Then
                                                        If params.Test_AvailMethods.Contains(objMethod.TestMethod) Then
                                                            ' Versions are compared on major first, then minor.
                                                            ' Example with a threshold of 2.5: versions 3.0 and
                                                            ' 2.5 use the override method, while 2.4 and 1.9
                                                            ' keep the table method.
                                                            If lngVerMaj > objMethod.VersMajor Then
                                                                objTmp.TestMethod = objMethod.TestMethod
                                                            ElseIf lngVerMaj = objMethod.VersMajor And lngVerMin >= objMethod.VersMinor Then
                                                                objTmp.TestMethod = objMethod.TestMethod
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' The table method may be the configured default,
                                            ' which ReadDeviceTypes stores without checking it
                                            ' against the available set. Availability is therefore
                                            ' verified here, and an unavailable method is cleared
                                            ' to None.
                                            If Not params.Test_AvailMethods.Contains(objTmp.TestMethod) Then
                                                objTmp.TestMethod = TestMethods.None
                                            End If

                                        End If

                                        ' Catches methods cleared above, and any item whose method
                                        ' is still None after the lookup. Failover pairs fall back
                                        ' to FP_Net and single devices to Normal.
                                        If objTmp.TestMethod = TestMethods.None Then
                                            'Fallback to the previous defaults if needed
                                            objTmp.TestMethod = If(objTmp.ItemType = TestTypes.Failover, TestMethods.FP_Net, TestMethods.Normal)
                                        End If
                                    End If

                                    If blnIPOK Then
                                        If intNameIdx > lngMaxItems Then
                                            'Column has no data
                                            blnIPOK = False
                                        Else
                                            ' The title comes from the first non-empty source in
                                            ' this order: the boxname cell, the device type
                                            ' table's description, the row's typedesc cell, then
                                            ' the displayed IP. Example: an empty boxname on a
                                            ' type 12 row takes type 12's description if the table
                                            ' has one. The boxname column must still reach this
                                            ' row even when its value is empty.
                                            strNameVal = Trim(ArrData(intNameIdx))
                                            If strNameVal.Length = 0 And DevTypes.ContainsKey(objTmp.DevType) Then
                                                strNameVal = DevTypes(objTmp.DevType).Description
                                            End If
                                            If strNameVal.Length = 0 And intDescIdx >= 0 And intDescIdx <= lngMaxItems Then
                                                strNameVal = Trim(ArrData(intDescIdx))
                                            End If
                                            If strNameVal.Length = 0 Then
                                                strNameVal = objTmp.DisplayIP
                                            End If
                                            ' A limit of zero or less disables truncation.
                                            ' Example: with a limit of 20, a 25-character name
                                            ' keeps its first 20 characters.
                                            If strNameVal.Length > params.Test_MaxTitleLength And params.Test_MaxTitleLength > 0 Then
                                                strNameVal = Mid(strNameVal, 1, params.Test_MaxTitleLength)
                                            End If
                                            objTmp.Title = strNameVal
                                        End If
                                    End If

                                    'Add the valid item if present
                                    If blnIPOK Then
                                        ' Added only after every step has passed, so an exception
                                        ' partway through a row leaves nothing behind for that
                                        ' row.
                                        ItemList.Add(objTmp)
                                    End If
                                End If
                            Catch ex As Exception
                                ' An error in one row is logged and that row is skipped; the
                                ' overall result is unaffected.
                                Trace.WriteLine(ex.ToString)
                            End Try
                        Loop
                    End If

                    If ReadImportFile = ReadResults.Success Then
                        ' Success is only the in-progress marker. A fully processed file is
                        ' promoted to OK, and the Finally block keeps the list only for OK.
                        ReadImportFile = ReadResults.OK
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            ' An error opening or reading the file itself, outside the per-row handler, is
            ' reported as an I/O failure.
            ReadImportFile = ReadResults.FileIOError
        Finally
            If Not objFile Is Nothing Then
                objFile.Close()
                objFile = Nothing
            End If
            If ReadImportFile <> ReadResults.OK Then
                ' Callers never receive a partial list: every result other than OK leaves ItemList
                ' empty.
                ItemList.Clear()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Loads per-device-type override rules of the form "type ID, method, major version, minor
    ''' version". ReadImportFile uses them to switch a device to another test method once its
    ''' version reaches the threshold. A missing file is not an error and yields an empty
    ''' dictionary. Only lines that throw make the result False; invalid or unusable lines are
    ''' skipped silently.
    ''' </summary>
    Public Function ReadImportMethods(ByVal FileName As String, ByVal params As ServerParams, ByRef MethodData As Dictionary(Of Integer, ImportMethodData)) As Boolean
        Dim objFile As IO.StreamReader = Nothing
        Dim strRec As String
        Dim ArrData() As String
        Dim strValue As String
        Dim TypeID As Integer
        Dim intMethod As Integer
        Dim intVersMaj As Integer
        Dim intVersMin As Integer
        Dim blnOK As Boolean
        Dim intEntry As Integer
        Dim objTmp As ImportMethodData

        Try
            ReadImportMethods = True
            MethodData = New Dictionary(Of Integer, ImportMethodData)
            If IO.File.Exists(FileName) Then
                objFile = IO.File.OpenText(FileName)
                Do While objFile.Peek <> -1
                    Try
                        strRec = objFile.ReadLine
                        ' Lines beginning with "#" are comments. An indented "#" is not
                        ' recognised, because the line is not trimmed before this test.
                        If strRec.Length > 0 AndAlso Not strRec.StartsWith("#") Then
                            'Break the record into the appropriate data values
                            ArrData = Nothing
                            ArrData = Split(strRec, ",")
                            ' Columns past the fourth are ignored. Example: "12,4,2,5" means
                            ' device type 12 switches to method code 4 from version 2.5 onward.
                            If ArrData.Length >= 4 Then
                                blnOK = True
                                TypeID = -1
                                intMethod = 0
                                intVersMaj = 0
                                intVersMin = 0
                                ' All four fields must pass the digit check. The first failure
                                ' abandons the line with blnOK left False.
                                For intEntry = 0 To 3
                                    strValue = Trim(ArrData(intEntry))
                                    If Not IsDigitString(strValue) Then
                                        blnOK = False
                                        Exit For
                                    End If
                                    Select Case intEntry
                                        Case 0
                                            TypeID = CInt(strValue)
                                        Case 1
                                            intMethod = CInt(strValue)
                                        Case 2
                                            intVersMaj = CInt(strValue)
                                        Case 3
                                            intVersMin = CInt(strValue)
                                    End Select
                                Next

                                If blnOK Then
                                    'Verify method and add it
                                    If (intVersMaj > 0 Or intVersMin > 0) AndAlso Not MethodData.ContainsKey(TypeID) Then
                                        ' The method must be a defined, non-None code that is
                                        ' currently available. Anything else leaves the type
                                        ' without an override, so its table method applies.
                                        If System.Enum.IsDefined(GetType(TestMethods), intMethod) Then
                                            If intMethod <> TestMethods.None Then
                                                If params.Test_AvailMethods.Contains(CType(intMethod, TestMethods)) Then
                                                    objTmp = New ImportMethodData()
                                                    objTmp.DevType = TypeID
                                                    objTmp.TestMethod = CType(intMethod, TestMethods)
                                                    objTmp.VersMajor = intVersMaj
                                                    objTmp.VersMinor = intVersMin
                                                    MethodData.Add(TypeID, objTmp)
                                                End If
                                            End If
                                        End If
                                    End If

                                End If

                            End If
                        End If
                    Catch ex As Exception
                        ' A per-line failure, such as a CInt overflow on a very long digit string,
                        ' marks the result False, but later lines are still read.
                        ReadImportMethods = False
                        Trace.WriteLine(ex.ToString)
                    End Try
                Loop
            End If

        Catch ex As Exception
            ReadImportMethods = False
            Trace.WriteLine(ex.ToString)
        Finally
            If Not objFile Is Nothing Then
                objFile.Close()
                objFile = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Loads the monitor's identifier from an encrypted file. A missing file counts as success with
    ''' an empty ID; only a decryption failure or an exception returns False. Decrypted text is
    ''' trimmed, and whitespace-only content also yields an empty ID.
    ''' </summary>
    Public Function ReadMonitorID(ByVal FileName As String, ByVal CryptoPhrase As String, ByRef MonitorID As String) As Boolean
        Dim strTmp As String

        Try
            ReadMonitorID = False
            MonitorID = ""
            strTmp = ""
            ' WriteMonitorID deletes this file when given a blank ID, so a missing file is the
            ' normal way of storing "no ID".
            If Not IO.File.Exists(FileName) Then
                ReadMonitorID = True
            Else
                Dim objCrypto As New CryptoFile(CryptoPhrase)
                If objCrypto.DecryptFromFile(FileName, strTmp) Then
                    If Not String.IsNullOrWhiteSpace(strTmp) Then
                        MonitorID = Trim(strTmp)
                    End If
                    ReadMonitorID = True
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Loads a password from an encrypted file, treating a missing file as success just as
    ''' ReadMonitorID does. The decrypted text is kept exactly as returned, including any
    ''' surrounding whitespace. This matches WritePasswordFile, which stores any non-empty password
    ''' unchanged.
    ''' </summary>
    Public Function ReadPasswordFile(ByVal FileName As String, ByVal CryptoPhrase As String, ByRef Password As String) As Boolean
        Dim strTmp As String

        Try
            ReadPasswordFile = False
            Password = ""
            strTmp = ""
            If Not IO.File.Exists(FileName) Then
                ReadPasswordFile = True
            Else
                Dim objCrypto As New CryptoFile(CryptoPhrase)
                If objCrypto.DecryptFromFile(FileName, strTmp) Then
                    If Not strTmp Is Nothing Then
                        Password = strTmp
                    End If
                    ReadPasswordFile = True
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            ' The result becomes True only as the final step of each success path, so an exception
            ' returns False here.
            Return ReadPasswordFile
        End Try
    End Function
    ''' <summary>
    ''' Checks whether a settings tag is the given prefix followed by one or more digits and nothing
    ''' else. Example with BaseName "syslogaddr": "syslogaddr0" and "syslogaddr12" match, while
    ''' "syslogaddr", "syslogaddr1x" and "xsyslogaddr1" do not. A null or empty prefix returns
    ''' False.
    ''' </summary>
    Private Function CheckForBaseNameTag(ByVal TagStr As String, ByVal BaseName As String) As Boolean
        Dim objRegex As Regex
        Dim blnValid As Boolean

        Try
            blnValid = False
            If Not BaseName Is Nothing Then
                If BaseName.Length > 0 Then
                    ' \A and \z anchor the pattern to the whole string, so it cannot match inside
                    ' a longer tag. BaseName is inserted into the pattern as is; the callers here
                    ' pass plain lower-case letters.
                    objRegex = New Regex("\A" & BaseName & "[0-9]+\z")
                    blnValid = objRegex.Match(TagStr).Success
                End If
            End If
            Return blnValid
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return blnValid
        End Try
    End Function
    ''' <summary>
    ''' Decrypts the settings file and applies each "tag=value" line to a fresh ServerSettings. A
    ''' missing file returns True with the constructor defaults, while a decryption failure or an
    ''' outer exception returns False. A bad numeric value or a failing line sets the result False,
    ''' but parsing continues. The caller therefore gets every setting that could be read, plus the
    ''' failure flag. Unknown tags are ignored and do not affect the result.
    ''' </summary>
    Public Function ReadSettingsFile(ByVal FileName As String, ByVal params As ServerParams, ByVal CryptoPhrase As String, ByRef SysVals As ServerSettings) As Boolean
        Dim i As Integer
        Dim intIdx As Integer
        Dim intTmp As Integer
        Dim strTmp As String
        Dim ArrData() As String
        Dim strLine As String
        Dim strTag As String
        Dim strBaseName As String
        Dim strNumPart As String
        Dim strValue As String
        Dim lngPos As Integer
        Dim blnMailPort As Boolean
        Dim blnSSLSynch As Boolean
        Dim blnOK As Boolean
        Dim objRelay As RelayItem

        Try
            ReadSettingsFile = True
            ' Always a new object, so values absent from the file keep ServerSettings' defaults
            ' rather than any earlier state.
            SysVals = New ServerSettings()
            If IO.File.Exists(FileName) Then
                strTmp = ""
                Dim objCrypto As New CryptoFile(CryptoPhrase)
                ' Returns False with the default settings already assigned to SysVals.
                If Not objCrypto.DecryptFromFile(FileName, strTmp) Then
                    'Failed to decrypt data
                    Return False
                End If

                If strTmp.Length > 0 Then
                    ArrData = Nothing
                    ' Entries must be separated by CRLF, the separator WriteSettingsFile writes.
                    ' Lines ending in a bare LF would run together into one entry.
                    ArrData = Split(strTmp, vbCrLf)
                    If ArrData.Length > 0 Then
                        'Load the syslog address list if present and valid
                        Dim arrAddr As List(Of SyslogAddress)
                        arrAddr = New List(Of SyslogAddress)
                        ' Pre-sized with one default entry per allowed syslog slot, so numbered
                        ' syslogflagN and syslogaddrN tags can assign by index in any order. The
                        ' whole list goes to SetAddressList after all lines are read.
                        For intIdx = 1 To params.Syslog_MaxAddresses
                            arrAddr.Add(New SyslogAddress())
                        Next

                        For i = 0 To ArrData.Length - 1
                            Try
                                'Inner try block to force continue even if one setting is invalid
                                strBaseName = ""
                                strTag = ""
                                strValue = ""
                                ' Reset for each line. blnOK records whether the line already
                                ' matched a numbered syslog tag, so the second pattern is not
                                ' tried.
                                blnOK = False
                                strLine = ArrData(i)
                                If Not String.IsNullOrWhiteSpace(strLine) Then
                                    lngPos = InStr(strLine, "=")
                                    ' The tag is everything before the first "=", lower-cased but
                                    ' not trimmed. A line starting with "=" or lacking one is
                                    ' skipped, and when "=" is the last character the value stays
                                    ' empty. Example: "MailPort = 25" gives the tag "mailport "
                                    ' with a trailing space, which matches no case.
                                    If lngPos > 1 Then
                                        'Get the label
                                        strTag = LCase(Mid(strLine, 1, lngPos - 1))

                                        'Get the value (if anything)
                                        If lngPos < strLine.Length Then
                                            strValue = Trim(Mid(strLine, lngPos + 1))
                                        End If

                                        'Save it to the class
                                        Select Case strTag
                                            ' One timeout value feeds both the controller and the
                                            ' fire panel settings.
                                            Case "devicetimeout"
                                                If Not IsDigitString(strValue) Then
                                                    ' A non-numeric value leaves the field at its
                                                    ' default and marks the read as failed. The same
                                                    ' pattern applies to every numeric tag below.
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Ctrl.DeviceTimeout = CInt(strValue)
                                                    SysVals.FirePanel.DeviceTimeout = CInt(strValue)
                                                End If
                                            Case "testdelay"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Ctrl.TestDelay = CInt(strValue)
                                                End If
                                            Case "delaythreshold"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Ctrl.DelayThreshold = CInt(strValue)
                                                End If
                                            Case "failsbeforenotify"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Ctrl.FailsBeforeNotify = CInt(strValue)
                                                End If
                                            Case "udpport"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Ctrl.UDPPort = CInt(strValue)
                                                End If
                                            Case "net_interfaceid"
                                                SysVals.Network.InterfaceID = strValue
                                            Case "hb_enabled"
                                                SysVals.Heartbeat.EnableHB = StringToBoolValue(strValue)
                                            Case "hb_pingfallback"
                                                SysVals.Heartbeat.PingFallback = StringToBoolValue(strValue)
                                            Case "hb_ctrlport"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Heartbeat.ControlPort = CInt(strValue)
                                                End If
                                            Case "hb_sendinterval"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Heartbeat.SendInterval = CInt(strValue)
                                                End If
                                            Case "hb_failthreshold"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Heartbeat.FailThreshold = CInt(strValue)
                                                End If
                                            Case "protectlocal"
                                                SysVals.Secure.ProtectLocal = StringToBoolValue(strValue)
                                            Case "allowremote"
                                                SysVals.Secure.AllowRemote = StringToBoolValue(strValue)
                                            Case "remoteportoverride"
                                                ' An invalid port override is skipped without
                                                ' marking the read as failed, so the default
                                                ' remains.
                                                Dim validator As New PortRange(True)
                                                If validator.ValidPortString(strValue) Then
                                                    SysVals.Secure.RemotePortOverride = CInt(strValue)
                                                End If
                                            Case "mailenabled"
                                                SysVals.Mail.Enabled = StringToBoolValue(strValue)
                                            Case "maildomain"
                                                SysVals.Mail.Domain = strValue
                                            Case "mailfromaddress"
                                                SysVals.Mail.FromAddress = strValue
                                            Case "mailtoaddresslist"
                                                SysVals.Mail.ToAddressList = strValue
                                            Case "mailhost"
                                                SysVals.Mail.Host = strValue
                                            Case "mailport"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Mail.Port = CInt(strValue)
                                                End If
                                            Case "mailservertimeout"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Mail.ServerTimeout = CInt(strValue)
                                                End If
                                            Case "mailusessl"
                                                ' mailsecuretype takes precedence over mailusessl in
                                                ' either order. Once mailsecuretype has been read,
                                                ' later mailusessl lines are ignored, and a
                                                ' mailusessl read earlier is overwritten. On its
                                                ' own, mailusessl maps True to implicit-only
                                                ' security and False to none, so files without
                                                ' mailsecuretype still set a secure type.
                                                If Not blnSSLSynch Then
                                                    SysVals.Mail.UseSSL = StringToBoolValue(strValue)
                                                    If SysVals.Mail.UseSSL Then
                                                        SysVals.Mail.SecureType = SecureMailTypes.ImplicitOnly
                                                    Else
                                                        SysVals.Mail.SecureType = SecureMailTypes.None
                                                    End If
                                                End If
                                            Case "mailsecuretype"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    ' SynchUseSslFlag brings UseSSL into line with the
                                                    ' chosen type, and blnSSLSynch records that an
                                                    ' explicit type has been seen.
                                                    SysVals.Mail.SecureType = CType(CInt(strValue), SecureMailTypes)
                                                    SysVals.Mail.SynchUseSslFlag()
                                                    blnSSLSynch = True
                                                End If
                                            Case "mailignorecerts"
                                                SysVals.Mail.IgnoreCerts = StringToBoolValue(strValue)
                                            Case "mailauthrequired"
                                                SysVals.Mail.AuthRequired = StringToBoolValue(strValue)
                                            Case "mailusername"
                                                SysVals.Mail.UserName = strValue
                                            Case "mailpasswd"
                                                SysVals.Mail.Passwd = strValue
                                            Case "mailbuffermultiple"
                                                SysVals.Mail.BufferMultiple = StringToBoolValue(strValue)
                                            Case "mailbuffertimeout"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Mail.BufferTimeout = CInt(strValue)
                                                End If
                                            Case "mailmode"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Mail.MailMode = CType(CInt(strValue), MailModes)
                                                End If
                                            Case "mailsendnormal"
                                                SysVals.Mail.SendNormal = StringToBoolValue(strValue)
                                            Case "mailinitmsg"
                                                SysVals.Mail.InitMsg = StringToBoolValue(strValue)
                                            Case "mailtimes"
                                                ' SetTimesFromString parses the value, and a
                                                ' rejection marks the read as failed.
                                                ' WriteSettingsFile writes this value as a
                                                ' comma-joined list from GetMailTimes.
                                                If Not SysVals.Mail.SetTimesFromString(strValue) Then
                                                    ReadSettingsFile = False
                                                End If
                                            Case "sysloglevel"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Syslog.LogLevel = CType(CInt(strValue), LogLevels)
                                                End If
                                            Case "syslog_init_msg"
                                                SysVals.Syslog.InitMsg = StringToBoolValue(strValue)
                                            Case "syslog_status_time"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.Syslog.StatusTime = CInt(strValue)
                                                End If
                                            Case "relaymanualreset"
                                                SysVals.Relay.ManualReset = StringToBoolValue(strValue)
                                            Case "valert_enabled"
                                                SysVals.VAlert.Enabled = StringToBoolValue(strValue)
                                            Case "valert_init_msg"
                                                SysVals.VAlert.InitMsg = StringToBoolValue(strValue)
                                            Case "valert_server"
                                                SysVals.VAlert.ServerName = strValue
                                            Case "valert_token"
                                                SysVals.VAlert.Token = strValue
                                            Case "valert_send_timeout"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.VAlert.SendTimeout = CInt(strValue)
                                                End If
                                            Case "valert_buffer_timeout"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.VAlert.BufferTimeout = CInt(strValue)
                                                End If
                                            Case "valert_buffer_limit"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.VAlert.BufferLimit = CInt(strValue)
                                                End If
                                            Case "valert_channel"
                                                If Not String.IsNullOrWhiteSpace(strValue) Then
                                                    ' The tag may repeat; each distinct non-blank value
                                                    ' is added once, in file order.
                                                    If Not SysVals.VAlert.Channels.Contains(strValue) Then
                                                        SysVals.VAlert.Channels.Add(strValue)
                                                    End If
                                                End If
                                            Case "mqtt_enabled"
                                                SysVals.MQTT.Enabled = StringToBoolValue(strValue)
                                            Case "mqtt_init_msg"
                                                SysVals.MQTT.InitMsg = StringToBoolValue(strValue)
                                            Case "mqtt_use_secure"
                                                SysVals.MQTT.UseSecure = StringToBoolValue(strValue)
                                                ' Sets the default secure or normal port for the
                                                ' chosen mode, unless an mqtt_port line has already
                                                ' set the port. An mqtt_port line appearing later
                                                ' overwrites this anyway, so an explicit port wins
                                                ' in either order.
                                                If Not blnMailPort Then
                                                    If SysVals.MQTT.UseSecure Then
                                                        SysVals.MQTT.ServerPort = params.MQTT_DefSecurePort
                                                    Else
                                                        SysVals.MQTT.ServerPort = params.MQTT_DefNormalPort
                                                    End If
                                                End If
                                            Case "mqtt_server"
                                                SysVals.MQTT.ServerName = strValue
                                            Case "mqtt_port"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.MQTT.ServerPort = CInt(strValue)
                                                    ' Records that the port came from the file, so a
                                                    ' later mqtt_use_secure does not replace it with a
                                                    ' default.
                                                    blnMailPort = True
                                                End If
                                            Case "mqtt_topic"
                                                SysVals.MQTT.Topic = strValue
                                            Case "mqtt_auth_required"
                                                SysVals.MQTT.AuthRequired = StringToBoolValue(strValue)
                                            Case "mqtt_username"
                                                SysVals.MQTT.UserName = strValue
                                            Case "mqtt_passwd"
                                                SysVals.MQTT.Passwd = strValue
                                            Case "mqtt_msg_format"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.MQTT.MsgFormat = CType(CInt(strValue), MQTTFormats)
                                                End If
                                            Case "mqtt_area_id"
                                                SysVals.MQTT.AreaID = strValue
                                            Case "firepanel_sendinterval"
                                                If Not IsDigitString(strValue) Then
                                                    ReadSettingsFile = False
                                                Else
                                                    SysVals.FirePanel.SendInterval = CInt(strValue)
                                                End If
                                            Case Else
                                                'Non-static items to look for - While keeping in mind that multiple 
                                                '  matches may be possible depending on how aggressive our expressions are
                                                '  with matches.

                                                'Syslog Address values to check using the address list helper class
                                                If strTag.StartsWith("syslog") Then
                                                    ' Handles the numbered syslog tags. sysloglevel,
                                                    ' syslog_init_msg and syslog_status_time have their
                                                    ' own cases and never reach here. The flag form is
                                                    ' tried first, and the address form only if the flag
                                                    ' form did not match.
                                                    If Not blnOK Then
                                                        strBaseName = "syslogflag"
                                                        blnOK = CheckForBaseNameTag(strTag, strBaseName)
                                                        If blnOK Then
                                                            strNumPart = Mid(strTag, strBaseName.Length + 1)
                                                            If IsDigitString(strNumPart) Then
                                                                intTmp = CInt(strNumPart)
                                                                ' Numbers are zero-based slot indexes, and a number
                                                                ' at or beyond Syslog_MaxAddresses is ignored
                                                                ' without failing the read. Example: with four
                                                                ' slots, syslogaddr3 sets the last slot and
                                                                ' syslogaddr4 is dropped.
                                                                If intTmp >= 0 And intTmp < arrAddr.Count Then
                                                                    arrAddr(intTmp).Enabled = StringToBoolValue(strValue)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                    If Not blnOK Then
                                                        strBaseName = "syslogaddr"
                                                        blnOK = CheckForBaseNameTag(strTag, strBaseName)
                                                        If blnOK Then
                                                            strNumPart = Mid(strTag, strBaseName.Length + 1)
                                                            If IsDigitString(strNumPart) Then
                                                                intTmp = CInt(strNumPart)
                                                                If intTmp >= 0 And intTmp < arrAddr.Count Then
                                                                    arrAddr(intTmp).Address = strValue
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                ElseIf strTag.StartsWith("relayitem") Then
                                                    ' The number after "relayitem" is not used as a
                                                    ' position; relays are appended in file order, which
                                                    ' is the order WriteSettingsFile numbers them in.
                                                    ' The value must be "ip,port,relay number" with a
                                                    ' non-blank IP, and extra parts are ignored.
                                                    If CheckForBaseNameTag(strTag, "relayitem") Then
                                                        'Attempt to add the relay
                                                        Dim strParts() As String
                                                        strParts = Nothing
                                                        strParts = Split(strValue, ",")
                                                        If strParts.Length >= 3 AndAlso Not String.IsNullOrWhiteSpace(strParts(0)) Then
                                                            objRelay = New RelayItem()
                                                            objRelay.IPAddr = Trim(strParts(0))
                                                            ' The port and relay number parts are not trimmed
                                                            ' before the digit check, unlike the IP part.
                                                            If IsDigitString(strParts(1)) Then
                                                                objRelay.Port = CInt(strParts(1))
                                                            Else
                                                                ReadSettingsFile = False
                                                            End If
                                                            If IsDigitString(strParts(2)) Then
                                                                objRelay.RelayNum = CInt(strParts(2))
                                                            Else
                                                                ReadSettingsFile = False
                                                            End If
                                                            ' The relay is added only when both numbers are
                                                            ' valid. A bad part marks the read as failed and
                                                            ' drops that relay.
                                                            If IsDigitString(strParts(1)) AndAlso IsDigitString(strParts(2)) Then
                                                                SysVals.Relay.Items.Add(objRelay)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failure on one line is logged and counted against the result,
                                ' then the next line is processed.
                                ReadSettingsFile = False
                                Trace.WriteLine(ex.ToString)
                            End Try
                        Next

                        'Now attempt to add the address list if possible
                        If Not SysVals.Syslog.SetAddressList(arrAddr) Then
                            ' SetAddressList decides whether the collected syslog slots are
                            ' acceptable. A rejection fails the read, but the other settings
                            ' already parsed are kept.
                            ReadSettingsFile = False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Returns False; SysVals still holds whatever was parsed before the exception.
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the sectioned status file that WriteStatusFile produces. It expects a [VERSION_INFO]
    ''' section carrying the expected file tag and a supported version, followed by any number of
    ''' [TESTITEM] sections, each becoming one TestServer. The result is OK with the items, or
    ''' FileNotFound, FileContentError, FileVersionNewer or FileIOError, and every result but OK
    ''' leaves ItemList empty. FileVersion is set whenever a positive numeric version is read,
    ''' including the newer-than-supported case.
    ''' </summary>
    Public Function ReadStatusFile(ByVal FileName As String, ByVal params As ServerParams, ByRef FileVersion As Integer, ByRef ItemList As List(Of TestServer)) As ReadResults
        Dim objFile As IO.StreamReader = Nothing
        Dim strRec As String
        Dim strTag As String
        Dim strValue As String
        Dim lngPos As Integer
        Dim blnInVersionInfo As Boolean
        Dim blnInTestItem As Boolean
        Dim objStat As TestServer = Nothing
        Dim blnFound As Boolean
        Dim blnOK As Boolean
        Dim lngCnt As Integer
        Dim lngVer As Integer

        Try
            FileVersion = 0
            ReadStatusFile = ReadResults.Success
            ItemList = New List(Of TestServer)
            If Not IO.File.Exists(FileName) Then
                ReadStatusFile = ReadResults.FileNotFound
            Else
                lngCnt = 0
                blnInVersionInfo = False
                blnInTestItem = False
                objFile = IO.File.OpenText(FileName)
                ' Reading stops at the first fatal content error. Item-level problems only drop
                ' the affected item.
                Do While objFile.Peek <> -1 And ReadStatusFile = ReadResults.Success
                    strTag = ""
                    strValue = ""
                    strRec = objFile.ReadLine
                    lngCnt += 1
                    ' The very first line must be the version header, compared case-insensitively
                    ' as the whole line. A leading blank line or trailing spaces therefore reject
                    ' the file.
                    If lngCnt = 1 AndAlso UCase(strRec) <> "[VERSION_INFO]" Then
                        'Not the proper file
                        ReadStatusFile = ReadResults.FileContentError
                        Exit Do
                    End If
                    If strRec.Length > 0 Then
                        ' Any line starting with "[" ends the previous section. Only the two exact
                        ' headers are recognised; any other bracketed line starts a section whose
                        ' lines are skipped until the next header.
                        If strRec.StartsWith("[") Then
                            'New section - Handle start of section
                            objStat = Nothing
                            blnInVersionInfo = False
                            blnInTestItem = False

                            If UCase(strRec) = "[VERSION_INFO]" Then
                                blnInVersionInfo = True

                            ElseIf UCase(strRec) = "[TESTITEM]" Then
                                blnInTestItem = True
                                ' blnFound and blnOK come only from the version section. A test
                                ' item appearing before both the file tag and a supported version
                                ' makes the whole file invalid.
                                If Not blnFound Or Not blnOK Then
                                    'We already left the version info section so something is missing
                                    ReadStatusFile = ReadResults.FileContentError
                                Else
                                    objStat = New TestServer()
                                End If
                            End If
                        ElseIf blnInVersionInfo Or blnInTestItem Then
                            lngPos = InStr(strRec, "=")
                            If lngPos > 1 Then
                                'Get the label
                                strTag = LCase(Mid(strRec, 1, lngPos - 1))

                                'Get the value (if anything)
                                If lngPos < strRec.Length Then
                                    strValue = Trim(Mid(strRec, lngPos + 1))
                                End If

                                'Save it to the class
                                If blnInVersionInfo Then
                                    Select Case strTag
                                        Case "filetag"
                                            'Verify the file is the correct type
                                            If String.IsNullOrWhiteSpace(strValue) Then
                                                ReadStatusFile = ReadResults.FileContentError
                                            Else
                                                ' The Binary comparison makes the tag match
                                                ' case-sensitive. WriteStatusFile writes a literal
                                                ' tag, so params.File_DataTag must hold exactly that
                                                ' text for saved files to load.
                                                If StrComp(strValue, params.File_DataTag, CompareMethod.Binary) <> 0 Then
                                                    ReadStatusFile = ReadResults.FileContentError
                                                Else
                                                    blnFound = True
                                                End If
                                            End If

                                        Case "version"
                                            'Ensure the file version is something we know about
                                            If Not IsDigitString(strValue) Then
                                                'Invalid content in file
                                                ReadStatusFile = ReadResults.FileContentError
                                            Else
                                                lngVer = CInt(strValue)
                                                If lngVer <= 0 Then
                                                    ReadStatusFile = ReadResults.FileContentError
                                                Else
                                                    ' A version from a newer program is refused rather
                                                    ' than partially read; versions from 1 up to
                                                    ' params.File_DataVersion are accepted.
                                                    ' WriteStatusFile writes version 5, so
                                                    ' File_DataVersion must be at least 5 to read its
                                                    ' own output.
                                                    If lngVer > params.File_DataVersion Then
                                                        'File is from a newer version
                                                        ReadStatusFile = ReadResults.FileVersionNewer
                                                        FileVersion = lngVer
                                                    Else
                                                        blnOK = True
                                                        FileVersion = lngVer
                                                    End If
                                                End If
                                            End If

                                    End Select
                                ElseIf blnInTestItem AndAlso Not objStat Is Nothing Then
                                    ' Fields are applied only while an item object exists. Once an
                                    ' item has been discarded, its remaining lines are ignored
                                    ' until the next header.
                                    Select Case strTag
                                        Case "itemid" : objStat.ItemID = strValue
                                        Case "title"
                                            ' As in ReadImportFile, a limit of zero or less
                                            ' disables truncation. Descriptions have their own
                                            ' separate limit below.
                                            If strValue.Length > params.Test_MaxTitleLength And params.Test_MaxTitleLength > 0 Then
                                                'Fix it to the proper length if it is too long
                                                strValue = Mid(strValue, 1, params.Test_MaxTitleLength)
                                            End If
                                            objStat.Title = strValue
                                        Case "description"
                                            If strValue.Length > params.Test_MaxDescLength And params.Test_MaxDescLength > 0 Then
                                                'Fix it to the proper length if it is too long
                                                strValue = Mid(strValue, 1, params.Test_MaxDescLength)
                                            End If
                                            objStat.Description = strValue

                                        Case "macaddress"
                                            'Check if the MacAddress is in the proper format
                                            If strValue.Length > 0 Then
                                                If ValidMacAddress(strValue) Then
                                                    objStat.MacAddress = strValue
                                                End If
                                            End If 'Failure allowed
                                        Case "primaryip" : objStat.PrimaryIP = strValue
                                        Case "secondaryip" : objStat.SecondaryIP = strValue
                                        Case "virtualip" : objStat.VirtualIP = strValue
                                        ' An unknown or non-numeric item type discards the whole
                                        ' item. Clearing objStat and blnInTestItem stops both
                                        ' field assignment and the end-of-item check for this
                                        ' section.
                                        Case "itemtype"
                                            'Ensure the item type is something we know about
                                            If Not IsDigitString(strValue) Then
                                                'Invalid content in file
                                                blnInTestItem = False
                                                objStat = Nothing
                                            Else
                                                lngVer = CInt(strValue)
                                                If params.Test_AvailTypes.Contains(CType(lngVer, TestTypes)) Then
                                                    objStat.ItemType = CType(lngVer, TestTypes)
                                                Else
                                                    'Invalid content in file
                                                    blnInTestItem = False
                                                    objStat = Nothing
                                                End If
                                            End If

                                        Case "devtype"
                                            If strValue.Length = 0 Then
                                                ' -1 means "no device type". WriteStatusFile writes
                                                ' negative types as an empty value, so an empty
                                                ' value read back here becomes -1 again.
                                                objStat.DevType = -1
                                            ElseIf Not IsDigitString(strValue) Then
                                                'Invalid content in file
                                                objStat.DevType = -1
                                            Else
                                                objStat.DevType = CInt(strValue)
                                            End If

                                        Case "testmethod"
                                            ' Unavailable or non-numeric method codes leave the
                                            ' field untouched. The end-of-item step below then
                                            ' repairs a method still at None.
                                            If IsDigitString(strValue) Then
                                                'Only set it to something we know about
                                                If params.Test_AvailMethods.Contains(CType(CInt(strValue), TestMethods)) Then
                                                    objStat.TestMethod = CType(CInt(strValue), TestMethods)
                                                End If
                                            End If

                                        Case "port"
                                            If strValue.Length > 0 Then
                                                If IsDigitString(strValue) Then
                                                    objStat.Port = CInt(strValue)
                                                End If
                                            End If

                                        Case "disabled"
                                            objStat.Disabled = StringToBoolValue(strValue)

                                    End Select
                                End If
                            End If
                        End If
                    End If

                    If ReadStatusFile = ReadResults.Success Then
                        ' Peek looks at the next character without consuming it. An item is
                        ' therefore finalised just after its last line, when the following line
                        ' starts with "[" or the file ends. Blank lines between sections are
                        ' harmless because this check repeats after every line read.
                        If (objFile.Peek = -1 Or objFile.Peek = Asc("["c)) AndAlso (blnInTestItem And Not objStat Is Nothing) Then
                            'Parse loaded test item - where we check the last item parsed when we hit the 
                            ' end of the file or the start of the next section.
                            If objStat.TestMethod = TestMethods.None Then
                                'Bad method code is disabled by default
                                objStat.TestMethod = params.Test_DefMethod
                                ' A None method is replaced by the configured default and the item
                                ' is marked disabled. An item with a bad method code is therefore
                                ' kept rather than dropped.
                                objStat.Disabled = True
                            End If
                            ' CleanFields and IsValidItem must both approve the item before it is
                            ' added. A rejected item stays in objStat until the next header resets
                            ' it, so it is discarded.
                            If objStat.CleanFields Then
                                If objStat.IsValidItem(False) Then
                                    ItemList.Add(objStat)
                                    objStat = Nothing
                                End If
                            End If
                        End If
                        ' At end of file the result is OK only when both the file tag and a
                        ' supported version were seen; missing either one is a content error. A
                        ' valid header with no test items is accepted and returns an empty list.
                        If objFile.Peek = -1 Then
                            If blnOK And blnFound Then
                                'File is OK
                                ReadStatusFile = ReadResults.OK
                            Else
                                'Missing required tag(s) from header
                                ReadStatusFile = ReadResults.FileContentError
                            End If
                        End If
                    End If
                Loop
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            ' Exceptions while opening or reading return FileIOError, and the Finally block still
            ' closes the file.
            Return ReadResults.FileIOError
        Finally
            If Not objFile Is Nothing Then
                objFile.Close()
                objFile = Nothing
            End If
            If ReadStatusFile <> ReadResults.OK Then
                ' This also covers FileVersionNewer and content errors found partway through, so
                ' items read before the error are not returned.
                ItemList.Clear()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads alert service settings from a plain-text "tag=value" file, using the same valert_ tag
    ''' names ReadSettingsFile accepts. A fresh VAlertSettings is always returned, and a missing
    ''' file is not an error, leaving the defaults. Non-numeric values for numeric tags and lines
    ''' that throw make the result False, while the remaining lines are still read.
    ''' </summary>
    Public Function ReadVAlertConfig(ByVal FileName As String, ByRef obj As VAlertSettings) As Boolean
        Dim objFile As IO.StreamReader = Nothing
        Dim strRec As String
        Dim strTag As String
        Dim strValue As String
        Dim lngPos As Integer

        Try
            ReadVAlertConfig = True
            ' Always replaced, so a missing file returns True with a default object rather than
            ' the caller's previous settings.
            obj = New VAlertSettings()
            If IO.File.Exists(FileName) Then
                objFile = IO.File.OpenText(FileName)
                Do While objFile.Peek <> -1
                    Try
                        strTag = ""
                        strValue = ""
                        strRec = objFile.ReadLine
                        If Not String.IsNullOrWhiteSpace(strRec) Then
                            ' Uses the same parsing rule as ReadSettingsFile. The tag is the text
                            ' before the first "=", lower-cased and untrimmed, and the value is
                            ' the trimmed text after it; lines without a tag are skipped.
                            lngPos = InStr(strRec, "=")
                            If lngPos > 1 Then
                                'Get the label
                                strTag = LCase(Mid(strRec, 1, lngPos - 1))

                                'Get the value (if anything)
                                If lngPos < strRec.Length Then
                                    strValue = Trim(Mid(strRec, lngPos + 1))
                                End If

                                'Save it to the class
                                Select Case strTag
                                    Case "valert_enabled"
                                        obj.Enabled = StringToBoolValue(strValue)
                                    Case "valert_init_msg"
                                        obj.InitMsg = StringToBoolValue(strValue)
                                    Case "valert_server"
                                        obj.ServerName = strValue
                                    Case "valert_token"
                                        obj.Token = strValue
                                    Case "valert_send_timeout"
                                        ' A non-numeric value fails the read and leaves the
                                        ' default, and the other tags continue to load.
                                        If Not IsDigitString(strValue) Then
                                            ReadVAlertConfig = False
                                        Else
                                            obj.SendTimeout = CInt(strValue)
                                        End If
                                    Case "valert_buffer_timeout"
                                        If Not IsDigitString(strValue) Then
                                            ReadVAlertConfig = False
                                        Else
                                            obj.BufferTimeout = CInt(strValue)
                                        End If
                                    Case "valert_buffer_limit"
                                        If Not IsDigitString(strValue) Then
                                            ReadVAlertConfig = False
                                        Else
                                            obj.BufferLimit = CInt(strValue)
                                        End If
                                    ' A repeatable tag: each distinct non-blank channel is added
                                    ' once, in file order.
                                    Case "valert_channel"
                                        If Not String.IsNullOrWhiteSpace(strValue) Then
                                            If Not obj.Channels.Contains(strValue) Then
                                                obj.Channels.Add(strValue)
                                            End If
                                        End If
                                End Select
                            End If
                        End If
                    Catch ex As Exception
                        ReadVAlertConfig = False
                        Trace.WriteLine(ex.ToString)
                    End Try
                Loop
            End If

        Catch ex As Exception
            ReadVAlertConfig = False
            Trace.WriteLine(ex.ToString)
        Finally
            If Not objFile Is Nothing Then
                objFile.Close()
                objFile = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overlays values from a plain-text "tag=value" file onto an existing VAlertAPI object,
    ''' creating one only when the caller passes Nothing. Only sendurl is read. A blank value or a
    ''' missing file leaves the object's current URL as it was, and a missing file still returns
    ''' True.
    ''' </summary>
    Public Function MergeVAlertAPI(ByVal FileName As String, ByRef obj As VAlertAPI) As Boolean
        Dim objFile As IO.StreamReader = Nothing
        Dim strRec As String
        Dim strTag As String
        Dim strValue As String
        Dim lngPos As Integer

        Try
            MergeVAlertAPI = True
            ' Only a null reference is replaced. An existing object keeps all of its values except
            ' those the file overrides.
            If obj Is Nothing Then
                obj = New VAlertAPI()
            End If
            If IO.File.Exists(FileName) Then
                objFile = IO.File.OpenText(FileName)
                Do While objFile.Peek <> -1
                    Try
                        strTag = ""
                        strValue = ""
                        strRec = objFile.ReadLine
                        If Not String.IsNullOrWhiteSpace(strRec) Then
                            lngPos = InStr(strRec, "=")
                            If lngPos > 1 Then
                                'Get the label
                                strTag = LCase(Mid(strRec, 1, lngPos - 1))

                                'Get the value (if anything)
                                If lngPos < strRec.Length Then
                                    strValue = Trim(Mid(strRec, lngPos + 1))
                                End If

                                'Save it to the class
                                Select Case strTag
                                    Case "sendurl"
                                        ' Blank values are ignored, so a file entry cannot erase a
                                        ' URL already set on the object.
                                        If Not String.IsNullOrWhiteSpace(strValue) Then
                                            obj.SendURL = strValue
                                        End If
                                End Select
                            End If
                        End If
                    Catch ex As Exception
                        MergeVAlertAPI = False
                        Trace.WriteLine(ex.ToString)
                    End Try
                Loop
            End If
        Catch ex As Exception
            MergeVAlertAPI = False
            Trace.WriteLine(ex.ToString)
        Finally
            If Not objFile Is Nothing Then
                objFile.Close()
                objFile = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Saves the monitor ID encrypted, or deletes the file when the ID is blank so that
    ''' ReadMonitorID later reports an empty ID. It returns True only when the removal or the copy
    ''' into place succeeded.
    ''' </summary>
    Public Function WriteMonitorID(ByVal FileName As String, ByVal CryptoPhrase As String, ByVal MonitorID As String) As Boolean
        Dim strTmp As String

        strTmp = ""
        Try
            WriteMonitorID = False
            ' Blank and whitespace-only IDs remove the file instead of storing an empty encrypted
            ' value.
            If String.IsNullOrWhiteSpace(MonitorID) Then
                'Delete the file if it is there - Otherwise retrieve will get it
                If FileControl.RemoveFile(FileName) Then
                    WriteMonitorID = True
                End If
            Else
                Dim objCrypto As New CryptoFile(CryptoPhrase)
                ' The encrypted content goes to a temporary file first and is copied over the
                ' target only if encryption succeeded, so a failed encryption leaves the existing
                ' file untouched. Finally removes the temporary file whatever the outcome.
                strTmp = IO.Path.GetTempFileName
                If objCrypto.EncryptToFile(strTmp, MonitorID) Then
                    If FileControl.CopyFile(strTmp, FileName) Then
                        WriteMonitorID = True
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            FileControl.RemoveFile(strTmp)
        End Try
    End Function
    ''' <summary>
    ''' Saves a password encrypted, writing a temporary file and copying it over the target as
    ''' WriteMonitorID does. Only Nothing or an empty string deletes the file. Unlike the monitor
    ''' ID, a whitespace-only password is stored as given.
    ''' </summary>
    Public Function WritePasswordFile(ByVal FileName As String, ByVal CryptoPhrase As String, ByVal Password As String) As Boolean
        Dim strTmp As String = ""
        Dim blnNeedsPWFile As Boolean

        Try
            WritePasswordFile = False
            blnNeedsPWFile = False
            If Not Password Is Nothing Then
                If Password.Length > 0 Then
                    blnNeedsPWFile = True
                End If
            End If

            If Not blnNeedsPWFile Then
                'Delete the file if it is there - Otherwise retrieve will get it
                If FileControl.RemoveFile(FileName) Then
                    WritePasswordFile = True
                End If
            Else
                Dim objCrypto As New CryptoFile(CryptoPhrase)
                strTmp = IO.Path.GetTempFileName
                If objCrypto.EncryptToFile(strTmp, Password) Then
                    If FileControl.CopyFile(strTmp, FileName) Then
                        WritePasswordFile = True
                    End If
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            ' The result becomes True only after the final copy succeeds, so an exception reports
            ' failure.
            Return WritePasswordFile
        Finally
            FileControl.RemoveFile(strTmp)
        End Try
    End Function
    ''' <summary>
    ''' Serialises ServerSettings into CRLF-separated "tag=value" lines in the format
    ''' ReadSettingsFile parses. It then encrypts the text to a temporary file and copies that over
    ''' FileName. Booleans are written as "1" or "0" and enums as their integer codes. It returns
    ''' False when SysVals is Nothing, when encryption or copying fails, or on an exception; Finally
    ''' removes the temporary file.
    ''' </summary>
    Public Function WriteSettingsFile(ByVal FileName As String, ByVal params As ServerParams, ByVal CryptoPhrase As String, ByVal SysVals As ServerSettings) As Boolean
        Dim result As Boolean = Nothing
        Dim i As Integer
        Dim arrAddr As List(Of SyslogAddress)
        Dim arrTmp As List(Of Integer)
        Dim strTmp As String = ""
        Dim objMailTime As String

        Try
            result = False
            ' Nothing is written for a missing settings object, so any existing file is left as it
            ' was.
            If Not SysVals Is Nothing Then
                Dim strRec As New Text.StringBuilder(2000)
                Dim objRelay As RelayItem
                Dim objAddr As SyslogAddress

                strRec.Append("devicetimeout=")
                strRec.Append(SysVals.Ctrl.DeviceTimeout)
                strRec.Append(vbCrLf)
                strRec.Append("testdelay=")
                strRec.Append(SysVals.Ctrl.TestDelay)
                strRec.Append(vbCrLf)
                strRec.Append("delaythreshold=")
                strRec.Append(SysVals.Ctrl.DelayThreshold)
                strRec.Append(vbCrLf)
                strRec.Append("failsbeforenotify=")
                strRec.Append(SysVals.Ctrl.FailsBeforeNotify)
                strRec.Append(vbCrLf)
                strRec.Append("udpport=")
                strRec.Append(SysVals.Ctrl.UDPPort)
                strRec.Append(vbCrLf)
                strRec.Append("net_interfaceid=")
                strRec.Append(SysVals.Network.InterfaceID)
                strRec.Append(vbCrLf)
                strRec.Append("hb_enabled=")
                strRec.Append(BoolToStringValue(SysVals.Heartbeat.EnableHB))
                strRec.Append(vbCrLf)
                strRec.Append("hb_pingfallback=")
                strRec.Append(BoolToStringValue(SysVals.Heartbeat.PingFallback))
                strRec.Append(vbCrLf)
                strRec.Append("hb_ctrlport=")
                strRec.Append(SysVals.Heartbeat.ControlPort)
                strRec.Append(vbCrLf)
                strRec.Append("hb_sendinterval=")
                strRec.Append(SysVals.Heartbeat.SendInterval)
                strRec.Append(vbCrLf)
                strRec.Append("hb_failthreshold=")
                strRec.Append(SysVals.Heartbeat.FailThreshold)
                strRec.Append(vbCrLf)
                strRec.Append("protectlocal=")
                strRec.Append(BoolToStringValue(SysVals.Secure.ProtectLocal))
                strRec.Append(vbCrLf)
                strRec.Append("allowremote=")
                strRec.Append(BoolToStringValue(SysVals.Secure.AllowRemote))
                strRec.Append(vbCrLf)
                ' Written only when set, so a file without this tag leaves the reader at its
                ' default override.
                If SysVals.Secure.RemotePortOverride > 0 Then
                    strRec.Append("remoteportoverride=")
                    strRec.Append(SysVals.Secure.RemotePortOverride)
                    strRec.Append(vbCrLf)
                End If
                strRec.Append("mailenabled=")
                strRec.Append(BoolToStringValue(SysVals.Mail.Enabled))
                strRec.Append(vbCrLf)
                strRec.Append("maildomain=")
                strRec.Append(SysVals.Mail.Domain)
                strRec.Append(vbCrLf)
                strRec.Append("mailfromaddress=")
                strRec.Append(SysVals.Mail.FromAddress)
                strRec.Append(vbCrLf)
                strRec.Append("mailtoaddresslist=")
                strRec.Append(SysVals.Mail.ToAddressList)
                strRec.Append(vbCrLf)
                strRec.Append("mailhost=")
                strRec.Append(SysVals.Mail.Host)
                strRec.Append(vbCrLf)
                strRec.Append("mailport=")
                strRec.Append(SysVals.Mail.Port)
                strRec.Append(vbCrLf)
                strRec.Append("mailservertimeout=")
                strRec.Append(SysVals.Mail.ServerTimeout)
                strRec.Append(vbCrLf)
                ' mailusessl is written before mailsecuretype. ReadSettingsFile lets
                ' mailsecuretype override it, so the explicit secure type is what survives a
                ' reload.
                strRec.Append("mailusessl=")
                strRec.Append(BoolToStringValue(SysVals.Mail.UseSSL))
                strRec.Append(vbCrLf)
                strRec.Append("mailsecuretype=")
                strRec.Append(CInt(SysVals.Mail.SecureType))
                strRec.Append(vbCrLf)
                strRec.Append("mailignorecerts=")
                strRec.Append(BoolToStringValue(SysVals.Mail.IgnoreCerts))
                strRec.Append(vbCrLf)
                strRec.Append("mailauthrequired=")
                strRec.Append(BoolToStringValue(SysVals.Mail.AuthRequired))
                strRec.Append(vbCrLf)
                strRec.Append("mailusername=")
                strRec.Append(SysVals.Mail.UserName)
                strRec.Append(vbCrLf)
                strRec.Append("mailpasswd=")
                strRec.Append(SysVals.Mail.Passwd)
                strRec.Append(vbCrLf)
                strRec.Append("mailbuffermultiple=")
                strRec.Append(BoolToStringValue(SysVals.Mail.BufferMultiple))
                strRec.Append(vbCrLf)
                strRec.Append("mailbuffertimeout=")
                strRec.Append(SysVals.Mail.BufferTimeout)
                strRec.Append(vbCrLf)
                strRec.Append("mailmode=")
                strRec.Append(CInt(SysVals.Mail.MailMode))
                strRec.Append(vbCrLf)
                strRec.Append("mailsendnormal=")
                strRec.Append(BoolToStringValue(SysVals.Mail.SendNormal))
                strRec.Append(vbCrLf)
                strRec.Append("mailinitmsg=")
                strRec.Append(BoolToStringValue(SysVals.Mail.InitMsg))
                strRec.Append(vbCrLf)
                strRec.Append("mailtimes=")
                ' Times are comma-joined; for example, a list of 8, 12 and 17 becomes
                ' "mailtimes=8,12,17". An empty or missing list still writes the tag, with an
                ' empty value.
                arrTmp = SysVals.Mail.GetMailTimes
                If Not arrTmp Is Nothing Then
                    If arrTmp.Count > 0 Then
                        objMailTime = String.Join(",", arrTmp)
                        strRec.Append(objMailTime)
                    End If
                End If
                strRec.Append(vbCrLf)
                strRec.Append("sysloglevel=")
                strRec.Append(CInt(SysVals.Syslog.LogLevel))
                strRec.Append(vbCrLf)
                strRec.Append("syslog_init_msg=")
                strRec.Append(BoolToStringValue(SysVals.Syslog.InitMsg))
                strRec.Append(vbCrLf)
                strRec.Append("syslog_status_time=")
                strRec.Append(SysVals.Syslog.StatusTime)
                strRec.Append(vbCrLf)
                arrAddr = SysVals.Syslog.GetAddressList
                ' Writes exactly Syslog_MaxAddresses flag/address pairs numbered from 0, padding
                ' with default entries when the settings hold fewer. Every slot the reader
                ' pre-creates is therefore written explicitly. Entries beyond the limit are not
                ' written.
                For i = 0 To params.Syslog_MaxAddresses - 1
                    'Save the items in the order they appear in the list
                    objAddr = Nothing
                    If Not arrAddr Is Nothing Then
                        If i < arrAddr.Count Then
                            objAddr = arrAddr(i)
                        End If
                    End If
                    If objAddr Is Nothing Then
                        objAddr = New SyslogAddress()
                    End If
                    strRec.Append("syslogflag")
                    strRec.Append(i)
                    strRec.Append("=")
                    strRec.Append(BoolToStringValue(objAddr.Enabled))
                    strRec.Append(vbCrLf)
                    strRec.Append("syslogaddr")
                    strRec.Append(i)
                    strRec.Append("=")
                    strRec.Append(objAddr.Address)
                    strRec.Append(vbCrLf)
                Next
                strRec.Append("relaymanualreset=")
                strRec.Append(BoolToStringValue(SysVals.Relay.ManualReset))
                strRec.Append(vbCrLf)
                ' Relays are numbered by list position. The reader appends them in file order, so
                ' their order survives a round trip.
                If SysVals.Relay.HasRelays Then
                    For i = 0 To SysVals.Relay.Items.Count - 1
                        'Save the items in the order they appear in the list
                        objRelay = SysVals.Relay.Items(i)
                        strRec.Append("relayitem")
                        strRec.Append(i)
                        strRec.Append("=")
                        strRec.Append(objRelay.IPAddr)
                        strRec.Append(",")
                        strRec.Append(objRelay.Port)
                        strRec.Append(",")
                        strRec.Append(objRelay.RelayNum)
                        strRec.Append(vbCrLf)
                    Next
                End If
                strRec.Append("valert_enabled=")
                strRec.Append(BoolToStringValue(SysVals.VAlert.Enabled))
                strRec.Append(vbCrLf)
                strRec.Append("valert_init_msg=")
                strRec.Append(BoolToStringValue(SysVals.VAlert.InitMsg))
                strRec.Append(vbCrLf)
                strRec.Append("valert_server=")
                strRec.Append(SysVals.VAlert.ServerName)
                strRec.Append(vbCrLf)
                strRec.Append("valert_token=")
                strRec.Append(SysVals.VAlert.Token)
                strRec.Append(vbCrLf)
                strRec.Append("valert_send_timeout=")
                strRec.Append(SysVals.VAlert.SendTimeout)
                strRec.Append(vbCrLf)
                strRec.Append("valert_buffer_timeout=")
                strRec.Append(SysVals.VAlert.BufferTimeout)
                strRec.Append(vbCrLf)
                strRec.Append("valert_buffer_limit=")
                strRec.Append(SysVals.VAlert.BufferLimit)
                strRec.Append(vbCrLf)
                If Not SysVals.VAlert.Channels Is Nothing Then
                    ' objMailTime is reused here as the channel loop variable. Each non-blank
                    ' channel gets its own repeated valert_channel line.
                    For Each objMailTime In SysVals.VAlert.Channels
                        If Not String.IsNullOrWhiteSpace(objMailTime) Then
                            strRec.Append("valert_channel=")
                            strRec.Append(objMailTime)
                            strRec.Append(vbCrLf)
                        End If
                    Next
                End If
                strRec.Append("mqtt_enabled=")
                strRec.Append(BoolToStringValue(SysVals.MQTT.Enabled))
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_init_msg=")
                strRec.Append(BoolToStringValue(SysVals.MQTT.InitMsg))
                strRec.Append(vbCrLf)
                ' mqtt_use_secure is written before mqtt_port. The reader lets an explicit port
                ' replace the secure-mode default, so the saved port survives a reload.
                strRec.Append("mqtt_use_secure=")
                strRec.Append(BoolToStringValue(SysVals.MQTT.UseSecure))
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_server=")
                strRec.Append(SysVals.MQTT.ServerName)
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_port=")
                strRec.Append(SysVals.MQTT.ServerPort)
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_topic=")
                strRec.Append(SysVals.MQTT.Topic)
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_auth_required=")
                strRec.Append(BoolToStringValue(SysVals.MQTT.AuthRequired))
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_username=")
                strRec.Append(SysVals.MQTT.UserName)
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_passwd=")
                strRec.Append(SysVals.MQTT.Passwd)
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_msg_format=")
                strRec.Append(CInt(SysVals.MQTT.MsgFormat))
                strRec.Append(vbCrLf)
                strRec.Append("mqtt_area_id=")
                strRec.Append(SysVals.MQTT.AreaID)
                strRec.Append(vbCrLf)
                strRec.Append("firepanel_sendinterval=")
                strRec.Append(SysVals.FirePanel.SendInterval)
                strRec.Append(vbCrLf)

                'Encrypt the data before we write it
                Dim objCrypto As New CryptoFile(CryptoPhrase)
                ' The target is replaced only after encryption to the temporary file succeeds, as
                ' in the other encrypted writers.
                strTmp = IO.Path.GetTempFileName
                If objCrypto.EncryptToFile(strTmp, strRec.ToString) Then
                    If FileControl.CopyFile(strTmp, FileName) Then
                        result = True
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            FileControl.RemoveFile(strTmp)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Writes the status file that ReadStatusFile reads: a version header followed by one
    ''' [TESTITEM] section per item, with each field on its own line. Output goes to a temporary
    ''' file that is copied over FileName, and ReplaceReadOnly is passed through to the copy. A null
    ''' or empty list still produces a file containing only the header, which ReadStatusFile accepts
    ''' as an empty list.
    ''' </summary>
    Public Function WriteStatusFile(ByVal FileName As String, ByVal ReplaceReadOnly As Boolean, ByVal ItemList As List(Of TestServer)) As Boolean
        Dim result As Boolean

        'Build the data into a Status file and write it to disk using the path provided
        Dim strTmp As String = ""
        Dim objWriter As IO.StreamWriter = Nothing
        Dim objItem As TestServer

        Try
            result = False
            strTmp = IO.Path.GetTempFileName()
            objWriter = IO.File.CreateText(strTmp)
            objWriter.WriteLine("[VERSION_INFO]")
            ' ReadStatusFile compares this tag case-sensitively with params.File_DataTag.
            objWriter.WriteLine("filetag=VIPStatusMonitor") 'Used to confirm proper file
            ' ReadStatusFile rejects a file whose version exceeds params.File_DataVersion.
            objWriter.WriteLine("version=" & 5)
            ' ReadStatusFile ignores toolrev, as it ignores every version-section tag other than
            ' filetag and version.
            objWriter.WriteLine("toolrev=" & My.Application.Info.Version.ToString)
            If Not ItemList Is Nothing Then
                If ItemList.Count > 0 Then
                    For Each objItem In ItemList
                        objWriter.WriteLine("[TESTITEM]")
                        objWriter.WriteLine("itemid=" & objItem.ItemID)
                        objWriter.WriteLine("title=" & objItem.Title)
                        objWriter.WriteLine("description=" & objItem.Description)
                        objWriter.WriteLine("macaddress=" & objItem.MacAddress)
                        ' Negative device types are written as an empty value, which
                        ' ReadStatusFile reads back as -1.
                        If objItem.DevType >= 0 Then
                            objWriter.WriteLine("devtype=" & objItem.DevType)
                        Else
                            objWriter.WriteLine("devtype=")
                        End If
                        ' Enums are written as integer codes. The reader checks the method and
                        ' item type codes against the available sets before accepting them.
                        objWriter.WriteLine("testmethod=" & CInt(objItem.TestMethod))
                        objWriter.WriteLine("itemtype=" & CInt(objItem.ItemType))
                        objWriter.WriteLine("primaryip=" & objItem.PrimaryIP)
                        objWriter.WriteLine("secondaryip=" & objItem.SecondaryIP)
                        objWriter.WriteLine("virtualip=" & objItem.VirtualIP)
                        objWriter.WriteLine("port=" & objItem.Port)
                        objWriter.WriteLine("disabled=" & BoolToStringValue(objItem.Disabled))
                    Next
                End If
            End If
            objWriter.Flush()
            ' The writer is closed before copying so that all buffered text is on disk. Clearing
            ' the reference tells the Finally block not to close it again.
            objWriter.Close()
            objWriter = Nothing
            If FileControl.CopyFile(strTmp, FileName, ReplaceReadOnly) Then
                result = True
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        Finally
            ' An open writer remains only when an exception interrupted writing. The temporary
            ' file is removed in either case.
            If Not objWriter Is Nothing Then
                objWriter.Flush()
                objWriter.Close()
                objWriter = Nothing
            End If
            FileControl.RemoveFile(strTmp)
        End Try
        Return result
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Encodes booleans as "1" or "0", the form StringToBoolValue reads back as the same value.
    ''' </summary>
    Private Function BoolToStringValue(ByVal value As Boolean) As String
        'True = 1 - False = 0
        If value Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Only the exact string "1" is True; "true", "yes", "01" and any other text read as False. The
    ''' readers trim values before calling this.
    ''' </summary>
    Private Function StringToBoolValue(ByVal value As String) As Boolean
        'True = 1 - False = 0
        If value = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' Maps a data file kind to its bare file name, without a directory. None and any unmapped
    ''' value give an empty string, which IsReservedFile treats as nothing to protect.
    ''' </summary>
    Public Shared Function GetFileName(ByVal FileType As DataFiles) As String
        Dim ResultStr As String = ""

        Try
            Select Case FileType
                Case DataFiles.LocalData
                    ResultStr = "VIPStatusMonitor.ini"
                Case DataFiles.DeviceTypes
                    ResultStr = "DeviceTypes.ini"
                Case DataFiles.Settings
                    ResultStr = "MonitorSettings.ini"
                Case DataFiles.MonitorInfo
                    ResultStr = "MonitorInfo.ini"
                Case DataFiles.FileBackupMain
                    ResultStr = "VIPStatusMonitor_File_Backup.ini"
                Case DataFiles.FileBackupSec
                    ResultStr = "VIPStatusMonitor_File_Backup2.ini"
                Case DataFiles.EditBackupMain
                    ResultStr = "VIPStatusMonitor_Edit_Backup.ini"
                Case DataFiles.EditBackupSec
                    ResultStr = "VIPStatusMonitor_Edit_Backup2.ini"
                Case DataFiles.UpgradeBackup
                    ResultStr = "VIPStatusMonitor_Upgrade_Backup.ini"
                Case DataFiles.ImportMethods
                    ResultStr = "ImportMethods.ini"
                Case DataFiles.VAlertAPI
                    ResultStr = "VAlertAPI.ini"
                Case DataFiles.VAlertConfig
                    ResultStr = "VAlertConfig.ini"
                Case DataFiles.MonitorID
                    ResultStr = "MonitorID.ini"
            End Select
            Return ResultStr
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reports whether FileName names one of the program's own data files, either in DataPath or in
    ''' the application directory. Whole path strings are compared case-insensitively, with no
    ''' normalisation, so a relative path or an equivalent path written differently does not match.
    ''' An empty FileName returns False.
    ''' </summary>
    Public Shared Function IsReservedFile(ByVal FileName As String, ByVal DataPath As String) As Boolean
        'Returns true when the path provided is for a reserved file
        Dim FileTypes() As Integer
        Dim i As Integer
        Dim strFile As String
        Dim strMain As String
        Dim blnReserved As Boolean
        Dim strPath As String

        Try
            IsReservedFile = False
            'Setup to check against main path and and "current" directory.
            strPath = My.Application.Info.DirectoryPath
            blnReserved = False
            If FileName.Length > 0 Then
                ' Enum.GetValues returns every DataFiles member, so a new member is checked
                ' automatically once GetFileName knows its name.
                FileTypes = CType(System.Enum.GetValues(GetType(DataFiles)), Integer())
                If FileTypes.Length > 0 Then
                    Dim eType As DataFiles = Nothing
                    For i = 0 To FileTypes.Length - 1
                        eType = CType(FileTypes(i), DataFiles)
                        If eType <> DataFiles.None Then
                            strFile = GetFileName(eType)
                            ' An empty DataPath skips the data directory comparison, leaving only
                            ' the application directory check. Example: with DataPath "D:\Data",
                            ' the name "d:\data\monitorsettings.ini" is reserved.
                            If Not blnReserved And DataPath.Length > 0 And strFile.Length > 0 Then
                                strMain = System.IO.Path.Combine(DataPath, strFile)
                                'Verify using case insensitive string comparison
                                If StrComp(FileName, strMain, CompareMethod.Text) = 0 Then blnReserved = True
                            End If
                            ' The application directory is checked as well, so data files stored
                            ' beside the executable are protected even when DataPath points
                            ' elsewhere.
                            If Not blnReserved And strPath.Length > 0 And strFile.Length > 0 Then
                                strMain = System.IO.Path.Combine(strPath, strFile)
                                'Verify using case insensitive string comparison
                                If StrComp(FileName, strMain, CompareMethod.Text) = 0 Then blnReserved = True
                            End If

                            'If blnReserved = True then we are done
                            If blnReserved Then Exit For
                        End If
                    Next
                End If
            End If
            Return blnReserved
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return blnReserved
        End Try
    End Function
#End Region
End Class
