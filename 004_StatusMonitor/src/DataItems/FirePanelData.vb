' Holds fire panel state as a list of units, each with an ID and an ordered list of state flags.
' GetUnitStateFlags finds one unit's flags, and ID 254 falls back to the sole unit when only one
' exists. GetDetailsString turns those flags into a comma-separated description. Clone copies the
' unit list and each unit's flag list. SettingsMatch compares two panels unit by unit in list
' order, and errors are written to Trace and turned into empty, Nothing or False results.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Collections.Generic
Imports System.Text
Imports StatusMonitor.Enums

Namespace DataItems

    Public Class FirePanelData
        Implements ICloneable

        Public Sub New()
            Try
                m_Units = New List(Of FirePanelUnit)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' A Nothing unit is skipped, leaving an empty list rather than a list that holds Nothing.
        ''' </summary>
        Public Sub New(ByVal fpu As FirePanelUnit)
            Try
                m_Units = New List(Of FirePanelUnit)
                If (fpu IsNot Nothing) Then
                    m_Units.Add(fpu)
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' The passed list is kept, not copied, so changes the caller makes to it later show up in
        ''' this object.
        ''' </summary>
        Public Sub New(ByVal UnitList As List(Of FirePanelUnit))
            Try
                If (UnitList Is Nothing) Then
                    m_Units = New List(Of FirePanelUnit)
                Else
                    m_Units = UnitList
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

        Private m_Units As List(Of FirePanelUnit)
        Public Property Units() As List(Of FirePanelUnit)
            Get
                Return m_Units
            End Get
            Set(ByVal value As List(Of FirePanelUnit))
                ' Setting Nothing clears the current list in place instead of storing Nothing, so
                ' Units does not return Nothing after construction. A list the caller passed to
                ' the constructor is emptied along with it.
                If (value Is Nothing) Then
                    m_Units.Clear()
                Else
                    m_Units = value
                End If
            End Set
        End Property

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' Nothing entries are kept as Nothing, so the copy has the same count and positions, which
        ''' SettingsMatch compares by index.
        ''' </summary>
        Public Function Clone() As FirePanelData
            Dim rVal As New FirePanelData
            For Each SrcUnit As FirePanelUnit In m_Units
                If SrcUnit Is Nothing Then
                    rVal.Units.Add(Nothing)
                Else
                    Dim DestUnit As FirePanelUnit = SrcUnit.Clone()
                    rVal.Units.Add(DestUnit)
                End If
            Next
            Return rVal
        End Function

        Public Function GetDetailsString() As String
            Try
                Dim rVal As New StringBuilder(500)
                'Default to the first and possibly only unit
                Dim UnitFlags As List(Of FirePanelStates) = GetUnitStateFlags(254)
                ' With two flags described as X and Y, the result is "X, Y". A flag with a blank
                ' description adds neither text nor separator, and when no flags are found the
                ' result is an empty string.
                If UnitFlags IsNot Nothing AndAlso UnitFlags.Count > 0 Then
                    For Each PanelState As FirePanelStates In UnitFlags
                        Dim StateDesc As String = Converters.ValueConverters.FirePanelStateDesc(PanelState, True)
                        If Not String.IsNullOrWhiteSpace(StateDesc) Then
                            If rVal.Length > 0 Then rVal.Append(", ")
                            rVal.Append(StateDesc)
                        End If
                    Next
                End If
                Return rVal.ToString

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Returns the unit's own flag list rather than a copy, so a caller that changes it changes
        ''' the unit. Returns Nothing when no unit matches or the unit list is empty.
        ''' </summary>
        Public Function GetUnitStateFlags(ByVal UnitID As Integer) As List(Of FirePanelStates)
            Dim rVal As List(Of FirePanelStates) = Nothing
            Try
                If (m_Units IsNot Nothing) AndAlso (m_Units.Count > 0) Then
                    For Each Unit As FirePanelUnit In m_Units
                        If (Unit IsNot Nothing) Then
                            ' An exact ID match wins and stops the loop. With UnitID 254 and
                            ' exactly one unit, that unit's flags are taken even if its ID
                            ' differs; for example, a single unit with ID 3 answers a request for
                            ' 254. With two or more units, 254 finds only a unit whose ID is 254.
                            If (Unit.UnitID = UnitID) Then
                                rVal = Unit.StateFlags
                                Exit For
                            Else
                                If (UnitID = 254) And (m_Units.Count = 1) Then
                                    rVal = Unit.StateFlags
                                End If
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return rVal
        End Function

        ''' <summary>
        ''' A Nothing other panel, a different unit count, or any unit pair that differs at the same
        ''' index makes the result False; two empty unit lists match.
        ''' </summary>
        Public Function SettingsMatch(ByVal OtherObj As FirePanelData) As Boolean
            Try
                Dim IsDifferent As Boolean = False

                'check for a NULL compare item
                If (OtherObj Is Nothing) Then
                    IsDifferent = True

                    ' We think we are different if the Unit count is different
                ElseIf (m_Units.Count <> OtherObj.Units.Count) Then
                    IsDifferent = True

                Else 'Scoot thru the Unitss and check for diffs
                    If m_Units.Count > 0 Then
                        For i As Integer = 0 To m_Units.Count - 1
                            ' Units are compared by position through FirePanelUnit.SettingsMatch.
                            ' A Nothing unit in this list throws on the call, and the catch then
                            ' returns False.
                            If (Not (m_Units(i).SettingsMatch(OtherObj.Units(i)))) Then
                                IsDifferent = True
                                Exit For
                            End If
                        Next
                    End If
                End If

                Return Not (IsDifferent)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' One panel unit, made of an integer ID and its state flags; StateFlags stays Nothing unless
    ''' it is set or passed to the constructor.
    ''' </summary>
    Public Class FirePanelUnit
        Implements ICloneable

        Public Sub New()
        End Sub

        Public Sub New(ByVal ID As Integer)
            UnitID = ID
        End Sub

        Public Sub New(ByVal ID As Integer, ByVal Flags As List(Of FirePanelStates))
            UnitID = ID
            ' The flag list is stored as passed, not copied.
            StateFlags = Flags
        End Sub

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' ToList gives the clone its own flag list, so editing one unit's list does not affect the
        ''' other; a Nothing list stays Nothing in the copy.
        ''' </summary>
        Public Function Clone() As FirePanelUnit
            Dim rVal As New FirePanelUnit With {.UnitID = UnitID}
            If StateFlags IsNot Nothing Then rVal.StateFlags = StateFlags.ToList
            Return rVal
        End Function

        Private _UnitID As Integer
        Public Property UnitID() As Integer
            'Panel unit's channel or address
            Get
                Return _UnitID
            End Get
            Set(ByVal value As Integer)
                _UnitID = value
            End Set
        End Property

        Private _StateFlags As List(Of FirePanelStates)
        Public Property StateFlags() As List(Of FirePanelStates)
            Get
                Return _StateFlags
            End Get
            Set(ByVal value As List(Of FirePanelStates))
                _StateFlags = value
            End Set
        End Property

        ''' <summary>
        ''' The IDs must be equal, and the flag lists must be equal in length and order. For flags
        ''' [A, B] against [B, A], index 0 already differs, so the result is False.
        ''' </summary>
        Public Function SettingsMatch(ByVal OtherItem As FirePanelUnit) As Boolean
            Try
                Dim Difference As Boolean = False
                Dim ThisStates As Integer
                Dim OtherStates As Integer

                'Check for a NULL other item
                If (OtherItem Is Nothing) Then
                    Difference = True

                    'Check for a different Unit ruin and call them different
                    'if they are.
                ElseIf Me.UnitID <> OtherItem.UnitID Then
                    Difference = True

                Else
                    ' ThisStates and OtherStates start at 0, so a Nothing flag list counts as
                    ' empty and matches an empty list.
                    If (Me.StateFlags IsNot Nothing) Then
                        ThisStates = Me.StateFlags.Count
                    End If
                    If (OtherItem.StateFlags IsNot Nothing) Then
                        OtherStates = OtherItem.StateFlags.Count
                    End If

                    'Begin by verifying same count or else its different for sure
                    If (ThisStates <> OtherStates) Then
                        Difference = True
                    ElseIf (ThisStates > 0) Then
                        For i As Integer = 0 To (ThisStates - 1)
                            If Me.StateFlags(i) <> OtherItem.StateFlags(i) Then
                                Difference = True
                                Exit For
                            End If
                        Next
                    End If
                End If

                Return Not (Difference)
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function


    End Class

End Namespace
