' Gives every WPF window help support: InitializeHelp binds ApplicationCommands.Help to
' LaunchHelp, which opens the PDF guide kept in the application's directory.
Imports System.Windows
Imports System.Windows.Input

Friend Class HelpManager

    Private Const HELP_FILE As String = "VSM_User_Guide.pdf"

    Public Shared Sub InitializeHelp()

        Try

            'add to static window object (invoked via the Help toolbutton)
            Dim cmdHelpBinding As New CommandBinding(ApplicationCommands.Help, Sub(obj As Object, e As ExecutedRoutedEventArgs) LaunchHelp())
            ' Class-level registration covers every Window instance, so one call at startup is
            ' enough.
            CommandManager.RegisterClassCommandBinding(GetType(Window), cmdHelpBinding)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub


    Public Shared Function LaunchHelp() As Boolean
        Dim blnReturn As Boolean

        Try

            Dim strFilePath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, HELP_FILE)
            ' A missing guide returns False without raising an error.
            If IO.File.Exists(strFilePath) Then
                Process.Start(strFilePath)
                blnReturn = True
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return blnReturn
    End Function

End Class
