' Tracks which configured WCF client endpoint a proxy session uses, and lets a caller await a
' synch request made through a ClientProxy. SessionInfo is either local (endpoint name only) or
' remote. A remote session copies a net.tcp address from the client section of the configuration
' and swaps in a caller-supplied host and port. SynchSupport subscribes to the proxy's
' SynchRequestDone event and keeps the ProxySynchArgs returned by the proxy's RequestSynch. It
' then waits on a ManualResetEvent that its handler sets, so the request, handler and wait share
' m_SynchArgs and the event.
Imports System.ServiceModel
Imports System.Threading
Imports MonitorContracts
Imports StatusMonitor.Synchronization
Imports StatusMonitor.Synchronization.Contracts

Namespace Proxy
#Region "Internal Classes"
    Friend Class SessionInfo
        'properties...
        Public Property WinAccount As System.Net.NetworkCredential
        Public ReadOnly Property EndpointName As String
            Get
                Return m_EndpointName
            End Get
        End Property
        Public ReadOnly Property IsRemote As Boolean
            Get
                Return m_IsRemote
            End Get
        End Property
        Public ReadOnly Property RemoteAddress As EndpointAddress
            Get
                Return m_RemoteAddress
            End Get
        End Property
        Public ReadOnly Property RemoteHost As String
            Get
                Dim sReturn As String
                ' Local sessions, and remote ones with no address yet, report an empty host.
                If (m_IsRemote And m_RemoteAddress IsNot Nothing) Then
                    sReturn = m_RemoteAddress.Uri.Host
                Else
                    sReturn = ""
                End If
                Return sReturn
            End Get
        End Property
        Public ReadOnly Property RemotePort As Integer
            Get
                Dim iReturn As Integer
                ' Mirrors RemoteHost: local or unset sessions report port 0 rather than a real
                ' port.
                If (m_IsRemote And m_RemoteAddress IsNot Nothing) Then
                    iReturn = m_RemoteAddress.Uri.Port
                Else
                    iReturn = 0
                End If
                Return iReturn
            End Get
        End Property
        'methods
        Public Sub New()
            m_EndpointName = ""
            m_IsRemote = False
            m_RemoteAddress = Nothing
            WinAccount = Nothing
        End Sub
        Public Function CloneWinAccount() As System.Net.NetworkCredential
            'returns a copy of the initialization winAccount if it exists
            If WinAccount Is Nothing Then
                Return Nothing
            Else
                ' Returns a new credential built from the user name, password and domain, so
                ' changes to the copy leave WinAccount untouched.
                Return New System.Net.NetworkCredential(WinAccount.UserName, WinAccount.Password, WinAccount.Domain)
            End If
        End Function
        Public Shared Function GetDefaultRemotePort(ByVal Name As String) As Integer
            'use to get the port from the proxy config file
            ' returns zero if unable to read the config file or find the requested endpoint name
            Dim iReturn As Integer = 0
            ' The first endpoint in the client section whose name matches wins. A blank name, no
            ' match, or any exception while reading the section all leave the result at 0.
            Try
                If Not String.IsNullOrWhiteSpace(Name) Then
                    Dim oClientSector As System.ServiceModel.Configuration.ClientSection
                    oClientSector = System.Configuration.ConfigurationManager.GetSection("system.serviceModel/client")
                    For Each myEndpoint In oClientSector.Endpoints
                        If myEndpoint.Name = Name Then
                            iReturn = myEndpoint.Address.Port
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return iReturn
        End Function
        ''' <summary>
        ''' TypeOf also accepts types derived from NetNamedPipeBinding; Nothing and every other
        ''' binding give False.
        ''' </summary>
        Public Shared Function IsValidLocalBinding(ByVal bind As Channels.Binding) As Boolean
            Dim bReturn As Boolean
            Try
                If bind IsNot Nothing AndAlso TypeOf bind Is System.ServiceModel.NetNamedPipeBinding Then
                    bReturn = True
                Else
                    'must be null or a binding we don't support
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return bReturn
        End Function
        ''' <summary>
        ''' Same rule as IsValidLocalBinding but for NetTcpBinding, the binding that
        ''' SetRemoteEndpoint's net.tcp addresses are built for.
        ''' </summary>
        Public Shared Function IsValidRemoteBinding(ByVal bind As Channels.Binding) As Boolean
            Dim bReturn As Boolean
            Try
                If bind IsNot Nothing AndAlso TypeOf bind Is System.ServiceModel.NetTcpBinding Then
                    bReturn = True
                Else
                    'must be null or a binding we don't support
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return bReturn
        End Function
        Public Function SetLocalEndpoint(ByVal Name As String) As Boolean
            Try
                ' Clearing the address makes RemoteHost and RemotePort fall back to "" and 0. The
                ' name is stored without any check.
                m_IsRemote = False
                m_EndpointName = Name
                m_RemoteAddress = Nothing
                Return True
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function
        Public Function SetRemoteEndpoint(ByVal Name As String, ByVal Host As String, ByVal Port As Integer) As Boolean
            Const STR_StartCompare As String = "net.tcp://"
            Const STR_Delimiter As String = ":"
            Const STR_EndCompare As String = "/"
            Dim bReturn As Boolean
            Dim sStartCurrent As String
            Dim sStartNew As String
            Dim sEndCurrent As String
            Dim sReplaceWith As String
            Try
                ' A blank name or host, or a port of 0 or less, returns False without reading the
                ' configuration.
                If Not String.IsNullOrWhiteSpace(Name) AndAlso
                    (Not String.IsNullOrWhiteSpace(Host) And Port > 0) Then
                    ' this section will assume that the ports, Address, binding etc are all correct for remote sessions
                    ' the only thing we are changing is the host. 
                    Dim oClientSector As System.ServiceModel.Configuration.ClientSection
                    oClientSector = System.Configuration.ConfigurationManager.GetSection("system.serviceModel/client")
                    For Each myEndpoint As System.ServiceModel.Configuration.ChannelEndpointElement In oClientSector.Endpoints
                        If myEndpoint.Name = Name Then
                            ' we are getting a match here
                            ' a couple of quick notes... the use of string functions 
                            ' the use of byte/char issues, etc. etc. can cause problems in some
                            ' cases, these rules will have to be clarified in the future
                            sStartCurrent = myEndpoint.Address.GetComponents(System.UriComponents.Scheme Or System.UriComponents.StrongAuthority Or System.UriComponents.PathAndQuery Or System.UriComponents.Fragment, System.UriFormat.UriEscaped)
                            sStartNew = STR_StartCompare & myEndpoint.Address.Host & STR_Delimiter & myEndpoint.Address.Port & STR_EndCompare
                            ' If the configured address does not start with the rebuilt net.tcp
                            ' prefix, the method returns False and the session state is left
                            ' unchanged.
                            If Not sStartCurrent.StartsWith(sStartNew) Then
                                Exit For
                            Else
                                sEndCurrent = STR_StartCompare & Host & STR_Delimiter & Port & STR_EndCompare
                                ' now assign the host name to the new endpoint and set the status
                                sReplaceWith = sStartCurrent.Replace(sStartNew, sEndCurrent)
                                ' The session fields change only on this success path, so a failed
                                ' call keeps any earlier local or remote setting.
                                m_RemoteAddress = New EndpointAddress(sReplaceWith)
                                m_EndpointName = Name
                                m_IsRemote = True
                                bReturn = True
                                Exit For
                            End If
                        End If
                    Next myEndpoint
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
            Return bReturn
        End Function
        'private stuff
        Private m_EndpointName As String
        Private m_IsRemote As Boolean
        Private m_RemoteAddress As EndpointAddress
    End Class
    Friend Class SynchSupport
        Implements IDisposable
        'private data...
        Private m_Disposed As Boolean
        Private m_Proxy As ClientProxy
        ''' <summary>
        ''' Set from the proxy's RequestSynch return value. While it is Nothing, the handler ignores
        ''' every event.
        ''' </summary>
        Private m_SynchArgs As ProxySynchArgs
        ''' <summary>
        ''' Signalled by HandleSynchRequestDone and awaited by RequestSynch; reset at the start of
        ''' each request.
        ''' </summary>
        Private m_SynchDone As ManualResetEvent
        Public Sub New(ProxyObj As ClientProxy)
            m_Proxy = ProxyObj
            m_SynchDone = New ManualResetEvent(False)
        End Sub
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            Try
                ' The flag makes repeated Dispose calls harmless; the event is released only on
                ' the first explicit dispose.
                If Not m_Disposed Then
                    m_Disposed = True
                    If disposing Then
                        If m_SynchDone IsNot Nothing Then
                            m_SynchDone.Dispose()
                            m_SynchDone = Nothing
                        End If
                    End If
                End If
            Catch ex As Exception
                'do nothing
            End Try
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                Dispose(True)
                GC.SuppressFinalize(Me)
            Catch ex As Exception
                'do nothing
            End Try
        End Sub
        Private Sub HandleSynchRequestDone(ByVal sender As Object, ByVal e As ProxySynchArgs)
            Try
                ' Events for invalid requests, or arriving before m_SynchArgs is assigned, are
                ' dropped, leaving the wait to time out unless a later event qualifies.
                If m_SynchArgs IsNot Nothing AndAlso e.ValidRequest Then
                    If m_SynchArgs.RequestID = e.RequestID Then
                        'this is the one we were waiting for
                        m_SynchArgs.SynchResult = e.SynchResult
                        m_SynchDone.Set()
                    ElseIf e.SynchResult AndAlso e.RequestTime >= m_SynchArgs.RequestTime Then
                        'this also could be ok...
                        m_SynchArgs.SynchResult = e.SynchResult
                        m_SynchDone.Set()
                    End If
                End If
            Catch ex As Exception
                ' do nothing
            End Try
        End Sub
