' Orders test items for sorting with Nothing placed last. When UseSubnet is set and both items are
' TestClient, it compares their Subnet values with m_IPSorter first, and falls back to the base
' ordering on a tie or for other types. An exception is swallowed and whatever value was computed
' so far is returned.
Imports StatusMonitor.DataItems

Namespace Support
Public Class TestClientSorter
    Inherits TestBaseSorter
    Private _UseSubnet As Boolean = False

    Public Property UseSubnet() As Boolean
        Get
            Return Me._UseSubnet
        End Get
        Set(ByVal Value As Boolean)
            Me._UseSubnet = Value
        End Set
    End Property

    Public Overrides Function Compare(ByVal x As TestBase, ByVal y As TestBase) As Integer
        Dim retVal As Integer
        Try
            retVal = 0

            If (x Is Nothing) And (y Is Nothing) Then
                retVal = 0

            ElseIf (x Is Nothing) Then
                ' Returning 1 sorts a Nothing x after a non-null y.
                retVal = 1

            ElseIf (y Is Nothing) Then
                retVal = -1

            Else
                If (Me.UseSubnet) AndAlso ((TypeOf x Is TestClient) And (TypeOf y Is TestClient)) Then
                    Dim cx As TestClient = x
                    Dim cy As TestClient = y
                    retVal = m_IPSorter.Compare(cx.Subnet, cy.Subnet)
                End If

                ' Equal subnets, or items that are not both clients, are ordered by the base
                ' comparison.
                If retVal = 0 Then
                    retVal = MyBase.Compare(x, y)
                End If
            End If
        Catch ex As Exception
        End Try
        Return retVal
    End Function

End Class
End Namespace
