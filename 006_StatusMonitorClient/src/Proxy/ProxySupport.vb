Namespace Proxy

    ''' <summary>
    ''' The codes, events and password answers the proxies hand their callers.
    ''' </summary>
    Friend NotInheritable Class ProxySupport

        ''' <summary>Outcome of a proxy call. Ready means the channel is open and the state synchronized.</summary>
        Public Enum ProxyCodes
            None = 0
            Success
            Ready
            Cancelled
            Timeout
            NotFound
            BadConfig
            BadVersion
            ServiceDenied
            RemoteDenied
            WindowsDenied
            SynchRequired
        End Enum

        ''' <summary>Connection and synchronization steps reported through ProxyEventRaised.</summary>
        Public Enum ProxyEvents
            Connecting
            Connected
            Disconnected
            SynchStarted
            SynchComplete
            SynchFailed
        End Enum

        ''' <summary>Answer of a password check: Ignore is an empty entry where ignoring was allowed.</summary>
        Public Enum PasswordResults
            Invalid = 0
            Valid
            Ignore
        End Enum

    End Class

End Namespace
