' Sends one alert at a time as a JSON POST to a remote service and reports the outcome through
' shared result fields and a ManualResetEvent. A caller builds the request with CreateWebRequest,
' then calls StartSendMsg, which starts an asynchronous chain: GetRequestStreamCallback writes the
' body, GetResponseStreamCallback reads the reply, and SetComplete signals the end. The caller
' waits on DoneSignal and then reads the outcome with GetLastResult. m_Lock guards the outcome
' fields and the active flag, while the callbacks read m_Canceled and m_Disposed to stop the chain
' early. SetResult keeps the first recorded failure, so later errors from the same send do not
' replace it.
Imports System.Net
Imports System.Net.Cache
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Class VAlertClient
    Implements IDisposable


#Region "Declarations"

    ''' <summary>
    ''' Bind retries below this count use LocalIP, the retry equal to it uses IPAddress.Any, and any
    ''' later retry gets Nothing.
    ''' </summary>
    Private Const WEB_BIND_RETRY_COUNT As Integer = 3

    ''' <summary>
    ''' Guards the outcome fields, m_Active, m_Canceled and the start of each request; Monitor locks
    ''' are reentrant, so SetResult can lock it again from inside CancelSend or StartSendMsg.
    ''' </summary>
    Private ReadOnly m_Lock As Object
    Private m_ErrorMsg As String = ""
    ''' <summary>
    ''' True from a successful StartSendMsg until SetComplete runs; while set, StartSendMsg and
    ''' CreateWebRequest do nothing.
    ''' </summary>
    Private m_Active As Boolean = False
    Private m_Canceled As Boolean = False
    Private m_Disposed As Boolean = False
    ''' <summary>
    ''' Together with m_ErrorMsg this is the outcome of the current send, which StartSendMsg clears
    ''' before each start.
    ''' </summary>
    Private m_SendResult As Boolean = False
    ''' <summary>
    ''' The one request this client owns. CreateWebRequest refuses to build another while this is
    ''' set, so DestroyWebRequest must run between sends.
    ''' </summary>
    Private m_WebItem As HttpWebRequest = Nothing

    Public Property LocalIP As String = ""
    ''' <summary>
    ''' StartSendMsg resets it and SetComplete sets it; DestroySignals sets it to Nothing during
    ''' Dispose.
    ''' </summary>
    Public Property DoneSignal As ManualResetEvent

#End Region

