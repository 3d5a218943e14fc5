Imports System.Text
Imports StatusMonitor.Enums

Namespace DataItems
''' <summary>
''' One supervised input. Status is worked out from InputFlag and FailCount each time it is read and
''' is never stored.
''' </summary>
Public Class ExtSuperItem
  Inherits DetailsItem
  Implements ICloneable

  ''' <summary>Priority logic based on input flags</summary>
  Public Enum Flags
    NotUsed = 0
    Normal = 1
    Failure = 2
  End Enum

  ''' <summary>Display priority logic for consolidated server response</summary>
  Public Enum InputStates
    NotUsed = 0
    Normal = 1
    Failure = 2
    Intermittent = 3
    NotRecognized = 4
    ' The same values under the names the service uses
    Off = NotUsed
    Good = Normal
    Down = Failure
    Active = Intermittent
  End Enum

#Region "Public Properties"

  ''' <summary>Connector flag indicates current state</summary>
  Public Property InputFlag As Flags = Flags.NotUsed
  ''' <summary>Incremental count for failed comm attempts</summary>
  Public Property FailCount As Integer = 0
  ''' <summary>Syslog message based on current failure</summary>
  Public Property SyslogMsg As String = ""

  ''' <summary>Supervision text summary for GUI display</summary>
  Public ReadOnly Property DetailsMessage As String
    Get
      Dim Msg As StringBuilder
      Dim ShowOther As Boolean
      ' SyslogMsg is added only for failure, warning or unrecognized states. For example, Failure
      ' with "x" gives "Failure : Errors Detected - x". Any exception returns an empty string.
      Try
        Msg = New StringBuilder(300)
        Select Case Status
          Case InputStates.NotUsed
            Msg.Append("Disabled : Not Used for Supervision")
          Case InputStates.Normal
            Msg.Append("Normal : No Problems Detected")
          Case InputStates.Failure
            ShowOther = True
            Msg.Append("Failure : Errors Detected")
          Case InputStates.Intermittent
            ShowOther = True
            Msg.Append("Warning : Intermittent Failure")
          Case Else
            ShowOther = True
            Msg.Append("Unrecognized : Status (")
            ' Shows the raw flag number, because an unrecognized state has no text of its own.
            Msg.Append(CInt(InputFlag))
            Msg.Append(")")
        End Select
        If ShowOther AndAlso (Not String.IsNullOrWhiteSpace(SyslogMsg)) Then
          Msg.Append(" - ")
          Msg.Append(SyslogMsg)
        End If
        Return Msg.ToString
      Catch ex As Exception
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>Flag indicates item should show error status</summary>
  Public ReadOnly Property HasErrorStatus As Boolean
    Get
      Select Case Status
        Case InputStates.NotUsed, InputStates.Normal
          Return False
        Case Else
          Return True
      End Select
    End Get
  End Property

  ''' <summary>Sort priority state for failure processing</summary>
  Public ReadOnly Property Status As InputStates
    Get
      Select Case InputFlag
        Case Flags.NotUsed
          Return InputStates.NotUsed
        Case Flags.Failure
          Return InputStates.Failure
        Case Flags.Normal
          ' A Normal flag with earlier failed attempts is a warning. For example, FailCount 2
          ' gives Intermittent.
          If FailCount = 0 Then
            Return InputStates.Normal
          Else
            Return InputStates.Intermittent
          End If
        Case Else
          ' An enum accepts any integer, so flag values other than 0 to 2 end up here.
          Return InputStates.NotRecognized
      End Select
    End Get
  End Property

#End Region

#Region "Public Methods"

  Private Function ICloneableClone() As Object Implements ICloneable.Clone
    Return Clone()
  End Function
  Public Function Clone() As ExtSuperItem
    ' A shallow copy is enough because every field is a value type or a string.
    Return DirectCast(Me.MemberwiseClone(), ExtSuperItem)
  End Function

  ''' <summary>Compare all constant data settings between two objects</summary>
  ''' <param name="OtherItem">Object to be compared with current object</param>
  ''' <returns>TRUE=Settings match (exactly all values); FALSE=Difference present</returns>
  Public Function SettingsMatch(OtherItem As ExtSuperItem) As Boolean
    ' A Nothing item counts as a mismatch. StrComp treats Nothing and empty SyslogMsg as equal.
    Dim Known As Boolean
    Try
      '  Assume that things are mismatched, until we know different...
      Known = False
      If OtherItem Is Nothing Then
        Known = True
      ElseIf DisplayID <> OtherItem.DisplayID Then
        Known = True
      ElseIf InputFlag <> OtherItem.InputFlag Then
        Known = True
      ElseIf FailCount <> OtherItem.FailCount Then
        Known = True
      ElseIf StrComp(SyslogMsg, OtherItem.SyslogMsg) <> 0 Then
        Known = True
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
