' Carries a pair of address strings, the previous one and the new one, both starting empty unless
' given to the constructor.
Namespace Settings

    Public Class NetworkAddressArgs

        Public Property OldAddress() As String = ""
        Public Property NewAddress() As String = ""

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(OldIP As String, NewIP As String)
            MyBase.New()
            Me.OldAddress = OldIP
            Me.NewAddress = NewIP
        End Sub

    End Class

End Namespace
