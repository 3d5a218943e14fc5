' Holds the selected network interface ID, with equality, cloning and a Validate step that does
' nothing; the ID starts as an empty string rather than Nothing.
Namespace Settings

    Public Class NetworkSettings : Implements ICloneable

        Public Sub New()
            Me.InterfaceID = ""
        End Sub

        Public Property InterfaceID() As String

        ''' <summary>
        ''' Equal only when the InterfaceID strings match; any other type or Nothing gives False.
        ''' </summary>
        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            Dim bRtn As Boolean
            Try
                bRtn = False
                Dim pn As NetworkSettings = TryCast(obj, NetworkSettings)
                If pn IsNot Nothing Then
                    If Me.InterfaceID <> pn.InterfaceID Then
                        bRtn = False
                    Else
                        bRtn = True
                    End If
                End If
            Catch ex As Exception
                bRtn = False
            End Try
            Return bRtn
        End Function

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
        Public Function Clone() As NetworkSettings
            Return CType(MemberwiseClone(), NetworkSettings)
        End Function

        ''' <summary>
        ''' Has no checks, so InterfaceID is never changed here.
        ''' </summary>
        Public Sub Validate()
            '   Really don't have any checks to run right now. 
        End Sub

    End Class

End Namespace
