' Describes the reporting device inside a status packet. Every text field defaults to empty,
' except the device type, which defaults to "VSM".
Namespace JSON

    Friend Class Reporter
        Implements ICloneable

        Public Sub New()
            areaid = ""
            uniqid = ""
            devtype = "VSM"
            ip = ""
            name = ""
            status = ""
        End Sub

        Public Property areaid As String
        Public Property uniqid As String
        Public Property devtype As String
        Public Property ip As String
        Public Property name As String
        Public Property status As String

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' MemberwiseClone makes a shallow copy, so changing a property on the copy leaves the
        ''' original unchanged.
        ''' </summary>
        Public Function Clone() As Reporter
            Return CType(Me.MemberwiseClone, Reporter)
        End Function

    End Class

End Namespace
