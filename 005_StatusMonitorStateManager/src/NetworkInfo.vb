' Shared helpers that enumerate this machine's network adapters and report them as NetInterface
' records, choose a usable local IPv4 address, and check whether an address belongs to this host.
' Each public method walks NetworkInterface.GetAllNetworkInterfaces afresh, so no state is kept
' between calls. Adapters are matched to a stored ID by a case-insensitive StrComp text
' comparison. Addresses always come from GetIPAddress, which gives the first non-loopback IPv4
' unicast address or an empty string. Listing, validation and auto-detection drop loopback and
' tunnel adapters through IsValidType. Errors are traced or silently swallowed rather than thrown.
Option Explicit On
Option Strict On

Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports MonitorGlobals.Constants
Imports StatusMonitor.Settings

Public Class NetworkInfo

    ' ****************************************************************************************************
    '   Class Methods
    ' ****************************************************************************************************
#Region " Class Methods "

    Public Shared Function GetInterfaceInfo(InterfaceID As String) As NetInterface
        Dim RetVal As New NetInterface

        Try
            If String.IsNullOrWhiteSpace(InterfaceID) Then         ' set the nothing selected defaults
                RetVal.ID = ""
                RetVal.Description = ""
                RetVal.IPAddr = IPAddress.Any.ToString
                RetVal.NetType = NetworkInterfaceType.Unknown
                RetVal.Status = OperationalStatus.Down
                RetVal.IsActive = False

                If NetworkInterface.GetIsNetworkAvailable Then
                    RetVal.Status = OperationalStatus.Up
                End If
            Else                                                   ' set the selected interface to an error value
                Dim Nic As NetworkInterface

                RetVal.SetItemDefaults(InterfaceID)

                For Each Nic In NetworkInterface.GetAllNetworkInterfaces
                    ' Text comparison makes the ID match case-insensitive.
                    If StrComp(InterfaceID, Nic.Id, CompareMethod.Text) = 0 Then
                        RetVal.ID = Nic.Id
                        RetVal.Description = Nic.Description
                        RetVal.NetType = Nic.NetworkInterfaceType
                        RetVal.Status = Nic.OperationalStatus
                        RetVal.IPAddr = NetworkInfo.GetIPAddress(Nic)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' On an error the record is returned as far as it was filled, not Nothing.
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

#Disable Warning IDE0049 ' Simplify Names
    Public Shared Function GetKnownActiveIP() As String
        Dim RetVal As String = IPAddress.Any.ToString
        Dim IPInfo As String

        Try
            If NetworkInterface.GetIsNetworkAvailable Then
                Dim ValidIPs As List(Of String)
                Dim Interfaces As NetworkInterface()

                ValidIPs = New List(Of String)
                Interfaces = NetworkInterface.GetAllNetworkInterfaces

                For Each NIC As NetworkInterface In Interfaces
                    If IsValidType(NIC.NetworkInterfaceType) Then
                        If NIC.OperationalStatus = OperationalStatus.Up Then
                            IPInfo = NetworkInfo.GetIPAddress(NIC)
                            ' Adapters that are Up but have no IPv4 address are not counted, so
                            ' they do not make the choice ambiguous.
                            If Not String.IsNullOrWhiteSpace(IPInfo) Then
                                ValidIPs.Add(IPInfo)
                            End If
                        End If
                    End If
                Next

                If ValidIPs.Count = 1 Then
                    RetVal = ValidIPs.Item(0)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function
