Namespace DataItems
''' <summary>
''' SendResult starts False, so a result counts as not sent until it is set. ErrorMsg is set
''' separately from SendResult.
''' </summary>
Public Class SendMQTTResult
  Inherits EventArgs

  ''' <summary>
  ''' Identifier for last sent message
  ''' </summary>
  Public Property MessageID As String = ""
  ''' <summary>
  ''' Non-blank text means an error occurred
  ''' </summary>
  Public Property ErrorMsg As String = ""
  ''' <summary>
  ''' Returns True if the message was sent without problems
  ''' </summary>
  Public Property SendResult As Boolean = False
  ''' <summary>
  ''' Returns True if the message is a test message and should be put at the TOP of the order of events
  ''' </summary>
  Public Property IsTestMessage() As Boolean = False

End Class
End Namespace
