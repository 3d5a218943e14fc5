' Stand-in of an external-supervision box, for tests, not product code. It answers the UDP packets
' of the service's UDPManager: a 64-byte ASCII header "type,version,callID,hops,channel" (NUL-ended)
' then ASCII data, comma-separated and NUL-ended. A request 15002 (data: the sender's port) and a
' clear 15004 (data: port, count, then a 0/1 clear flag per input) are answered with 15003, the
' other header fields echoed, to the sender's address and the port in its data. The answer's data
' is the input count, then each input's flag (0 not used, 1 normal, 2 failure), its fail count and
' its syslog text (none here). A clear sets the fail counts of the inputs it marks back to 0.
' Inputs come from the command line as <flag>[/<fails>],..., e.g. "1,1/3,2".
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module ExtSupervisionBox

    Private Const HEADER_SIZE As Integer = 64

    Sub Run(IPAddr As IPAddress, Port As Integer, InputList As String)
        Dim Inputs As String() = InputList.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Flags(Inputs.Length - 1) As Integer, Fails(Inputs.Length - 1) As Integer
        For i As Integer = 0 To Inputs.Length - 1
            Dim Parts As String() = Inputs(i).Split("/"c)
            Flags(i) = CInt(Parts(0))
            If Parts.Length > 1 Then Fails(i) = CInt(Parts(1))
        Next

        Using Sock As New UdpClient(New IPEndPoint(IPAddr, Port))
            Console.WriteLine("extsup listening on {0}:{1} with {2} inputs", IPAddr, Port, Inputs.Length)
            Do
                Dim Remote As New IPEndPoint(IPAddress.Any, 0)
                Dim Packet As Byte() = Sock.Receive(Remote)
                If Packet.Length <= HEADER_SIZE Then Continue Do
                Dim Header As String() = Encoding.ASCII.GetString(Packet, 0, HEADER_SIZE).Split(ChrW(0))(0).Split(","c)
                Dim Data As String() = Encoding.ASCII.GetString(Packet, HEADER_SIZE, Packet.Length - HEADER_SIZE).Split(ChrW(0))(0).Split(","c)
                If Header.Length < 5 OrElse (Header(0) <> "15002" And Header(0) <> "15004") Then Continue Do
                If Header(0) = "15004" Then
                    For i As Integer = 0 To Math.Min(CInt(Data(1)), Inputs.Length) - 1
                        If Data(2 + i) = "1" Then Fails(i) = 0
                    Next
                End If

                Dim Reply As String = Inputs.Length & "," & String.Join(",", Flags) & "," & String.Join(",", Fails) & New String(","c, Inputs.Length) & ChrW(0)
                Dim ReplyBytes(HEADER_SIZE + Reply.Length - 1) As Byte
                Encoding.ASCII.GetBytes("15003," & String.Join(",", Header, 1, 4) & ChrW(0)).CopyTo(ReplyBytes, 0)
                Encoding.ASCII.GetBytes(Reply).CopyTo(ReplyBytes, HEADER_SIZE)
                Sock.Send(ReplyBytes, ReplyBytes.Length, New IPEndPoint(Remote.Address, CInt(Data(0))))
                Console.WriteLine("extsup {0} {1} from {2}, inputs {3}", If(Header(0) = "15002", "request", "clear"),
                                  String.Join(",", Data, 1, Data.Length - 1), Remote.Address, String.Join(",", Fails))
            Loop
        End Using
    End Sub

End Module