#Enable Warning IDE0049 ' Simplify Names

    ''' <summary>
    ''' Lists every non-loopback, non-tunnel adapter and flags the one whose ID matches ActiveID as
    ''' active.
    ''' </summary>
    Public Shared Function GetNetInterfaces(ActiveID As String) As List(Of NetInterface)
        Dim RetVal As List(Of NetInterface)

        Try
            Dim FoundActive As Boolean
            Dim Temp As NetInterface

            FoundActive = False

            ' A failure after this point makes the method return Nothing, so callers must test for
            ' it.
            RetVal = New List(Of NetInterface)

            For Each NICard As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                If IsValidType(NICard.NetworkInterfaceType) Then
                    Temp = New NetInterface
                    Temp.ID = NICard.Id
                    Temp.Description = NICard.Description
                    Temp.NetType = NICard.NetworkInterfaceType
                    Temp.Status = NICard.OperationalStatus
                    Temp.IPAddr = NetworkInfo.GetIPAddress(NICard)

                    If Not String.IsNullOrWhiteSpace(ActiveID) Then
                        If StrComp(ActiveID, Temp.ID, CompareMethod.Text) = 0 Then
                            Temp.IsActive = True
                            FoundActive = True
                        End If
                    End If

                    RetVal.Add(Temp)
                End If
            Next

            ' When ActiveID is set but no listed adapter matched, a record seeded by
            ' SetItemDefaults is appended. The stored selection therefore still appears in the
            ' list. It is not flagged active.
            If Not FoundActive Then
                ' add the active interface
                If Not String.IsNullOrWhiteSpace(ActiveID) Then
                    Temp = New NetInterface
                    Temp.SetItemDefaults(ActiveID)
                    RetVal.Add(Temp)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RetVal = Nothing
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' True only when a present adapter of a valid type has this ID. Unlike GetInterfaceInfo, a
    ''' loopback or tunnel ID returns false here, and so does a blank ID.
    ''' </summary>
    Public Shared Function IsValidInterface(InterfaceID As String) As Boolean
        Dim RetVal As Boolean

        Try
            RetVal = False

            If Not String.IsNullOrWhiteSpace(InterfaceID) Then
                For Each NICard As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                    If IsValidType(NICard.NetworkInterfaceType) Then
                        If StrComp(InterfaceID, NICard.Id, CompareMethod.Text) = 0 Then
                            RetVal = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Tests whether the string names an address assigned to this host. It binds a UDP socket to
    ''' that address, and port 0 lets the system pick any free port. A bind succeeds only for a
    ''' local address. Unparseable or blank input gives false without opening a socket.
    ''' </summary>
    Public Shared Function TestLocalIP(IPAddr As String) As Boolean
        Dim RetVal As Boolean = False
        Dim TestSocket As System.Net.Sockets.Socket = Nothing
        Dim TestLocal As System.Net.IPAddress = Nothing

        Try
            If Not String.IsNullOrWhiteSpace(IPAddr) Then
                If Not System.Net.IPAddress.TryParse(IPAddr, TestLocal) Then
                    TestLocal = Nothing
                End If
            End If
            If TestLocal IsNot Nothing Then
                Try
                    ' The socket is IPv4 only. An IPv6 string parses, but its bind fails, so the
                    ' result is false.
                    TestSocket = New Socket(Net.Sockets.AddressFamily.InterNetwork,
                                            Net.Sockets.SocketType.Dgram,
                                            Net.Sockets.ProtocolType.Udp)
                    TestSocket.Bind(New System.Net.IPEndPoint(TestLocal, 0))
                    RetVal = True
                Catch ex As Exception
                    ' ignore exceptions and just return false
                Finally
                    ' Runs whether or not the bind succeeded, so the port is released straight
                    ' after the test.
                    If Not TestSocket Is Nothing Then
                        TestSocket.Close()
                        TestSocket.Dispose()
                        TestSocket = Nothing
                    End If
                End Try
            End If
        Catch ex As Exception
            ' ignore any general errors and return false
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Scans the adapter's unicast addresses in order and returns the first one that is neither
    ''' loopback nor IPv6. An adapter with none, or a Nothing argument, gives "". An empty string is
    ''' how callers such as GetKnownActiveIP tell that an adapter has no address.
    ''' </summary>
    Private Shared Function GetIPAddress(NInterface As NetworkInterface) As String
        Dim RetVal As String = ""

        Try
            If NInterface IsNot Nothing Then
                Dim IPInfo As Net.NetworkInformation.IPInterfaceProperties
                Dim UnicastInfo As Net.NetworkInformation.UnicastIPAddressInformation

                IPInfo = NInterface.GetIPProperties

                If IPInfo.UnicastAddresses.Count > 0 Then
                    For Each UnicastInfo In IPInfo.UnicastAddresses
                        If Not Net.IPAddress.IsLoopback(UnicastInfo.Address) Then
                            ' InterNetwork limits the result to IPv4, the same family that
                            ' TestLocalIP binds.
                            If UnicastInfo.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                RetVal = UnicastInfo.Address.ToString
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Loopback and tunnel adapters are rejected; every other type, Unknown included, is accepted.
    ''' </summary>
    Private Shared Function IsValidType(nType As NetworkInterfaceType) As Boolean
        Dim RetVal As Boolean

        Select Case nType
            Case NetworkInterfaceType.Loopback, NetworkInterfaceType.Tunnel
                RetVal = False
            Case Else
                RetVal = True
        End Select

        Return RetVal
    End Function

#End Region
    ' ****************************************************************************************************
    '   END - Class Methods
    ' ****************************************************************************************************

End Class
