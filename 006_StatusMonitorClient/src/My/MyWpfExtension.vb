Namespace My

    ''' <summary>
    ''' The My members a WPF project gets (MyType Custom): My.Application is the running WPF
    ''' Application, My.Computer the desktop computer.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyWpfExtension

        Private ReadOnly s_Computer As New Global.Microsoft.VisualBasic.Devices.Computer

        Friend ReadOnly Property Application() As Global.StatusMonitor.Client.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.StatusMonitor.Client.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer
            End Get
        End Property

    End Module

End Namespace
