' Holds a manual-reset flag and an ordered list of relay items. Clone copies each item through
' RelayItem.Clone, and Equals compares the flag and then the items pair by pair, in order.
' Validate makes sure the list exists and passes the ServerParams on to each non-null item.
Option Explicit On
Option Infer Off
Option Strict On

Imports StatusMonitor.Settings

Namespace Settings
    ''' <summary> Relay control parameters and identifiers </summary>
    Public Class RelaySettings
        Implements ICloneable

        Public Sub New()
            ' The list is created here, so Items is not null on a new instance even before
            ' Validate runs.
            m_Items = New List(Of RelayItem)
        End Sub

        ''' <summary> List of items requested for checking for change </summary>
        Private m_Items As List(Of RelayItem) = Nothing
        Public Property Items As List(Of StatusMonitor.Settings.RelayItem)
            Get
                Return m_Items
            End Get
            Set(ByVal value As List(Of StatusMonitor.Settings.RelayItem))
                ' Assigning Nothing empties the current list in place rather than storing null.
                ' Any other list is stored as given, so the caller and this object then share it.
                If value Is Nothing Then
                    m_Items.Clear()
                    Return
                End If
                m_Items = value
            End Set
        End Property

        ''' <summary> Enable the manual resets for relays </summary>
        Public Property ManualReset As Boolean = False

        Public ReadOnly Property CanDoManualReset() As Boolean
            Get
                Dim Result As Boolean = False
                ' Manual reset only counts when relays exist. For example, ManualReset True with
                ' an empty list gives False.
                If ManualReset Then
                    Result = HasRelays
                End If
                Return Result
            End Get
        End Property

        Public ReadOnly Property HasRelays() As Boolean
            Get
                Dim Result As Boolean = False
                ' Null entries count toward Count, so a list holding only Nothing still reports
                ' True.
                If m_Items IsNot Nothing AndAlso m_Items.Count > 0 Then
                    Result = True
                End If
                Return Result
            End Get
        End Property

#Region "ICloneable Support"

        ''' <summary> Copy the parameters to a new item </summary>
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary> Copy the parameters to a new item </summary>
        Public Function Clone() As RelaySettings
            Dim DstItem As New RelaySettings
            DstItem.ManualReset = ManualReset
            ' Null entries are kept as null in the copy, so positions stay aligned with the source
            ' for the index-based Equals.
            If HasRelays Then
                For Each SrcItem As RelayItem In Items
                    If SrcItem Is Nothing Then
                        DstItem.Items.Add(Nothing)
                    Else
                        Dim ItemClone As RelayItem = SrcItem.Clone
                        DstItem.Items.Add(ItemClone)
                    End If
                Next
            End If
            Return DstItem
        End Function

        ''' <summary> Compare for equality </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                Dim Result As Boolean = False
                Dim DstItem As RelaySettings = TryCast(obj, RelaySettings)
                If DstItem IsNot Nothing Then
                    ' The flag is checked first, then the count, and only then the items one by
                    ' one. An empty pair with the same flag counts as equal.
                    If ManualReset <> DstItem.ManualReset Then
                        Result = False
                    ElseIf Me.Items.Count <> DstItem.Items.Count Then
                        Result = False
                    ElseIf Me.Items.Count = 0 Then
                        Result = True
                    Else
                        Dim LastNdx As Integer = Me.Items.Count - 1
                        For Ndx As Integer = 0 To LastNdx
                            Dim RelayA As RelayItem = Me.Items(Ndx)
                            Dim RelayB As RelayItem = DstItem.Items(Ndx)
                            ' Object.Equals treats two null entries as equal and a null against a
                            ' non-null entry as unequal. Order matters, so lists [A,B] and [B,A]
                            ' differ.
                            If Not Object.Equals(RelayA, RelayB) Then
                                Result = False
                                Exit For
                            End If
                            ' Result becomes True only after the last pair passes, because a
                            ' failing pair exits the loop first.
                            If Ndx = LastNdx Then Result = True
                        Next Ndx
                    End If
                End If
                Return Result
            Catch ex As Exception
                ' Any exception raised while comparing is reported as not equal.
                Return False
            End Try
        End Function

#End Region

        Public Sub Validate(ByVal params As ServerParams)
            Try
                ' A missing list is replaced with an empty one. If an item's Validate throws, the
                ' error is traced and the remaining items are skipped.
                If m_Items Is Nothing Then
                    m_Items = New List(Of StatusMonitor.Settings.RelayItem)
                ElseIf m_Items.Count > 0 Then
                    For Each Item As RelayItem In m_Items
                        If Item IsNot Nothing Then Item.Validate(params)
                    Next
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

    End Class
End Namespace
