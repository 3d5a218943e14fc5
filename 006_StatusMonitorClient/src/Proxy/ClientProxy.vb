' Attaches three custom headers to each outgoing WCF request from an endpoint that carries
' ClientMsgBehavior. ClientHeaders holds the values as shared properties, and ClientMsgBehavior
' registers ClientMsgInspector on the endpoint's client runtime. The inspector reads the shared
' values at send time, so a change takes effect on the next request.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Channels
Imports StatusMonitor

Namespace Proxy
''' <summary>
''' Shared by all proxies in the process; PasswordManager.ExpireNow clears AccessToken here.
''' </summary>
Friend Class ClientHeaders

    Public Shared Property ClientID As String = ""
    Public Shared Property SystemID As String = ""
    Public Shared Property AccessToken As String = ""

End Class

Friend Class ClientMsgBehavior
    Implements IEndpointBehavior

    ''' <summary>
    ''' Only ApplyClientBehavior does any work; the other members are required by IEndpointBehavior
    ''' and left empty.
    ''' </summary>
    Public Sub AddBindingParameters(ByVal endpoint As ServiceEndpoint, ByVal bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters

    End Sub

    Public Sub ApplyClientBehavior(ByVal endpoint As ServiceEndpoint, ByVal clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior

        clientRuntime.MessageInspectors.Add(New ClientMsgInspector)

    End Sub

    Public Sub ApplyDispatchBehavior(ByVal endpoint As ServiceEndpoint, ByVal endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior

    End Sub

    Public Sub Validate(ByVal endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate

    End Sub

End Class

Friend Class ClientMsgInspector
    Implements IClientMessageInspector

    Public Sub AfterReceiveReply(ByRef reply As System.ServiceModel.Channels.Message, ByVal correlationState As Object) Implements IClientMessageInspector.AfterReceiveReply

    End Sub

    ''' <summary>
    ''' Each value is wrapped as a string MessageHeader, then turned into an untyped header with a
    ''' name and a common namespace; empty values are still sent.
    ''' </summary>
    Public Function BeforeSendRequest(ByRef request As System.ServiceModel.Channels.Message, ByVal channel As System.ServiceModel.IClientChannel) As Object Implements IClientMessageInspector.BeforeSendRequest

        'Set the custom request headers to pass the Monitor security checks
        Dim hdr As MessageHeader(Of String)
        Dim hdrUntyped As Channels.MessageHeader

        hdr = New MessageHeader(Of String)(ClientHeaders.ClientID)
        hdrUntyped = hdr.GetUntypedHeader("ClientID", "Nortavio.VIPStatusMonitor")
        request.Headers.Add(hdrUntyped)

        hdr = New MessageHeader(Of String)(ClientHeaders.AccessToken)
        hdrUntyped = hdr.GetUntypedHeader("AccessToken", "Nortavio.VIPStatusMonitor")
        request.Headers.Add(hdrUntyped)

        hdr = New MessageHeader(Of String)(ClientHeaders.SystemID)
        ' The SystemID value goes out under the header name MonitorSystemID.
        hdrUntyped = hdr.GetUntypedHeader("MonitorSystemID", "Nortavio.VIPStatusMonitor")
        request.Headers.Add(hdrUntyped)

        ' No correlation state is needed, so AfterReceiveReply receives Nothing.
        Return Nothing

    End Function

End Class

End Namespace
