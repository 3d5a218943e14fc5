' Builds a fingerprint of one TestBase item. Its configuration ("data") and its runtime state are
' each written as text, hashed, and stored in their own HASH_SIZE slot of a work buffer. The whole
' buffer is then hashed again to give HashBytes and HashString. UpdateData, UpdateState and
' UpdateItem refresh one or both slots, and each rebuilds the combined hash in its Finally block,
' so a slot that was not touched keeps its earlier hash. Version checks against 7 decide whether
' the alarm and fire-panel values are part of the state text.
Option Strict Off
Imports StatusMonitor.DataItems

Namespace Trackers
Public Class TrackTest
    Inherits TrackBase

    ''' <summary>
    ''' These are only the starting capacities of the StringBuilders; longer text still grows the
    ''' builder.
    ''' </summary>
    Private Const DATA_STRING_CAPACITY As Integer = 400
    Private Const STATE_STRING_CAPACITY As Integer = 500
    Private Const DATA_OFFSET As Integer = 0
    ''' <summary>
    ''' Buffer layout is [data hash][state hash], each HASH_SIZE long, making the buffer 2 *
    ''' HASH_SIZE.
    ''' </summary>
    Private Const STATE_OFFSET As Integer = DATA_OFFSET + HASH_SIZE
    Private Const NUM_WORK_BYTES As Integer = STATE_OFFSET + HASH_SIZE

    ''' <summary>
    ''' The buffer starts zeroed, so a slot that was never updated, or was cleared, adds zeros to
    ''' the combined hash.
    ''' </summary>
    Private m_WorkBytes() As Byte = New Byte(NUM_WORK_BYTES - 1) {}
    ''' <summary>
    ''' Stays Nothing until BuildHash succeeds for the first time; ValidHashBytes reports False
    ''' until then.
    ''' </summary>
    Private m_HashBytes() As Byte = Nothing
    Private m_HashString As String = ""

    Public Property SortIndex As Integer = -1

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Vers As Integer)
        MyBase.New(Vers)
    End Sub

    ''' <summary>
    ''' Returns the field itself, so callers share the same array that the next BuildHash replaces.
    ''' </summary>
    Public ReadOnly Property HashBytes() As Byte()
        Get
            Return m_HashBytes
        End Get
    End Property

    Public ReadOnly Property HashString() As String
        Get
            Return m_HashString
        End Get
    End Property

    ''' <summary>
    ''' Hashes the entire work buffer, both slots together. m_HashBytes is cleared first, so a
    ''' failing CreateHash leaves it Nothing, while m_HashString keeps its previous value.
    ''' </summary>
    Private Sub BuildHash()
        Try
            m_HashBytes = Nothing
            m_HashBytes = CreateHash(m_WorkBytes)
            m_HashString = Convert.ToBase64String(m_HashBytes)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Produces "[Data]" followed by twelve comma-separated fields and a newline. A Nothing item
    ''' gives an empty string, and UpdateWorkBytes turns that into a zeroed slot. Changing the field
    ''' order or format changes every hash, so hashes built before the change will not match.
    ''' </summary>
    Private Function BuildDataString(ByVal Item As TestBase) As String
        Try
            Dim RtnValue As New System.Text.StringBuilder(DATA_STRING_CAPACITY)

            If (Item IsNot Nothing) Then
                RtnValue.Append("[Data]")

                'Add test Properties
                RtnValue.Append(",")
                RtnValue.Append(Item.ItemID)
                RtnValue.Append(",")
                RtnValue.Append(Item.Title)
                RtnValue.Append(",")
                RtnValue.Append(Item.Description)
                RtnValue.Append(",")
                RtnValue.Append(Item.MacAddress)
                RtnValue.Append(",")
                RtnValue.Append(Item.DevType)
                RtnValue.Append(",")
                RtnValue.Append(Item.TestMethod)
                RtnValue.Append(",")
                RtnValue.Append(Item.ItemType)
                RtnValue.Append(",")
                RtnValue.Append(Item.PrimaryIP)
                RtnValue.Append(",")
                RtnValue.Append(Item.SecondaryIP)
                RtnValue.Append(",")
                RtnValue.Append(Item.VirtualIP)
                RtnValue.Append(",")
                RtnValue.Append(Item.Port)
                RtnValue.Append(",")
                ' The Boolean is written through BoolToStringValue, so its text is the same for
                ' every item.
                RtnValue.Append(BoolToStringValue(Item.Disabled))

                RtnValue.Append(vbLf)
            End If

            Return RtnValue.ToString
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            ' An exception gives an empty string, which clears the data slot rather than leaving
            ' the old hash in it.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Produces a "[State]" line with Result and NotifyStamp, then optional sections for monitor,
    ''' extended-super and fire-panel data. Each section is added only when the test method allows
    ''' it and its data is present.
    ''' </summary>
    Private Function BuildStateString(ByVal Item As TestBase) As String
        Try
            Dim RtnValue As New System.Text.StringBuilder(STATE_STRING_CAPACITY)

            If (Item IsNot Nothing) Then
                RtnValue.Append("[State]")
                RtnValue.Append(",")
                RtnValue.Append(Item.Result)
                RtnValue.Append(",")
                RtnValue.Append(Item.NotifyStamp)
                RtnValue.Append(vbLf)

                ' The MonitorParams line is written only when the method allows it and
                ' MonitorParams is not Nothing; otherwise the state text has no trace of it.
                If (TestBase.MethodAllowsMonitorParams(Item.TestMethod)) Then
                    If (Item.MonitorParams IsNot Nothing) Then
                        'Test-State Params
                        RtnValue.Append("[MonitorParams]")
                        RtnValue.Append(",")
                        RtnValue.Append(Item.MonitorParams.MainState)
                        RtnValue.Append(",")
                        RtnValue.Append(BoolToStringValue(Item.MonitorParams.Paused))
                        RtnValue.Append(",")
                        RtnValue.Append(Item.MonitorParams.TotalItems)
                        RtnValue.Append(",")
                        RtnValue.Append(Item.MonitorParams.UnknownCount)
                        RtnValue.Append(",")
                        RtnValue.Append(Item.MonitorParams.NormalCount)
                        RtnValue.Append(",")
                        RtnValue.Append(Item.MonitorParams.WarningCount)
                        RtnValue.Append(",")
                        RtnValue.Append(Item.MonitorParams.FailureCount)
                        RtnValue.Append(",")
                        RtnValue.Append(Item.MonitorParams.DisabledCount)
                        RtnValue.Append(",")
                        ' At Version 7 or above, AlarmCount and NumFireTests are placed before
                        ' ToolVersion. A tracker below 7 hashes nine values here and one at 7 or
                        ' above hashes eleven, so the same item gives different hashes under the
                        ' two versions.
                        If (Version >= 7) Then
                            RtnValue.Append(Item.MonitorParams.AlarmCount)
                            RtnValue.Append(",")
                            RtnValue.Append(Item.MonitorParams.NumFireTests)
                            RtnValue.Append(",")
                        End If
                        RtnValue.Append(Item.MonitorParams.ToolVersion)

                        RtnValue.Append(vbLf)
                    End If
                End If


                'Determine  Supplemental bits
                If (TestBase.MethodAllowsExtSuperParams(Item.TestMethod)) Then
                    ' Each check guards the next member access; the header is written only when
                    ' there is at least one item, and each item gets its own line.
                    If (Item.ExtSuperParams IsNot Nothing) Then
                        If (Item.ExtSuperParams.Items IsNot Nothing) Then
                            If (Item.ExtSuperParams.Items.Count > 0) Then
                                'Extended-Super-Monitor Params
                                RtnValue.Append("[ExtSuperParams]")
                                RtnValue.Append(vbLf)

                                For Each Value As ExtSuperItem In Item.ExtSuperParams.Items
                                    RtnValue.Append(Value.DisplayID)
                                    RtnValue.Append(",")
                                    RtnValue.Append(Value.InputFlag)
                                    RtnValue.Append(",")
                                    RtnValue.Append(Value.FailCount)
                                    RtnValue.Append(",")
                                    RtnValue.Append(Value.SyslogMsg)

                                    RtnValue.Append(vbLf)
                                Next
                            End If
                        End If
                    End If
                End If

                ' Fire-panel data is hashed only at Version 7 or above and only for methods that
                ' allow it.
                If ((Version >= 7) AndAlso (TestBase.MethodAllowsFirePanelParams(Item.TestMethod))) Then
                    If (Item.FirePanelParams IsNot Nothing) Then
                        If (Item.FirePanelParams.Units IsNot Nothing) Then
                            If (Item.FirePanelParams.Units.Count > 0) Then
                                'Fire-Panel Params
                                RtnValue.Append("[FirePanelParams]")
                                RtnValue.Append(vbLf)

                                For Each Unit As FirePanelUnit In Item.FirePanelParams.Units
                                    RtnValue.Append("Unit ")
                                    RtnValue.Append(Unit.UnitID)
                                    RtnValue.Append(",")
                                    RtnValue.Append("[")
                                    ' Despite its name, First becomes True once a flag has been
                                    ' written, so a comma goes before every flag except the first
                                    ' one.
                                    Dim First As Boolean = False

                                    If (Unit.StateFlags IsNot Nothing) Then
                                        If (Unit.StateFlags.Count > 0) Then

                                            For Each Value As Enums.FirePanelStates In Unit.StateFlags
                                                If (First) Then
                                                    RtnValue.Append(",")
                                                End If
                                                RtnValue.Append(Value)
                                                First = True
                                            Next
                                        End If
                                    End If
                                    ' A unit with no flags still adds a line that ends in "[]", so
                                    ' adding or removing a unit changes the hash even when none
                                    ' has flags.
                                    RtnValue.Append("]")
                                    RtnValue.Append(vbLf)
                                Next
                            End If
                        End If
                    End If
                End If
            End If

            Return RtnValue.ToString
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Refreshes only the data slot; the state slot keeps whatever the last state update put there.
    ''' </summary>
    Public Sub UpdateData(Item As TestBase)
        Try
            Dim WorkStr As String = BuildDataString(Item)
            UpdateWorkBytes(WorkStr, DATA_OFFSET)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)

        Finally
            ' Runs even after a failure, so HashBytes always reflects the current buffer contents.
            BuildHash()
        End Try
    End Sub

    Public Sub UpdateState(Item As TestBase)
        Try
            Dim WorkStr As String = BuildStateString(Item)
            UpdateWorkBytes(WorkStr, STATE_OFFSET)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)

        Finally
            BuildHash()
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes both slots and then builds one combined hash, instead of the two BuildHash calls
    ''' that UpdateData followed by UpdateState would make.
    ''' </summary>
    Public Sub UpdateItem(Item As TestBase)
        Try
            Dim WorkStr As String = BuildDataString(Item)
            UpdateWorkBytes(WorkStr, DATA_OFFSET)

            WorkStr = BuildStateString(Item)
            UpdateWorkBytes(WorkStr, STATE_OFFSET)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)

        Finally
            BuildHash()
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites only the HASH_SIZE slot at OffSet; the other slot keeps its value.
    ''' </summary>
    Private Sub UpdateWorkBytes(WorkStr As String, OffSet As Integer)
        ' Starts False. The Finally block clears the slot for an empty string, a Nothing hash, a
        ' wrong-length hash or an exception, so a failed update looks the same as a slot that was
        ' never set.
        Dim Updated As Boolean
        Try
            If (String.IsNullOrEmpty(WorkStr) = False) Then

                'Calculate hash for current string
                Dim Hash() As Byte = CreateHash(WorkStr)

                'Copy hash bytes to our working buffer
                If (Hash IsNot Nothing) Then
                    ' The length check keeps Array.Copy inside this slot, so it cannot spill into
                    ' the other slot or past the end of the buffer.
                    If (Hash.Length = HASH_SIZE) Then
                        Array.Copy(Hash, 0, m_WorkBytes, OffSet, HASH_SIZE)
                        Updated = True
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        Finally
            If (Updated = False) Then
                Array.Clear(m_WorkBytes, OffSet, HASH_SIZE)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' True only when the last BuildHash produced exactly HASH_SIZE bytes; False before any update
    ''' call and after a failed hash.
    ''' </summary>
    Public Function ValidHashBytes() As Boolean
        Dim RtnValue As Boolean = False
        Try
            If (m_HashBytes IsNot Nothing) Then
                If (m_HashBytes.Length = HASH_SIZE) Then
                    RtnValue = True
                End If
            End If

            Return RtnValue

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return RtnValue
        End Try
    End Function

End Class
End Namespace