#Region "Construction and Destruction"

    Public Sub New()
        Me.New(String.Empty)
    End Sub
    Public Sub New(LocalAddr As String)
        Me.m_Lock = New Object()
        Me.LocalIP = LocalAddr
        Me.DoneSignal = New ManualResetEvent(False)
    End Sub
    ''' <summary>
    ''' m_Disposed is set before any cleanup, so repeated calls do nothing and running callbacks see
    ''' it and skip their work; exceptions are swallowed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        Try
            If (Not m_Disposed) Then
                m_Disposed = True
                If disposing Then
                    Me.DestroyWebRequest()
                    Me.DestroySignals()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' The cancel flag stops callbacks at their next check, and Abort makes a pending End call
    ''' throw. msgStr becomes the error only if no failure was recorded yet, and the callback's
    ''' Finally still sets DoneSignal.
    ''' </summary>
    Public Sub CancelSend(msgStr As String)
        Try

            SyncLock m_Lock
                Me.m_Canceled = True
                If Me.m_WebItem IsNot Nothing Then
                    Me.m_WebItem.Abort()
                End If
                Me.SetResult(False, msgStr)
            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a new request was built. It returns False without a message while a
    ''' send is active or a request already exists. {0} in SendURL is replaced by ServerName, and
    ''' Token is sent as a Bearer authorization header.
    ''' </summary>
    Public Function CreateWebRequest(CurrSettings As StatusMonitor.Settings.VAlertSettings, SendURL As String, Cookies As CookieContainer) As Boolean
        Dim result As Boolean = False
        Dim servName As String = Nothing
        Dim authHead As String = Nothing
        Dim items As HttpWebRequest = Nothing
        Try

            SyncLock m_Lock
                If Not Me.m_Active And Me.m_WebItem Is Nothing Then
                    If String.IsNullOrWhiteSpace(SendURL) Then
                        Me.SetResult(False, "Invalid Send Alert URL")
                    Else
                        servName = String.Format(SendURL, CurrSettings.ServerName)
                        authHead = String.Format("Bearer {0}", CurrSettings.Token)
                        items = CType(HttpWebRequest.Create(servName), HttpWebRequest)
                        items.Accept = "application/json"
                        items.ContentType = "application/json"
                        items.Headers.Add(HttpRequestHeader.Authorization, authHead)
                        items.Method = "POST"
                        items.KeepAlive = True
                        items.AllowAutoRedirect = True
                        items.UseDefaultCredentials = True
                        items.CookieContainer = Cookies
                        items.CachePolicy = New HttpRequestCachePolicy(HttpRequestCacheLevel.NoCacheNoStore)
                        ' The ServicePoint can be shared with other requests to the same server,
                        ' so this bind callback applies to all of them.
                        items.ServicePoint.BindIPEndPointDelegate = New BindIPEndPoint(AddressOf BindIPEndPointCallback)
                        items.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateCertificate)
                        Me.m_WebItem = items
                        result = True
                    End If
                End If
            End SyncLock

        Catch ex As Exception
            ' Any failure while building the request leaves result False and m_WebItem unchanged,
            ' with the exception text recorded as the error.
            Me.SetResult(False, ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Abort ends any pending asynchronous call before the reference is dropped; clearing it lets
    ''' CreateWebRequest build the next request.
    ''' </summary>
    Public Sub DestroyWebRequest()
        Try
            If Me.m_WebItem IsNot Nothing Then
                Me.m_WebItem.Abort()
                Me.m_WebItem = Nothing
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Copies both outcome fields under the lock so they describe the same send; MessageID and
    ''' IsTestMessage are only echoed back.
    ''' </summary>
    Public Function GetLastResult(IsTestMessage As Boolean, MessageID As String) As StatusMonitor.DataItems.SendVAlertResult
        Dim result As New StatusMonitor.DataItems.SendVAlertResult

        SyncLock m_Lock
            result.MessageID = MessageID
            result.IsTestMessage = IsTestMessage
            result.ErrorMsg = Me.m_ErrorMsg
            result.SendResult = Me.m_SendResult
        End SyncLock

        Return result
    End Function

    ''' <summary>
    ''' A success always overwrites the outcome and clears the message. A failure is stored only
    ''' when no success and no message are stored yet. Example: CancelSend("Stopped") stores
    ''' "Stopped", then the abort exception from the callback arrives and is dropped, so the caller
    ''' sees "Stopped".
    ''' </summary>
    Public Sub SetResult(ResultVal As Boolean, ErrorVal As String)
        Try

            SyncLock Me.m_Lock
                Dim IsValid As Boolean = False

                If ResultVal Then
                    IsValid = True
                    ErrorVal = String.Empty
                Else
                    If (Not Me.m_SendResult) And String.IsNullOrWhiteSpace(Me.m_ErrorMsg) Then
                        IsValid = True
                    End If
                End If

                If IsValid = True Then
                    Me.m_SendResult = ResultVal
                    Me.m_ErrorMsg = ErrorVal
                End If

            End SyncLock

        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the asynchronous write was started. With no request or a Nothing AlertMsg
    ''' it returns False, records no message and leaves DoneSignal reset.
    ''' </summary>
    Public Function StartSendMsg(AlertMsg As VAlertMsg) As Boolean
        Dim result As Boolean = False
        Dim ReqStream As IAsyncResult = Nothing

        Try

            SyncLock Me.m_Lock
                If Not Me.m_Active Then
                    Me.m_Canceled = False
                    Me.m_SendResult = False
                    Me.m_ErrorMsg = String.Empty
                    Me.DoneSignal.Reset()
                    If Me.m_WebItem IsNot Nothing And AlertMsg IsNot Nothing Then
                        Try
                            ' Set before the Begin call so that a callback finishing before Begin
                            ' returns clears the flag in SetComplete and nothing sets it again
                            ' afterwards.
                            Me.m_Active = True
                            ReqStream = Me.m_WebItem.BeginGetRequestStream(New AsyncCallback(AddressOf GetRequestStreamCallback), AlertMsg)
                            If ReqStream IsNot Nothing Then
                                result = True
                            End If
                        Catch ex As Exception
                            Me.SetResult(False, ex.Message)
                        Finally
                            ' Any path that did not start the send clears the flag, so a later
                            ' StartSendMsg can run.
                            If Not result Then
                                Me.m_Active = False
                            End If
                        End Try
                    End If
                End If
            End SyncLock

        Catch ex As Exception
            Me.SetResult(False, ex.Message)
        End Try
        Return result
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' LocalIP is parsed on every call; an empty or unparsable value falls back to IPAddress.Any.
    ''' Port 0 lets the system pick the local port. With a valid LocalIP, retries 0 to 2 bind to it,
    ''' retry 3 binds to any address, and retry 4 and later return Nothing.
    ''' </summary>
    Private Function BindIPEndPointCallback(sp As ServicePoint, remoteEndPoint As IPEndPoint, retryCount As Integer) As IPEndPoint
        Dim bindAddr As IPAddress = Nothing
        Dim addrStr As String = Nothing
        Try

            addrStr = Me.LocalIP
            If Not String.IsNullOrWhiteSpace(addrStr) Then
                If IPAddress.TryParse(addrStr, bindAddr) = False Then
                    bindAddr = Nothing
                End If
            End If
            If bindAddr Is Nothing Then
                bindAddr = IPAddress.Any
            End If

            If retryCount < WEB_BIND_RETRY_COUNT Then
                Return New IPEndPoint(bindAddr, 0)
            ElseIf retryCount = WEB_BIND_RETRY_COUNT Then
                Return New IPEndPoint(IPAddress.Any, 0)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' After this runs DoneSignal is Nothing, which SetComplete checks before signalling.
    ''' </summary>
    Private Sub DestroySignals()
        Try
            If Me.DoneSignal IsNot Nothing Then
                Me.DoneSignal.Dispose()
                Me.DoneSignal = Nothing
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' The Contains test skips parsing bodies that cannot hold the key. A body whose top level is
    ''' not an object fails the cast, which is caught and gives an empty string. Example:
    ''' {"message":"Bad token"} gives "Bad token".
    ''' </summary>
    Private Function GetMessageFromResponse(json As String) As String
        Dim item As Object = Nothing
        Dim result As String = String.Empty
        Dim response As Dictionary(Of String, Object) = Nothing
        Dim serial As New Web.Script.Serialization.JavaScriptSerializer()

        Try
            If Not String.IsNullOrWhiteSpace(json) AndAlso json.Contains("message") Then
                response = CType(serial.DeserializeObject(json), Dictionary(Of String, Object))
                If response IsNot Nothing AndAlso response.TryGetValue("message", item) AndAlso item IsNot Nothing Then
                    result = item.ToString()
                End If
            End If
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' bCalled becomes True only after BeginGetResponse is issued. On every other path, including
    ''' exceptions and cancellation, Finally calls SetComplete so the waiting caller is released.
    ''' </summary>
    Private Sub GetRequestStreamCallback(ar As IAsyncResult)
        Dim bCalled As Boolean = False
        Dim AlertMsg As VAlertMsg = Nothing
        Dim stream As IO.StreamWriter = Nothing
        Try

            If Not (Me.m_Canceled Or Me.m_Disposed) Then
                stream = New IO.StreamWriter(Me.m_WebItem.EndGetRequestStream(ar))
                Using stream
                    ' AsyncState holds the AlertMsg passed to BeginGetRequestStream; the body is
                    ' closed before the response is requested.
                    AlertMsg = CType(ar.AsyncState, VAlertMsg)
                    stream.Write(AlertMsg.ToJson())
                    stream.Close()
                End Using
                ' Checked again because a cancel or dispose can arrive while the body is being
                ' written.
                If Not (Me.m_Canceled Or Me.m_Disposed) Then
                    Me.m_WebItem.BeginGetResponse(New AsyncCallback(AddressOf GetResponseStreamCallback), Nothing)
                    bCalled = True
                End If
            End If

        Catch ex As Exception
            Me.SetResult(False, ex.Message)
        Finally
            If Not bCalled Then
                Me.SetComplete()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Only status 201 counts as success. Non-success statuses come back as a WebException that
    ''' carries the response, which the second branch reads. Example: 401 with {"message":"Bad
    ''' token"} gives "Status 401 - Bad token"; without a body message the status description is
    ''' used. httpCode stays 0 when no HTTP response exists, and the exception text becomes the
    ''' error.
    ''' </summary>
    Private Sub GetResponseStreamCallback(ar As IAsyncResult)
        Dim httpCode As Integer = 0
        Dim httpDesc As String = String.Empty
        Dim rspStr As String = String.Empty
        Dim respMsg As String = Nothing
        Try

            ' When canceled or disposed nothing is recorded here; CancelSend has already stored
            ' its message, and Finally still signals.
            If Not (Me.m_Canceled Or Me.m_Disposed) Then

                Try
                    Using resp As HttpWebResponse = DirectCast(Me.m_WebItem.EndGetResponse(ar), HttpWebResponse)
                        httpCode = resp.StatusCode
                        httpDesc = resp.StatusDescription
                        Using sr As New IO.StreamReader(resp.GetResponseStream())
                            rspStr = sr.ReadToEnd()
                            sr.Close()
                        End Using
                        resp.Close()
                    End Using
                Catch webEx As WebException
                    httpCode = 0
                    httpDesc = webEx.Message

                    If webEx.Response IsNot Nothing AndAlso TypeOf webEx.Response Is HttpWebResponse Then
                        Using resp As HttpWebResponse = DirectCast(webEx.Response, HttpWebResponse)
                            httpCode = resp.StatusCode
                            httpDesc = resp.StatusDescription
                            Using sr As New IO.StreamReader(resp.GetResponseStream())
                                rspStr = sr.ReadToEnd()
                                sr.Close()
                            End Using
                            resp.Close()
                        End Using
                    End If

                Catch ex As Exception
                    httpCode = 0
                    httpDesc = ex.Message
                End Try

                If httpCode = 201 Then
                    Me.SetResult(True, String.Empty)
                Else
                    If httpCode = 0 Then
                        respMsg = If(String.IsNullOrWhiteSpace(httpDesc), "Send failed for unknown reasons", httpDesc)
                    Else
                        respMsg = Me.GetMessageFromResponse(rspStr)
                        If String.IsNullOrWhiteSpace(respMsg) Then
                            respMsg = httpDesc
                        End If
                        respMsg = String.Format("Status {0} - {1}", httpCode, respMsg)
                    End If
                    Me.SetResult(False, respMsg)
                End If

            End If

        Catch ex As Exception
            Me.SetResult(False, ex.Message)
        Finally
            ' Runs on every path, so each send that reached this callback ends with DoneSignal
            ' set.
            Me.SetComplete()
        End Try
    End Sub
    Private Sub SetComplete()
        Try
            ' Cleared before the signal, so a caller that wakes and starts the next send finds
            ' this one ended, and a failing Set still lets the next StartSendMsg run.
            Me.m_Active = False
            If Me.DoneSignal IsNot Nothing Then
                Me.DoneSignal.Set()
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Accepts the server certificate only when the platform's checks reported no policy errors.
    ''' </summary>
    Private Function ValidateCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Starts from success and reads the "status" field. A digit string other than "200" gives
    ''' failure with "Status n", followed by the first non-empty string from "error", then
    ''' "message". Example: {"status":"404","error":"Not found"} gives False and "Status 404 - Not
    ''' found".
    ''' </summary>
    <Obsolete("Depricated in version 4.0.1.  Was used for development versions of the server.", True)>
    Private Function ParseResponse(json As String) As APIResult
        Dim Response As Object = Nothing
        Dim respStr As String = Nothing
        Dim stsCode As Integer = 0
        Dim serial As New Web.Script.Serialization.JavaScriptSerializer()
        Dim respData As Dictionary(Of String, Object) = Nothing
        Dim result As New APIResult(True)

        Try

            If Not String.IsNullOrWhiteSpace(json) Then
                respData = CType(serial.DeserializeObject(json), Dictionary(Of String, Object))
                If respData IsNot Nothing Then
                    If respData.TryGetValue("status", Response) AndAlso Response IsNot Nothing Then
                        respStr = Response.ToString()
                        If StatusMonitor.Support.Validation.IsDigitString(respStr) Then
                            stsCode = 200
                            If respStr <> stsCode.ToString() Then
                                result.Result = False
                                result.Message = String.Format("Status {0}", respStr)

                                For lp As Integer = 1 To 2 Step 1
                                    Response = Nothing
                                    If respData.TryGetValue(If(lp = 1, "error", "message"), Response) AndAlso Response IsNot Nothing AndAlso TypeOf Response Is System.String Then
                                        respStr = Response.ToString()
                                        If Not String.IsNullOrWhiteSpace(respStr) Then
                                            result.Message &= " - " & respStr
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
        Return result
    End Function

#End Region

#Region "Subclasses"

    ''' <summary>
    ''' Pairs a success flag with a message; ParseResponse builds and returns it.
    ''' </summary>
    Private Class APIResult
        Public Property Result As Boolean = False
        Public Property Message As String = String.Empty

        Public Sub New()
        End Sub
        Public Sub New(value As Boolean)
            Me.Result = value
        End Sub
        Public Sub New(value As Boolean, msg As String)
            Me.Result = value
            Me.Message = msg
        End Sub
    End Class

#End Region

End Class
