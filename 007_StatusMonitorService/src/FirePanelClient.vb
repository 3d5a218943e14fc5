Option Strict On
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Imports StatusMonitor.DataItems

''' <summary>
''' Modbus/TCP client of one fire panel. Each test sends one function 03 request (read holding
''' registers) for REG_COUNT registers from address 0 to unit ALL_FIRE_PANELS_ID. Register layout:
''' register 0 holds the number of units N (at most MAX_UNITS); for unit i (1..N) register 2i-1
''' holds the unit's ID and register 2i its state bits, bit n standing for STATE_BITS(n). A unit
''' with no bit set is Normal. The connection is kept open between tests.
''' </summary>
Friend Class FirePanelClient
    Implements IDisposable

    Private Const READ_HOLDING_REGISTERS As Byte = 3
    Private Const MBAP_SIZE As Integer = 7
    Private Const MAX_UNITS As Integer = 32
    Private Const REG_COUNT As Integer = 1 + (2 * MAX_UNITS)

    Private Shared ReadOnly STATE_BITS As Enums.FirePanelStates() = {
        Enums.FirePanelStates.Alarm, Enums.FirePanelStates.Trouble, Enums.FirePanelStates.Supervisory,
        Enums.FirePanelStates.Alert, Enums.FirePanelStates.COAlarm, Enums.FirePanelStates.Disabled,
        Enums.FirePanelStates.Missing, Enums.FirePanelStates.CommFailure, Enums.FirePanelStates.Acknowledged}

    Private ReadOnly m_Lock As New Object
    Private m_Address As String = ""
    Private m_Port As Integer
    Private m_Client As TcpClient
    Private m_TransID As Integer
    Private m_Disposed As Boolean

    Public Property LocalIP As String = ""

    Sub New(AddrVal As String, PortVal As Integer, LocalAddr As String)
        SetConnectValues(AddrVal, PortVal, LocalAddr)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_Disposed Then
            m_Disposed = True
            If disposing Then CloseConnection()
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>   Retargets the client; the open connection, if any, is closed. </summary>
    Sub SetConnectValues(AddrVal As String, PortVal As Integer, LocalAddr As String)
        SyncLock m_Lock
            m_Address = AddrVal
            m_Port = PortVal
            LocalIP = LocalAddr
        End SyncLock
        CloseConnection()
    End Sub

    Function RemoteMatches(AddrVal As String, PortVal As Integer) As Boolean
        Return (StrComp(m_Address, AddrVal) = 0) And (m_Port = PortVal)
    End Function

    Sub CloseConnection()
        Dim OldClient As TcpClient
        SyncLock m_Lock
            OldClient = m_Client
            m_Client = Nothing
        End SyncLock
        Try
            If OldClient IsNot Nothing Then OldClient.Close()
        Catch ex As Exception
            'just eat it
        End Try
    End Sub

    ''' <summary>
    ''' Returns Fail, with no panel data, when the panel does not answer within Timeout ms, the
    ''' token is canceled, or the reply is an exception or malformed; the connection is then
    ''' closed. Otherwise the units go to FirePanelParams and the worst unit state sets Result.
    ''' </summary>
    Function PerformTest(ItemID As String, Timeout As Integer, Token As CancellationToken) As BaseTestResult
        Dim TestResult As New BaseTestResult(ItemID, Enums.TestMethods.FirePanel, Enums.TestResults.Fail)
        Try
            Using Token.Register(AddressOf CloseConnection)
                Token.ThrowIfCancellationRequested()
                Dim Regs As Integer() = ReadRegisters(Timeout)
                Dim Units As New List(Of FirePanelUnit)
                For i As Integer = 1 To Math.Min(Regs(0), MAX_UNITS)
                    Dim Flags As New List(Of Enums.FirePanelStates)
                    For Bit As Integer = 0 To STATE_BITS.Length - 1
                        If (Regs(2 * i) And (1 << Bit)) <> 0 Then Flags.Add(STATE_BITS(Bit))
                    Next
                    If Flags.Count = 0 Then Flags.Add(Enums.FirePanelStates.Normal)
                    Units.Add(New FirePanelUnit(Regs(2 * i - 1), Flags))
                Next
                Dim States As List(Of Enums.FirePanelStates) = Units.SelectMany(Function(u) u.StateFlags).ToList
                If States.Exists(AddressOf TestBase.IsFirePanelAlarmState) Then
                    TestResult.Result = Enums.TestResults.FirePanelAlarm
                ElseIf States.Exists(AddressOf TestBase.IsFirePanelFailureState) Then
                    TestResult.Result = Enums.TestResults.FirePanelFailure
                ElseIf States.Exists(AddressOf TestBase.IsFirePanelWarningState) Then
                    TestResult.Result = Enums.TestResults.FirePanelWarning
                Else
                    TestResult.Result = Enums.TestResults.CommSuccessful
                End If
                TestResult.FirePanelParams = New FirePanelData(Units)
            End Using
        Catch ex As Exception
            CloseConnection()
        End Try
        Return TestResult
    End Function

    Private Function ReadRegisters(Timeout As Integer) As Integer()
        Dim Client As TcpClient
        SyncLock m_Lock
            Client = m_Client
        End SyncLock
        If Client Is Nothing Then
            Client = New TcpClient(New IPEndPoint(IPAddress.Parse(LocalIP), 0))
            ' Stored before connecting, so CloseConnection can break off a pending connect.
            SyncLock m_Lock
                m_Client = Client
            End SyncLock
            If Not Client.ConnectAsync(IPAddress.Parse(m_Address), m_Port).Wait(Timeout) Then Throw New TimeoutException
        End If
        Client.SendTimeout = Timeout
        Client.ReceiveTimeout = Timeout

        Dim Stream As NetworkStream = Client.GetStream
        Dim TransID As Integer = Interlocked.Increment(m_TransID) And &HFFFF
        ' MBAP header (transaction, protocol 0, length 6, unit), then function, start 0, count.
        Dim Request As Byte() = {CByte(TransID >> 8), CByte(TransID And &HFF), 0, 0, 0, 6, ALL_FIRE_PANELS_ID,
                                 READ_HOLDING_REGISTERS, 0, 0, 0, CByte(REG_COUNT)}
        Stream.Write(Request, 0, Request.Length)

        ' An exception reply (function | &H80, code) is 9 bytes long and fails the function check.
        Dim Reply As Byte() = ReadBytes(Stream, MBAP_SIZE + 2)
        If (Reply(0) <> Request(0)) Or (Reply(1) <> Request(1)) Or (Reply(7) <> READ_HOLDING_REGISTERS) Or (Reply(8) <> 2 * REG_COUNT) Then
            Throw New IO.InvalidDataException("Unexpected fire panel reply")
        End If
        Dim Data As Byte() = ReadBytes(Stream, 2 * REG_COUNT)
        Dim Regs(REG_COUNT - 1) As Integer
        For i As Integer = 0 To REG_COUNT - 1
            Regs(i) = (CInt(Data(2 * i)) << 8) Or Data(2 * i + 1)
        Next
        Return Regs
    End Function

    Private Shared Function ReadBytes(Stream As NetworkStream, Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Offset As Integer = 0
        Do While Offset < Count
            Dim NumBytes As Integer = Stream.Read(Buffer, Offset, Count - Offset)
            If NumBytes <= 0 Then Throw New IO.EndOfStreamException
            Offset += NumBytes
        Loop
        Return Buffer
    End Function

End Class
