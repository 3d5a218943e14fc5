' Orders TestMethods values alphabetically by their TestMethodDesc text, compared
' case-insensitively, rather than by their numeric value. Identical values return 0 without a
' lookup, and any exception also yields 0.
Imports System.Collections.Generic
Imports StatusMonitor.Converters.ValueConverters

Namespace Support
Public Class TestMethodSorter
    Inherits Comparer(Of Enums.TestMethods)


    Public Overrides Function Compare(ByVal x As Enums.TestMethods, ByVal y As Enums.TestMethods) As Integer
        Dim retVal As Integer
        Try
            If x = y Then
                retVal = 0
            Else
                Dim xDesc As String = TestMethodDesc(x)
                Dim yDesc As String = TestMethodDesc(y)
                retVal = StrComp(xDesc, yDesc, CompareMethod.Text)
            End If

        Catch ex As Exception

        End Try
        Return retVal
    End Function


End Class
End Namespace
