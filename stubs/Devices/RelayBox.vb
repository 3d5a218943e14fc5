' Stand-in of a relay box, for tests, not product code. It takes the 64-byte UDP commands of the
' service's RelayManager: ASCII "type,0,relay,priority" from byte 0 (type 7000 = go non-default,
' i.e. relay on; 7001 = go default, relay off), the sender's tag at bytes 32-51, and for 7000 a
' big-endian resend-check time in seconds at bytes 56-57. It acknowledges each command by echoing
' the packet to its sender and reports it as a line on stdout:
'   relay <n> on|off msg=<type> priority=<p> id=<tag> resend=<s>
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module RelayBox

    Private Const PACKET_SIZE As Integer = 64

    Sub Run(IPAddr As IPAddress, Port As Integer)
        Using Sock As New UdpClient(New IPEndPoint(IPAddr, Port))
            Console.WriteLine("relay listening on {0}:{1}", IPAddr, Port)
            Do
                Dim Remote As New IPEndPoint(IPAddress.Any, 0)
                Dim Packet As Byte() = Sock.Receive(Remote)
                If Packet.Length < PACKET_SIZE Then Continue Do
                Dim Fields As String() = Encoding.ASCII.GetString(Packet, 0, 32).TrimEnd(ChrW(0)).Split(","c)
                If Fields.Length < 4 OrElse (Fields(0) <> "7000" And Fields(0) <> "7001") Then Continue Do
                Sock.Send(Packet, Packet.Length, Remote)
                Console.WriteLine("relay {0} {1} msg={2} priority={3} id={4} resend={5}", Fields(2),
                                  If(Fields(0) = "7000", "on", "off"), Fields(0), Fields(3),
                                  Encoding.ASCII.GetString(Packet, 32, 20).TrimEnd(ChrW(0)), Packet(56) * 256 + Packet(57))
            Loop
        End Using
    End Sub

End Module
