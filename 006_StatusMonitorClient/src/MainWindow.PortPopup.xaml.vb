Partial Class MainWindow
    Inherits System.Windows.Window

#Region "Port Popup"

#End Region

#Region "Page 4bl - Used to be interactive monitor.xaml, now incorporated into the main page."

#End Region

End Class
