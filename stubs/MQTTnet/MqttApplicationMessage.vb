' Stand-in for MQTTnet 3, written for this project from the calls in MQTTManager.vb: only the
' members it uses. Application messages, their builder, the factory and the QoS levels.
Imports System.Text
Imports MQTTnet.Client
Imports MQTTnet.Protocol

Namespace MQTTnet.Protocol
    Public Enum MqttQualityOfServiceLevel
        AtMostOnce = 0
        AtLeastOnce = 1
        ExactlyOnce = 2
    End Enum
End Namespace

Namespace MQTTnet
    Public Class MqttApplicationMessage
        Friend Property Topic As String = ""
        Friend Property Payload As Byte() = New Byte() {}
        Friend Property QualityOfServiceLevel As MqttQualityOfServiceLevel
    End Class

    Public Class MqttApplicationMessageBuilder
        Private ReadOnly m_Message As New MqttApplicationMessage

        Public Function WithTopic(Topic As String) As MqttApplicationMessageBuilder
            m_Message.Topic = Topic
            Return Me
        End Function
        Public Function WithPayload(Payload As String) As MqttApplicationMessageBuilder
            m_Message.Payload = Encoding.UTF8.GetBytes(Payload)
            Return Me
        End Function
        Public Function WithQualityOfServiceLevel(Level As MqttQualityOfServiceLevel) As MqttApplicationMessageBuilder
            m_Message.QualityOfServiceLevel = Level
            Return Me
        End Function
        ''' <summary>
        ''' Returns the builder's single message, so later With calls alter one already built;
        ''' MQTTnet's Build makes a new message each time.
        ''' </summary>
        Public Function Build() As MqttApplicationMessage
            Return m_Message
        End Function
    End Class

    Public Class MqttFactory
        Public Function CreateMqttClient() As IMqttClient
            Return New MqttClient
        End Function
    End Class
End Namespace
