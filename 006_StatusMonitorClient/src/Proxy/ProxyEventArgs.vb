Imports StatusMonitor.Client.Proxy.ProxySupport
Imports System.Diagnostics

Namespace Proxy

    ''' <summary>Simple event args to indicate the current event type</summary>
    ''' <remarks></remarks>
    Friend Class ProxyEventArgs
        Inherits EventArgs

#Region "Constructors"

        ''' <summary>Default constructor</summary>
        ''' <param name="eType">Indicates the type of service event</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal eType As ProxyEvents)
            Try
                ' Sets the auto-property's backing field. The property stays writable, so handlers
                ' can still change EventType after construction.
                _EventType = eType
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>Indicates the type of current event</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property EventType As ProxyEvents

#End Region

    End Class 'ProxyEventArgs

End Namespace
