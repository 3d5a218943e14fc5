Namespace DataItems
'/// <summary>Class used to transmit a test state change notification for a specific (generic) item type</summary>
Public Class TestStateResult(Of T As TestBase)
    Inherits StateResult

    '/// <summary>Test item whose state has changed</summary>
    Private _Item As T
    ''' <summary>
    ''' T is limited to TestBase subclasses. Item stays Nothing until it is assigned.
    ''' </summary>
    Public Property Item() As T
        Get
            Return _Item
        End Get
        Set(ByVal value As T)
            _Item = value
        End Set
    End Property

    '/// <summary>Default class constructor</summary>
    Public Sub New()
        Item = Nothing
    End Sub

End Class
End Namespace
