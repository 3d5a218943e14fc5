Imports MonitorSupport
Imports System.ServiceModel
Imports MonitorGlobals
Imports System.Windows.Media.Animation

Partial Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

End Class
