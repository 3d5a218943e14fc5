' Carries one log message as three values: severity, display style and text. The defaults are
' LogLevels.All, LogStyles.Normal and an empty string, so a message built with the parameterless
' constructor still has a usable, non-null Content.
Imports StatusMonitor.Enums

Public Class LogEventArgs

    Private _Severity As LogLevels = LogLevels.All
    Private _LogStyle As LogStyles = LogStyles.Normal
    Private _Content As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal SeverityVal As LogLevels, ByVal ContentStr As String)

        ' Delegates to the full constructor with the Normal style.
        Me.New(SeverityVal, LogStyles.Normal, ContentStr)
    End Sub

    Public Sub New(ByVal SeverityVal As LogLevels, ByVal StyleVal As LogStyles, ByVal ContentStr As String)
        Me.Severity = SeverityVal
        Me.LogStyle = StyleVal
        ' Null, empty or whitespace-only text is skipped, so Content keeps its empty-string
        ' default and never becomes Nothing here.
        If Not String.IsNullOrWhiteSpace(ContentStr) Then
            Me.Content = ContentStr
        End If

    End Sub


    Public Property Severity() As LogLevels
        Get
            Return Me._Severity
        End Get
        Set(ByVal Value As LogLevels)
            Me._Severity = Value
        End Set
    End Property

    Public Property LogStyle() As LogStyles
        Get
            Return Me._LogStyle
        End Get
        Set(ByVal Value As LogStyles)
            Me._LogStyle = Value
        End Set
    End Property

    Public Property Content() As String
        Get
            Return Me._Content
        End Get
        Set(ByVal Value As String)
            Me._Content = Value
        End Set
    End Property


End Class
