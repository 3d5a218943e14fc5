Imports System.Text
Imports StatusMonitor.Enums

Namespace DataItems
''' <summary>
''' Consolidated response with one ExtSuperItem per input, matched to other responses by list
''' position.
''' </summary>
Public Class ExtSuperResponse
  Implements ICloneable

#Region "Public Declarations"

  Private m_Items As List(Of ExtSuperItem) = Nothing

#End Region

#Region "Constructors"

  Public Sub New()
    Try
      m_Items = New List(Of ExtSuperItem)
    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try
  End Sub
  Public Sub New(ItemList As List(Of ExtSuperItem))
    Try
      If (ItemList Is Nothing) Then
        m_Items = New List(Of ExtSuperItem)
      Else
        ' The given list is kept by reference, not copied, so later changes made by the caller
        ' show up here.
        m_Items = ItemList
      End If
    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
    End Try
  End Sub

#End Region

#Region "Properties"

  Public Property Items As List(Of ExtSuperItem)
    Get
      Return m_Items
    End Get
    Set
      ' As of 11/23/2016, we are no longer allowing NULL array objects here...
      ' This may need to be revisited based on functionality of the supervision glue.
      '   - We are experiencing "side effects" that require this definition...
      If Value Is Nothing Then
        ' Nothing empties the current list in place. Any other holder of that same list sees it
        ' cleared too.
        m_Items.Clear()
      Else
        m_Items = Value
      End If
    End Set
  End Property

  ''' <summary>Detailed debug reporting for all input items</summary>
  Public ReadOnly Property FullDetails As String
    Get
      Dim Msg As StringBuilder
      Dim One As ExtSuperItem
      Dim TextVal As String
      Try
        Msg = New StringBuilder(500)
        If (m_Items IsNot Nothing) AndAlso (m_Items.Count > 0) Then
          For Each One In m_Items
            TextVal = One.DetailsMessage
            ' A line break goes before every entry except the first. For example: tab, then "Input
            ' 3 : Normal : No Problems Detected - (0 failures)".
            If (Msg.Length > 0) Then Msg.Append(vbCrLf)
            Msg.Append(vbTab)
            Msg.Append("Input ")
            Msg.Append(One.DisplayID)
            Msg.Append(" : ")
            Msg.Append(TextVal)
            Msg.Append(" - (")
            Msg.Append(One.FailCount)
            Msg.Append(" failures)")
          Next
        End If
        Return Msg.ToString
      Catch ex As Exception
        Return ""
      End Try
    End Get
  End Property

#End Region

#Region "Public Methods"

  Private Function ICloneableClone() As Object Implements ICloneable.Clone
    Return Clone()
  End Function
  Public Function Clone() As ExtSuperResponse
    Dim Result As ExtSuperResponse
    Dim One, Two As ExtSuperItem
    ' Each item is copied. Nothing entries are kept so that indexes still line up with the source
    ' list.
    Result = New ExtSuperResponse
    For Each One In m_Items
      If One Is Nothing Then
        Result.Items.Add(Nothing)
      Else
        Two = One.Clone
        Result.Items.Add(Two)
      End If
    Next
    Return Result
  End Function

  ''' <summary>
  ''' Analyze the data object to determine if any NEW error condition is present.
  ''' </summary>
  ''' <param name="OldObj">Source object with most recent information.</param>
  ''' <returns>True=New Error Detected; False=No New Error Detected</returns>
  Public Function NewErrorDetected(OldObj As ExtSuperResponse) As Boolean
    ' OldTot stays 0 when there is no old object, so every error in the new list then counts as
    ' new.
    Dim Index, OldTot As Integer
    Dim NewSts, OldSts As ExtSuperItem.InputStates
    Dim NewCount, OldCount As Integer
    Dim Result As Boolean
    Try
      ' 10/30/2016 Brought code forward from STATUS_ENG.vb...
      Result = False
      ' Only items now in error are checked. An error is new if its state differs from the old
      ' item at the same index, or if its FailCount rose. For example, Intermittent going from 2
      ' to 3 failures is new, but going from 3 to 1 is not. A Nothing entry throws, and the result
      ' so far is returned.
      If (m_Items IsNot Nothing) AndAlso (m_Items.Count > 0) Then
        ' We got a new response object, so see if we need to report other than "Normal"
        If (OldObj IsNot Nothing) AndAlso (OldObj.Items IsNot Nothing) Then OldTot = OldObj.Items.Count
        For Index = 0 To m_Items.Count - 1
          ' Get an initial value, then modify it if we find good info...
          If m_Items(Index).HasErrorStatus Then
            NewSts = m_Items(Index).Status
            NewCount = m_Items(Index).FailCount
            If (OldTot > 0) And (Index < OldTot) Then
              OldSts = OldObj.Items(Index).Status
              OldCount = OldObj.Items(Index).FailCount
            Else
              ' Positions beyond the old list are compared against NotUsed with zero failures.
              OldSts = ExtSuperItem.InputStates.NotUsed
              OldCount = 0
            End If
            ' Evaluate whether we have a change to report or not...
            If (NewSts <> OldSts) Then
              Result = True
              Exit For
            ElseIf (NewCount > OldCount) Then
              Result = True
              Exit For
            End If
          End If
        Next
      End If
      ' Return a final evaluation...
      Return Result
    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return Result
    End Try
  End Function

  ''' <summary>Compare all constant data settings between two objects</summary>
  ''' <param name="OtherObj">Object to be compared with current object</param>
  ''' <returns>TRUE=Settings match (exactly all values); FALSE=Difference present</returns>
  Public Function SettingsMatch(OtherObj As ExtSuperResponse) As Boolean
    ' Both lists must have the same length and match item by item in order. A Nothing item or a
    ' Nothing OtherObj.Items throws and returns False.
    Dim n As Integer
    Dim Known As Boolean
    Try
      '  Assume that things are mismatched, until we know different...
      Known = False
      If OtherObj Is Nothing Then
        Known = True
      ElseIf (m_Items.Count <> OtherObj.Items.Count) Then
        Known = True
      ElseIf (m_Items.Count > 0) Then
        For n = 0 To m_Items.Count - 1
          If Not m_Items(n).SettingsMatch(OtherObj.Items(n)) Then
            Known = True
            Exit For
          End If
        Next
      End If
      Return (Not Known)
    Catch ex As Exception
      Trace.WriteLine(ex.ToString)
      Return False
    End Try
  End Function

#End Region

End Class
End Namespace
