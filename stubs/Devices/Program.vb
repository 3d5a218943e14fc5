' Stand-in devices for tests, not product code: starts one stand-in on the IP and port given.
'   mono Devices.exe heartbeat <ip> <port>
'   mono Devices.exe relay <ip> <port>
'   mono Devices.exe firepanel <ip> <port> <unit>=<state>[+<state>...],...
'   mono Devices.exe extsup <ip> <port> <flag>[/<fails>],...
' Each prints one "listening" line once bound, then a line per request served, and runs until killed.
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: Devices.exe heartbeat|relay|firepanel|extsup <ip> <port> [<unit>=<state>[+<state>],...|<flag>[/<fails>],...]")
            Return 2
        End If
        Dim IPAddr As Net.IPAddress = Net.IPAddress.Parse(args(1))
        Dim Port As Integer = CInt(args(2))
        Select Case args(0).ToLowerInvariant
            Case "heartbeat" : HeartbeatDevice.Run(IPAddr, Port)
            Case "relay" : RelayBox.Run(IPAddr, Port)
            Case "firepanel" : FirePanel.Run(IPAddr, Port, If(args.Length > 3, args(3), ""))
            Case "extsup" : ExtSupervisionBox.Run(IPAddr, Port, If(args.Length > 3, args(3), ""))
            Case Else
                Console.Error.WriteLine("unknown device: " & args(0))
                Return 2
        End Select
        Return 0
    End Function

End Module
