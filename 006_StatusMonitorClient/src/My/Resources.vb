Imports System.Runtime.CompilerServices

Namespace My.Resources

    ''' <summary>
    ''' The tray icons, embedded from My/Icons (blank placeholders: put the real icons there under
    ''' the same names).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        ''' <summary>
        ''' The resource name comes from the calling property through CallerMemberName, so each icon
        ''' property needs no argument and its name must match the embedded file's name.
        ''' </summary>
        Private Function LoadIcon(<CallerMemberName> Optional Name As String = "") As Global.System.Drawing.Icon
            ' The manifest resource is looked up as the member name plus ".ico", so renaming a
            ' property or its icon file without renaming the other breaks the lookup.
            Using Stream As Global.System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream(Name & ".ico")
                ' Each call builds a new Icon from the stream, so callers get a fresh object every
                ' time rather than a shared cached one.
                Return New Global.System.Drawing.Icon(Stream)
            End Using
        End Function

        ''' <summary>
        ''' Calls LoadIcon with no argument, so the compiler passes "IconNormal" and the stream
        ''' "IconNormal.ico" is loaded.
        ''' </summary>
        Friend ReadOnly Property IconNormal As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        ''' <summary>
        ''' Each Paused property follows the same pattern, loading for example
        ''' "IconNormalPaused.ico".
        ''' </summary>
        Friend ReadOnly Property IconNormalPaused As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        Friend ReadOnly Property IconWarning As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        Friend ReadOnly Property IconWarningPaused As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        Friend ReadOnly Property IconFailure As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        Friend ReadOnly Property IconFailurePaused As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        Friend ReadOnly Property IconAlarm As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        Friend ReadOnly Property IconAlarmPaused As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        ''' <summary>
        ''' Here the caller name gives "IconDisabled.ico".
        ''' </summary>
        Friend ReadOnly Property IconDisabled As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        Friend ReadOnly Property IconDisabledPaused As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        Friend ReadOnly Property IconUnknown As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

        ''' <summary>
        ''' The last of the icon properties, resolving to "IconUnknownPaused.ico".
        ''' </summary>
        Friend ReadOnly Property IconUnknownPaused As Global.System.Drawing.Icon
            Get
                Return LoadIcon()
            End Get
        End Property

    End Module

End Namespace
