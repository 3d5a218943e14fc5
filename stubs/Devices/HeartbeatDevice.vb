' Stand-in of a heartbeat device, for tests, not product code. It answers the UDP heartbeat request
' of the service's HBManager: a 160-byte packet whose ASCII header (bytes 0-63, NUL-ended) starts
' "900," and whose item ID sits at bytes 96-159. The reply is the same packet with the header's
' "900" turned into "490", sent back to the sender's address and port.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module HeartbeatDevice

    Private Const HEADER_SIZE As Integer = 64
    Private Const DATA_OFFSET As Integer = 96
    Private Const PACKET_SIZE As Integer = 160

    Sub Run(IPAddr As IPAddress, Port As Integer)
        Using Sock As New UdpClient(New IPEndPoint(IPAddr, Port))
            Console.WriteLine("heartbeat listening on {0}:{1}", IPAddr, Port)
            Do
                Dim Remote As New IPEndPoint(IPAddress.Any, 0)
                Dim Packet As Byte() = Sock.Receive(Remote)
                Dim Header As String = Encoding.ASCII.GetString(Packet, 0, Math.Min(HEADER_SIZE, Packet.Length))
                If Packet.Length >= PACKET_SIZE AndAlso Header.StartsWith("900,") Then
                    Array.Copy(Encoding.ASCII.GetBytes("490"), Packet, 3)
                    Sock.Send(Packet, Packet.Length, Remote)
                    Console.WriteLine("heartbeat {0} from {1}", Encoding.ASCII.GetString(Packet, DATA_OFFSET, PACKET_SIZE - DATA_OFFSET).TrimEnd(ChrW(0)), Remote)
                End If
            Loop
        End Using
    End Sub

End Module
