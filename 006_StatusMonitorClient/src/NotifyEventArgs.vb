' Event data carrying a list of TestClient items, empty by default.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports StatusMonitor.DataItems

Friend Class NotifyEventArgs
    Inherits EventArgs

    Public Property Items As New List(Of TestClient)

End Class
