Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Class SettingsWindow
    Inherits Window
    Implements IComponentConnector

End Class
