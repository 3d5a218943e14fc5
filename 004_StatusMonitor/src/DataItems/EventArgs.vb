' Plain data carriers for events and results, made of public auto-properties with defaults, and
' most of the classes derive from EventArgs so they can be raised as event arguments. Classes that
' hold a list create an empty one in their constructor, so callers can add items without a null
' check. Properties of type ServerState or the Settings types stay Nothing until a caller assigns
' them.
Imports MonitorContracts

Namespace DataItems
    ''' <summary>
    ''' Outcome of one send attempt; SendResult starts False, so an instance whose result was never
    ''' set reads as a failure.
    ''' </summary>
    Public Class SendVAlertResult
        Inherits EventArgs

        'exposed data
        Public Property MessageID As String = ""
        Public Property ErrorMsg As String = ""
        Public Property SendResult As Boolean = False
        Public Property IsTestMessage As Boolean = False

        'construction
        Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' T must derive from TestBase, so the list can only hold test item types.
    ''' </summary>
    Public Class StateWithItems(Of T As TestBase)

        'exposed data
        Public Property Items As List(Of T) = Nothing
        ''' <summary>
        ''' Nothing until assigned, so readers must check it before use.
        ''' </summary>
        Public Property State As ServerState = Nothing

        'construction
        Sub New()
            Me.Items = New List(Of T)
        End Sub
    End Class

    Public Class TestMQTTEventArgs
        Inherits EventArgs

        'exposed data
        Public Property MessageID As String = ""
        Public Property TestVals As Settings.MQTTSettings = Nothing
    End Class

    Public Class TestVAlertEventArgs
        Inherits EventArgs

        'exposed data
        Public Property MessageID As String = ""
        Public Property TestVals As Settings.VAlertSettings = Nothing
    End Class

    Public Class PausedEventArgs
        Inherits EventArgs

        'exposed data
        Public Property Paused As Boolean = False

        'construction
        Sub New()
        End Sub

        ''' <summary>
        ''' Sets the flag in one step, so a handler gets a ready instance without setting
        ''' properties.
        ''' </summary>
        Sub New(ByVal PausedVal As Boolean)
            Me.Paused = PausedVal
        End Sub
    End Class

    Public Class RelayStateEventArgs
        Inherits EventArgs

        'exposed data
        Public Property RelayState As Boolean = False
        Public Property RelayManual As Boolean = False
        Public Property MustReset As Boolean = False

        'construction
        Sub New()
        End Sub

        ''' <summary>
        ''' The three values are assigned in order and any exception is only written to Trace; a
        ''' property not yet reached keeps its False default.
        ''' </summary>
        Sub New(ByVal StateVal As Boolean, ByVal ManualVal As Boolean, ByVal ResetVal As Boolean)
            Try
                Me.RelayState = StateVal
                Me.RelayManual = ManualVal
                Me.MustReset = ResetVal
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Unlike its siblings this class does not inherit EventArgs, so it cannot be passed where an
    ''' EventArgs is required.
    ''' </summary>
    Public Class TestItemEventArgs

        'exposed data
        Public Property ItemID As String = ""

        'construction
        Sub New()
        End Sub

        Sub New(ByVal IDVal As String)
            Me.ItemID = IDVal
        End Sub
    End Class

    ''' <summary>
    ''' Inherits Result, RequestID and State from StateResult and adds a list that the constructor
    ''' creates empty.
    ''' </summary>
    Public Class TestMultiResult
        Inherits StateResult

        'exposed data
        Public Property Items As List(Of ResultParams) = Nothing

        'construction
        Sub New()
            Me.Items = New List(Of ResultParams)
        End Sub
    End Class

    Public Class TestResultMultiArgs
        Inherits EventArgs

        'exposed data
        Public Property RequestID As String = ""
        Public Property State As ServerState = Nothing
        Public Property LiveTestResult As Boolean = False
        ''' <summary>
        ''' Replaced by an empty list in the constructor, so a newly built instance never holds
        ''' Nothing here.
        ''' </summary>
        Public Property ResultList As List(Of TestResultEventArgs) = Nothing

        'construction
        Sub New()
            Me.ResultList = New List(Of TestResultEventArgs)
        End Sub
    End Class

    ''' <summary>
    ''' Carries one result: Item, OldState and NotifyFailure come from TestResultEventArgs, and the
    ''' request fields match those of TestResultMultiArgs.
    ''' </summary>
    Public Class TestResultSingleArgs
        Inherits TestResultEventArgs

        'exposed data
        Public Property RequestID As String = ""
        Public Property State As ServerState = Nothing
        Public Property LiveTestResult As Boolean = False

        'construction
        Sub New()
            MyBase.New
        End Sub
    End Class

    Public Class TestResultEventArgs
        Inherits EventArgs

        'exposed data
        Public Property Item As TestServer = Nothing
        ''' <summary>
        ''' Has no initializer, so it starts at the enum's zero value until a caller sets it.
        ''' </summary>
        Public Property OldState As Enums.TestStates
        Public Property NotifyFailure As Boolean = False

        'construction
        Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as SendVAlertResult, with Result in place of SendResult and starting False.
    ''' </summary>
    Public Class SendMailResult
        Inherits EventArgs

        'exposed data
        Public Property MessageID As String = ""
        Public Property ErrorMsg As String = ""
        Public Property Result As Boolean = False
        Public Property IsTestMessage As Boolean = False

        'construction
        Sub New()
        End Sub
    End Class
End Namespace
