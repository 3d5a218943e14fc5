''' <summary>
''' Fault types carrying only message text, which both pass unchanged to MonitorException.
''' </summary>
<System.Runtime.Serialization.DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class ServiceDeniedException
   Inherits MonitorException

   ''' <summary>
   ''' As the only declared constructor, it removes the implicit parameterless one, so callers must
   ''' supply a message.
   ''' </summary>
   Public Sub New(ByVal msgStr As String)
      MyBase.New(msgStr)
   End Sub
End Class

''' <summary>
''' Uses the same contract namespace as ServiceDeniedException, so the serialized names of these
''' faults are qualified alike.
''' </summary>
<System.Runtime.Serialization.DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class SystemMatchException
   Inherits MonitorException

   Public Sub New(msgStr As String)
      MyBase.New(msgStr)
   End Sub
End Class

<System.Runtime.Serialization.DataContract(Namespace:="Nortavio/StatusMonitor")>
Public Class CallbackChannelException
   Inherits MonitorException

   ''' <summary>
   ''' Adds no state beyond the message.
   ''' </summary>
   Public Sub New(msgStr As String)
      MyBase.New(msgStr)
   End Sub
End Class
