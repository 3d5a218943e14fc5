Imports MonitorGlobals
Imports StatusMonitor.Support
Imports StatusMonitor.Contracts


Partial Friend Class SettingsWindow

End Class
