' Stand-in of a fire panel, for tests, not product code. It serves Modbus/TCP function 03 (read
' holding registers) for any unit ID, from a table of 65 registers laid out as the service's
' FirePanelClient reads it: register 0 = number of units N; for unit i (1..N) register 2i-1 = unit
' ID and register 2i = state bits (bit 0 Alarm, 1 Trouble, 2 Supervisory, 3 Alert, 4 COAlarm,
' 5 Disabled, 6 Missing, 7 CommFailure, 8 Acknowledged; no bit = Normal). Units and states come
' from the command line, e.g. "1=Normal,2=Alarm+Trouble". Other functions get exception 01, reads
' past the table exception 02.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module FirePanel

    Private ReadOnly STATE_NAMES As String() = {"Alarm", "Trouble", "Supervisory", "Alert", "COAlarm", "Disabled", "Missing", "CommFailure", "Acknowledged"}
    Private Const REG_COUNT As Integer = 65
    Private m_Regs(REG_COUNT - 1) As Integer

    Sub Run(IPAddr As IPAddress, Port As Integer, UnitList As String)
        For Each UnitText As String In UnitList.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Parts As String() = UnitText.Split("="c)
            Dim Bits As Integer = 0
            For Each Name As String In Parts(1).Split("+"c)
                If Not Name.Equals("Normal", StringComparison.OrdinalIgnoreCase) Then
                    Dim Bit As Integer = Array.FindIndex(STATE_NAMES, Function(s) s.Equals(Name, StringComparison.OrdinalIgnoreCase))
                    If Bit < 0 Then Throw New ArgumentException("unknown state: " & Name)
                    Bits = Bits Or (1 << Bit)
                End If
            Next
            m_Regs(0) += 1
            m_Regs(2 * m_Regs(0) - 1) = CInt(Parts(0))
            m_Regs(2 * m_Regs(0)) = Bits
        Next

        Dim Listener As New TcpListener(IPAddr, Port)
        Listener.Start()
        Console.WriteLine("firepanel listening on {0}:{1} with {2} units", IPAddr, Port, m_Regs(0))
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            Worker.Start()
        Loop
    End Sub

    Private Sub Serve(Client As TcpClient)
        Using Client
            Dim Stream As NetworkStream = Client.GetStream
            ' A malformed request ends the connection, as a broken one does.
            Try
                Do
                    Dim Header As Byte() = ReadBytes(Stream, 7)
                    If Header Is Nothing Then Exit Do
                    Dim Pdu As Byte() = ReadBytes(Stream, Header(4) * 256 + Header(5) - 1)
                    If Pdu Is Nothing Then Exit Do
                    Dim Body As New List(Of Byte) From {Pdu(0)}
                    Dim Start As Integer = Pdu(1) * 256 + Pdu(2)
                    Dim Count As Integer = Pdu(3) * 256 + Pdu(4)
                    If Pdu(0) <> 3 Then
                        Body = New List(Of Byte) From {CByte(Pdu(0) Or &H80), 1}
                    ElseIf Count < 1 Or Count > 125 Or Start + Count > REG_COUNT Then
                        Body = New List(Of Byte) From {&H83, 2}
                    Else
                        Body.Add(CByte(2 * Count))
                        For i As Integer = Start To Start + Count - 1
                            Body.Add(CByte(m_Regs(i) >> 8))
                            Body.Add(CByte(m_Regs(i) And &HFF))
                        Next
                    End If
                    Dim Reply As New List(Of Byte) From {Header(0), Header(1), 0, 0, CByte((Body.Count + 1) >> 8), CByte((Body.Count + 1) And &HFF), Header(6)}
                    Reply.AddRange(Body)
                    Stream.Write(Reply.ToArray, 0, Reply.Count)
                    Console.WriteLine("firepanel function {0} start {1} count {2} from {3}", Pdu(0), Start, Count, Client.Client.RemoteEndPoint)
                Loop
            Catch ex As Exception
            End Try
        End Using
    End Sub

    ''' <summary>Returns Nothing when the peer closes the connection.</summary>
    Private Function ReadBytes(Stream As NetworkStream, Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Offset As Integer = 0
        Do While Offset < Count
            Dim NumBytes As Integer = Stream.Read(Buffer, Offset, Count - Offset)
            If NumBytes <= 0 Then Return Nothing
            Offset += NumBytes
        Loop
        Return Buffer
    End Function

End Module
