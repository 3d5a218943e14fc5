''' <summary>
''' Shows the application's title and version from its assembly information once the window loads.
''' </summary>
Friend Class AboutWindow

    Private Sub AboutWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtTitle.Text = My.Application.Info.Title
        txtVersion.Text = "Version " & My.Application.Info.Version.ToString
    End Sub

End Class
