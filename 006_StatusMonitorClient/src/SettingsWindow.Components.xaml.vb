Imports System.Windows
Imports System.Windows.Controls

Partial Class SettingsWindow
    Inherits Window

#Region "Components"

#End Region
End Class
