' Holds one item's test outcome: its identifier, the test method used, the result, a flag to force
' notification, and fire panel parameters that no constructor sets.
Imports StatusMonitor.Enums

Namespace DataItems
Public Class BaseTestResult
  Public Property ItemID As String = ""
  Public Property ForceNotify As Boolean
  Public Property TestMethod As TestMethods = TestMethods.NotUsed
  Public Property Result As TestResults = TestResults.Unknown
  Public Property FirePanelParams As FirePanelData ' Display label and server definition 12/11/2017

  Public Sub New()
  End Sub
  ''' <summary>
  ''' Each overload writes the backing fields directly, and any value not passed keeps its default.
  ''' For example, New(ID) leaves TestMethod NotUsed, Result Unknown and ForceNotify False.
  ''' </summary>
  Public Sub New(IDVal As String)
    _ItemID = IDVal
  End Sub
  Public Sub New(IDVal As String, MethodVal As TestMethods)
    _ItemID = IDVal
    _TestMethod = MethodVal
  End Sub
  Public Sub New(IDVal As String, MethodVal As TestMethods, ResultVal As TestResults)
    _ItemID = IDVal
    _TestMethod = MethodVal
    _Result = ResultVal
  End Sub
  Public Sub New(IDVal As String, MethodVal As TestMethods, ResultVal As TestResults, ForceVal As Boolean)
    _ItemID = IDVal
    _TestMethod = MethodVal
    _Result = ResultVal
    _ForceNotify = ForceVal
  End Sub

End Class
End Namespace