#Region "Asynch Support"
        Public Async Function RequestSynch(ByVal IsRequired As Boolean, Optional ByVal Timeout As Integer = 0) As Task(Of Boolean)
            Dim bComplete As Boolean
            Dim bReturn As Boolean
            If m_Proxy IsNot Nothing Then
                Try
                    m_SynchArgs = Nothing
                    ' Resetting first keeps a signal left over from an earlier request from
                    ' completing this wait at once.
                    m_SynchDone.Reset()
                    ' A non-positive Timeout is replaced by 10000 before being passed to
                    ' WaitOneAsync.
                    If Timeout <= 0 Then Timeout = 10000
                    ' The handler is attached before the request is sent, so a completion raised
                    ' after the request returns can still be caught.
                    AddHandler m_Proxy.SynchRequestDone, AddressOf HandleSynchRequestDone
                    m_SynchArgs = m_Proxy.RequestSynch(IsRequired)
                    bComplete = Await Support.ThreadSupport.WaitOneAsync(m_SynchDone, Timeout)
                Catch ex As Exception
                    Trace.WriteLine(ex.ToString)
                Finally
                    ' Detaching in Finally means the subscription ends with this call on every
                    ' path: success, timeout or exception.
                    RemoveHandler m_Proxy.SynchRequestDone, AddressOf HandleSynchRequestDone
                    ' The result is taken only when the wait finished in time. A timeout, an
                    ' exception or a missing proxy all return False.
                    If bComplete And m_SynchArgs IsNot Nothing Then
                        bReturn = m_SynchArgs.SynchResult
                    End If
                    ' Clearing the args makes any late completion event fall through the handler's
                    ' Nothing check.
                    m_SynchArgs = Nothing
                End Try
            End If
            Return bReturn
        End Function
#End Region
    End Class
#End Region

End Namespace
