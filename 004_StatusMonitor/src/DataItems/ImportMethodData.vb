' Links a device type to a test method and a major/minor version; DevType defaults to -1.
Imports StatusMonitor.Enums

Namespace DataItems
Public Class ImportMethodData
  Public Property DevType As Integer = -1
  Public Property TestMethod As TestMethods = TestMethods.NotUsed
  Public Property VersMajor As Integer = 0
  Public Property VersMinor As Integer = 0
End Class
End Namespace
