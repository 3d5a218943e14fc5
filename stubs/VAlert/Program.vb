' Stand-in of the V-Alert service for tests, not product code, written from VAlertClient.vb: HTTPS on
' 127.0.0.1 (localhost.pfx beside it, a self-signed certificate for "localhost") serving the one path
' the client posts to, /api/device/sender. A POST with a bearer token and a JSON body holding a message
' and channels is printed as one "alert <token> <body>" line and answered 201; anything else gets the
' status and {"message":...} body the client reads.
'   mono VAlert.exe <port>      (0: any free port; prints "listening <port>" once bound)
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Module Program

    Sub Main(args As String())
        Dim Cert As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "localhost.pfx"), "")
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Listener.Start()
        Console.WriteLine("listening " & CType(Listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(Client, Cert))
        Loop
    End Sub

    Private Sub Serve(Client As TcpClient, Cert As X509Certificate2)
        Try
            Using Tls As New SslStream(Client.GetStream())
                Tls.AuthenticateAsServer(Cert)
                Dim Head As New StringBuilder
                Do Until Head.ToString.EndsWith(vbCrLf & vbCrLf)
                    Dim B As Integer = Tls.ReadByte()
                    If B < 0 Then Return
                    Head.Append(ChrW(B))
                Loop
                Dim Lines() As String = Head.ToString.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Headers = Lines.Skip(1).Select(Function(l) l.Split({":"c}, 2)).ToDictionary(Function(h) h(0).Trim.ToLowerInvariant, Function(h) h(1).Trim)
                If Headers.ContainsKey("expect") Then Reply(Tls, "100 Continue", Nothing)
                Dim Body(If(Headers.ContainsKey("content-length"), CInt(Headers("content-length")), 0) - 1) As Byte
                Dim Got As Integer = 0
                Do While Got < Body.Length
                    Dim N As Integer = Tls.Read(Body, Got, Body.Length - Got)
                    If N = 0 Then Return
                    Got += N
                Loop
                Dim Json As String = Encoding.UTF8.GetString(Body)
                Dim Token As String = If(Headers.ContainsKey("authorization"), Headers("authorization"), "")
                Dim Alert As Dictionary(Of String, Object) = Nothing
                Try
                    Alert = CType(New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(Json), Dictionary(Of String, Object))
                Catch ex As Exception
                End Try
                If Lines(0) <> "POST /api/device/sender HTTP/1.1" Then
                    Reply(Tls, "404 Not Found", "Not found")
                ElseIf Not Token.StartsWith("Bearer ") OrElse Token.Length = 7 Then
                    Reply(Tls, "401 Unauthorized", "Unauthenticated")
                ElseIf Alert Is Nothing OrElse String.IsNullOrWhiteSpace(CStr(Alert("message"))) OrElse TryCast(Alert("channels"), Object()) Is Nothing Then
                    Reply(Tls, "422 Unprocessable Entity", "A message and channels are required")
                Else
                    Console.WriteLine("alert " & Token.Substring(7) & " " & Json)
                    Reply(Tls, "201 Created", "Alert sent")
                End If
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    Private Sub Reply(Tls As SslStream, Status As String, Message As String)
        Dim Body As String = If(Message Is Nothing, "", "{""message"":""" & Message & """}")
        Dim Text As String = "HTTP/1.1 " & Status & vbCrLf & If(Message Is Nothing, "", "Content-Type: application/json" & vbCrLf &
            "Content-Length: " & Encoding.UTF8.GetByteCount(Body) & vbCrLf & "Connection: close" & vbCrLf) & vbCrLf & Body
        Dim Data() As Byte = Encoding.UTF8.GetBytes(Text)
        Tls.Write(Data, 0, Data.Length)
        Tls.Flush()
    End Sub

End Module
