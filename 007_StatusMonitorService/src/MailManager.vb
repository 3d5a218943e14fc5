Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports MailKit.Net.Smtp
Imports MimeKit
Imports StatusMonitor.DataItems
Imports StatusMonitor.Enums
Imports StatusMonitor.Settings
Imports StatusMonitor.Support.Validation

''' <summary>
''' Implements a class to send emails for the monitor service
''' </summary>
Friend Class MailManager
   Implements IDisposable

#Region "Private Data Items"

   Private Const KEEP_ALIVE_COUNT As Integer = 4     'Number of times a keep alive occurs
   'before connection is closed. Timer is enabled on connection w/authorization
   'and is reset with each keep alive. After the keep alive count expires,
   'the connection is closed and remains closed until the next email send event
   Private Const KEEP_ALIVE_INTERVAL As Integer = 15000     'Time, in milliseconds, between keep alive actions
   Private Const STOP_TIMEOUT As Integer = 5000     'Time, in milliseconds, to wait before aborting worker thread on stop
   Private Const EXTRA_WAIT_TIMEOUT As Integer = 2000     'Extra time to wait for mail send operations to complete in
   'excess of the SMTP timeout plus overhead

#End Region

#Region "Private Types"

   Public Enum SUBJECTS
      None = 0          'No subject type assigned (no subject)
      Manual = 1        'Message to have a manual subject
      Normal = 2        'Message should have a "normal" subject header
      Warning = 3       'Message should have a "warning" subject header
      Failure = 4       'Message should have a "failure" subject header
      Alarm = 5         'Message should have an "alarm" subject header
   End Enum 'SUBJECTS

   Friend Class BaseMailMsg

#Region "Private Data Items"

      Private m_MessageID As String = ""

#End Region

#Region "Class New and Finalize"

      Public Sub New()
         Me.New("")

      End Sub 'New

      Public Sub New(MsgID As String)
         Dim Result As Guid

         Me.Body = ""
         Me.ManualSubject = ""
         Me.SendAlone = False
         Me.PreferBuffer = False
         Me.SubjectType = SUBJECTS.None
         Me.Importance = MessageImportance.Normal

         If Guid.TryParse(MsgID, Result) Then
            m_MessageID = MsgID
         Else
            m_MessageID = Guid.NewGuid().ToString().ToLower
         End If 'If Guid.TryParse(MsgID, Result)

      End Sub 'New

#End Region

#Region "Public Methods"

      Public Property Body As String

      Public Property ManualSubject As String

      Public Property SendAlone As Boolean

      Public Property PreferBuffer As Boolean

      Public Property SubjectType As SUBJECTS

      Public Property Importance As MessageImportance

      Public ReadOnly Property MessageID() As String
         Get
            Return m_MessageID

         End Get
      End Property 'MessageID

#End Region

   End Class 'BaseMailMsg

   Private Class SendMailData
      Inherits StatusMonitor.DataItems.SendMailResult

#Region "Class New and Finalize"

      Public Sub New()
         Me.New(String.Empty, False)

      End Sub 'New

      Public Sub New(MsgID As String, IsTest As Boolean)

         Try
            Me.MessageID = MsgID
            Me.IsTestMessage = IsTest
            Me.DoneSignal = New ManualResetEvent(False)
            Me.CancelToken = New CancellationTokenSource

         Catch ex As Exception
            Trace.WriteLine(ex.ToString)
         End Try 'Try

      End Sub 'New

#End Region

#Region "Public Methods"

      Public Function ToBaseResult() As StatusMonitor.DataItems.SendMailResult
         Return New DataItems.SendMailResult() With {
             .MessageID = Me.MessageID,
             .ErrorMsg = Me.ErrorMsg,
             .Result = Me.Result,
             .IsTestMessage = Me.IsTestMessage
         }

      End Function 'ToBaseResult

      Public Property DoneSignal As ManualResetEvent

      Public Property CancelToken As CancellationTokenSource

#End Region

   End Class 'SendMailData

#End Region

#Region "Class New and Finalize"

   Public Sub New()

      Try
         Me.m_Stopped = False
         Me.m_Disposed = False
         Me.m_WorkThread = Nothing
         Me.m_MainLock = New Object
         Me.m_TestLock = New Object
         Me.m_SettingsLock = New Object
         Me.m_KeepAliveLock = New Object
         Me.m_MailValues = New MailSettings
         Me.m_SettingsID = CreateSettingsID()
         Me.m_TestSignal = New AutoResetEvent(False)
         Me.m_TestCancel = New ManualResetEvent(False)
         Me.m_SendSignal = New AutoResetEvent(False)
         Me.m_StopSignal = New ManualResetEvent(False)
         Me.m_KeepAliveSignal = New AutoResetEvent(False)
         Me.m_MsgQueue = New Queue(Of BaseMailMsg)
         Me.m_BufferQueue = New Queue(Of BaseMailMsg)
         Me.CreateBufferTimer()
         Me.CreateKeepAliveTimer()

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'New

#End Region

#Region "Public Events and Event Handlers"

   Public Delegate Sub SendMailCompleteEventHandler(sender As Object, e As SendMailResult)

   Public Event SendMailComplete As SendMailCompleteEventHandler

#End Region

#Region "Public Methods"

   Public Property LocalIP As String
      Get
         Return m_LocalIP
      End Get
      Set(value As String)

         If (String.IsNullOrWhiteSpace(value)) OrElse (value = IPAddress.Any.ToString) Then
            m_LocalIP = String.Empty
         Else
            m_LocalIP = value
         End If 'If (String.IsNullOrWhiteSpace(value)) OrElse

      End Set
   End Property 'LocalIP

   Public Property MailValues As MailSettings
      Get
         Return m_MailValues
      End Get
      Set(value As MailSettings)
         Dim CurrMailMode As MailModes

         Try

            'Set new values and get current mail mode
            SyncLock m_SettingsLock

               CurrMailMode = m_MailValues.MailMode

               'Set new settings...force to passed value or clear to default
               If value Is Nothing Then
                  m_MailValues = New MailSettings
               Else
                  m_MailValues = value
               End If 'If value Is Nothing Then

               'Set new settings ID so send operations see and update values on
               'next check
               m_SettingsID = CreateSettingsID()

               'If buffering disabled in settings, halt the timer...will force output
               'to start on next item transfer call
               If Not (m_MailValues.AllowBuffering) Then Me.StopBufferTimer()

               'Test for disabled mail...if so, clear all queues. Clear all queues
               'on a change in mail mode as well, otherwise signal the work thread
               'if items are waiting
               SyncLock m_MainLock

                  If Not (m_MailValues.Enabled) Then
                     ClearAllQueuedItems()

                  ElseIf CurrMailMode <> m_MailValues.MailMode Then
                     ClearAllQueuedItems()

                  ElseIf (m_WorkThread IsNot Nothing) AndAlso (m_WorkThread.IsAlive) AndAlso
                     (m_MsgQueue.Count > 0) Then

                     m_SendSignal.Set()

                  End If 'If Not (m_MailValues.Enabled) Then

               End SyncLock 'm_MainLock

            End SyncLock 'm_SettingsLock

         Catch ex As Exception
            Trace.WriteLine(ex.ToString)
         End Try 'Try

      End Set
   End Property 'MailValues

   Public Property RaiseFailedSendsOnly As Boolean = False

   Private Function CreateSettingsID() As String
      Return Guid.NewGuid().ToString.ToLower

   End Function 'CreateSettingsID

   Protected Overridable Overloads Sub Dispose(disposing As Boolean)

      Try
         'Check for prior disposal...don't do anything more if we have been here before
         If (Me.m_Disposed) Then Exit Sub
         Me.m_Disposed = True

         'Dispose of managed resources...only do this if called
         'through Dispose, not through Finalize
         If (disposing) Then
            Me.StopMailManager()
            Me.DestroyBufferTimer()
            Me.DestroyKeepAliveTimer()
            Me.DestroySignals()
         End If 'If disposing

      Catch ex As Exception
         'Eat the exception

      End Try 'Try

   End Sub 'Dispose

   Public Overloads Sub Dispose() Implements IDisposable.Dispose

      Try
         'Call the overloaded Dispose method
         Me.Dispose(True)

         'Tell .Net to not call this object's finalize method since resources
         'have already been released
         GC.SuppressFinalize(Me)

      Catch ex As Exception
         'Eat the exception

      End Try 'Try

   End Sub 'Dispose

   Private Sub DestroySignals()

      Try
         'Destroy reset events
         If (Me.m_StopSignal IsNot Nothing) Then
            Me.m_StopSignal.Dispose()
            Me.m_StopSignal = Nothing
         End If 'If (Me.m_StopSignal IsNot Nothing)

         If (Me.m_SendSignal IsNot Nothing) Then
            Me.m_SendSignal.Dispose()
            Me.m_SendSignal = Nothing
         End If 'If (Me.m_SendSignal IsNot Nothing)

         If (Me.m_KeepAliveSignal IsNot Nothing) Then
            Me.m_KeepAliveSignal.Dispose()
            Me.m_KeepAliveSignal = Nothing
         End If 'If (Me.m_KeepAliveSignal IsNot Nothing)

         If (Me.m_TestSignal IsNot Nothing) Then
            Me.m_TestSignal.Dispose()
            Me.m_TestSignal = Nothing
         End If 'If (Me.m_TestSignal IsNot Nothing)

         If (Me.m_TestCancel IsNot Nothing) Then
            Me.m_TestCancel.Dispose()
            Me.m_TestCancel = Nothing
         End If 'If (Me.m_TestCancel IsNot Nothing)

      Catch ex As Exception
         'Eat the exception

      End Try 'Try

   End Sub 'DestroySignals

   Public Function AddMsgToSend(BaseMsg As BaseMailMsg) As Boolean
      Dim ReturnVal As Boolean

      Try
         'If we fail, bail out
         ReturnVal = False

         'Validate incoming data
         If (BaseMsg Is Nothing) Then Return False

         'Add the incoming data to the queue...if successful
         'set the active event
         SyncLock m_MainLock
            If (m_WorkThread IsNot Nothing) AndAlso (m_WorkThread.IsAlive) Then
               m_MsgQueue.Enqueue(BaseMsg)
               m_SendSignal.Set()
               ReturnVal = True
            End If 'If (m_WorkThread IsNot Nothing) AndAlso

         End SyncLock 'm_MainLock

         Return ReturnVal

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return ReturnVal
      End Try 'Try

   End Function 'AddMsgToSend

   Public Sub CancelTestMessage()

      Try
         SyncLock m_TestLock
            m_TestCancel.Set()
         End SyncLock 'm_TestLock

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'CancelTestMessage

   Public Function SendTestMessage(MessageID As String,
       TestVals As MailSettings) As Boolean
      Dim MsgItem As BaseMailMsg

      Try
         'If we fail, bail out
         SendTestMessage = False

         'Pass the test message and test values to the work thread.
         'The work thread will pick up the test settings (which override
         'the current settings) without changing the current settings
         SyncLock m_TestLock

            If (m_TestMsg Is Nothing) AndAlso (TestVals IsNot Nothing) AndAlso
                (m_WorkThread IsNot Nothing) AndAlso (m_WorkThread.IsAlive) Then

               'Raise the cancel test first as a way to pull a test out of
               'the work thread...we don't really care if it's done anything
               'at that point, we want to start a new test from here as quickly as
               'possible
               Call m_TestCancel.Set()

               'Create a test message to send
               MsgItem = New BaseMailMsg(MessageID)
               MsgItem.SendAlone = True
               MsgItem.Importance = MessageImportance.Low
               MsgItem.SubjectType = SUBJECTS.Manual

               MsgItem.ManualSubject = "Test Message from " & My.Application.Info.Title
               MsgItem.Body = "This is a test message from '" & My.Application.Info.Title &
                  "' to verify mail settings."

               'Try to pass the test item...only send the signal on success
               Try
                  'Assign values
                  m_TestMsg = MsgItem
                  m_TestSettings = TestVals

                  'Reset the cancel signal, then set the test signal to alert the work thread
                  m_TestCancel.Reset()
                  m_TestSignal.Set()
                  SendTestMessage = True

               Catch ex As Exception
                  m_TestMsg = Nothing
                  m_TestSettings = Nothing
               End Try 'Try

            End If 'If (m_TestMsg Is Nothing) AndAlso (TestVals IsNot Nothing) AndAlso

         End SyncLock  'm_TestLock

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Function 'SendTestMessage

   Public Function StartMailManager(StartFresh As Boolean) As Boolean
      Dim Result As Boolean
      Dim MustStart As Boolean

      Try
         'Returns True on success
         Result = True

         'Test to see if we need a worker thread created
         MustStart = False

         If (m_WorkThread Is Nothing) Then
            MustStart = True

         ElseIf Not (m_WorkThread.IsAlive) Then
            'We somehow lost the worker thread...clear
            'everything out an start from scratch
            StopMailManager()
            MustStart = True

         End If 'If (m_WorkThread Is Nothing)

         'Clear flag(s) if we need to start new
         If (MustStart) OrElse (StartFresh) Then

            SyncLock m_MainLock
               m_Stopped = False
               m_StopSignal.Reset()
               ClearAllQueuedItems()
            End SyncLock 'm_MainLock

         End If 'If (MustStart) OrElse (StartFresh)

         'Fire up the worker thread if we need to start a new
         If (MustStart) Then
            m_WorkThread = New Thread(AddressOf ProcessMailQueue)
            m_WorkThread.Start()
         End If 'If fMustStart

         Return Result

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'StartMailManager

   Public Sub StopMailManager()

      'Set the flags and events
      Try
         m_Stopped = True
         m_StopSignal.Set()

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

      'Stop the buffer timer
      Try
         Me.StopBufferTimer()
         Me.StopKeepAliveTimer()

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

      'Try to terminate the work thread if it's still alive
      Try

         If (Me.m_WorkThread IsNot Nothing) Then

            'Give the thread and orderly way out
            If (Me.m_WorkThread.IsAlive) Then

               'Abort the thread if we do not detect a graceful shutdown
               If Not Me.m_WorkThread.Join(STOP_TIMEOUT) Then Me.m_WorkThread.Abort()

            End If 'If (Me.m_WorkThread.IsAlive)

            'One way or another, our thread should be gone
            Me.m_WorkThread = Nothing

         End If 'If (Not (Me.m_WorkThread Is Nothing))

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

      'Clear any remaining items from the queue
      Try
         SyncLock m_MainLock
            ClearAllQueuedItems()
         End SyncLock 'm_MainLock

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'StopMailManager

#End Region

#Region "Private Methods"

   Private Function BuildMsgForItems(CurrSettings As MailSettings, ItemList As List(Of BaseMailMsg),
       ByRef MailMsg As MimeMessage, ByRef MessageID As String) As Boolean
      Dim ReturnVal As Boolean
      Dim CurrSubjectType As SUBJECTS
      Dim BodyStr As StringBuilder

      Try
         'Assume success, set failure flag if we need to later
         ReturnVal = True
         MailMsg = Nothing
         MessageID = String.Empty

         'Validate our data...require at least one address,
         'name of the server and a string for the body
         If (CurrSettings Is Nothing) Or (ItemList Is Nothing) Then
            ReturnVal = False
         ElseIf (ItemList.Count = 0) Then
            ReturnVal = False
         Else   'We're good to go...have something to send, who do we send it to and what server to use
            MailMsg = New MimeMessage
            MailMsg.Importance = MessageImportance.Low
            BodyStr = New StringBuilder(STOP_TIMEOUT)
            CurrSubjectType = SUBJECTS.None

            'Set the address for who sent this
            If (ReturnVal) AndAlso Not (Me.SetMsgFromAddress(CurrSettings, MailMsg)) Then ReturnVal = False

            'Set the address for who to go to
            If (ReturnVal) AndAlso Not (Me.SetMsgToAddressList(CurrSettings, MailMsg)) Then ReturnVal = False

            'Set the subject and body...we should have one individual
            'alarm or status per message...if a subject is already set
            'then we must replace the current subject if the new one has
            'a greater importance

            If (ReturnVal) Then

               For Each Msg In ItemList
                  If Not (String.IsNullOrWhiteSpace(Msg.Body)) Then

                     'Assign the message ID
                     If (String.IsNullOrWhiteSpace(MessageID)) AndAlso
                         (Not String.IsNullOrWhiteSpace(Msg.MessageID)) Then
                        MessageID = Msg.MessageID
                     End If 'If String.IsNullOrWhiteSpace(StrBuilder)

                     'Add to the body
                     If (BodyStr.Length > 0) Then
                        BodyStr.Append(ControlChars.CrLf)
                        BodyStr.Append(ControlChars.CrLf)
                     End If 'If (BodyStr.Length > 0)

                     BodyStr.Append(Msg.Body)

                     'Set the importance...if the message has a greater
                     'importance that what's currently set, replace
                     'the current value
                     Call SetMsgImportance(Msg, MailMsg)

                     'Set the subject
                     Call SetMsgSubject(Msg, MailMsg, CurrSubjectType)

                  End If 'If Not(String.IsNullOrWhiteSpace(StrAdd))

               Next Msg  'For Each Msg In ItemList

            End If  'If (ReturnVal) Then

            'Assign the aggregate string to the message body.
            'Take the string value from the passed value instead
            'of the current settings.
            If (ReturnVal) Then
               If BodyStr.Length = 0 Then
                  ReturnVal = False
               Else
                  MailMsg.Body = New TextPart("plain") With {
                     .Text = BodyStr.ToString
                  }
               End If 'If BodyStr.Length = 0
            End If 'If (ReturnVal)

         End If 'If (CurrSettings Is Nothing) Or ...

         Return ReturnVal

      Catch ex As ThreadAbortException
         ReturnVal = False
         Return False
      Catch ex As Exception
         ReturnVal = False
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'BuildMsgForItems

   Private Function CreateMailAddress(Name As String, Address As String) As MailboxAddress
      Dim ReturnVal As MailboxAddress = Nothing

      Try

         'If we .parse the address and it's invalid
         'the method drops an exception
         If ValidMailAddress(Address) Then
            If String.IsNullOrWhiteSpace(Name) Then
               ReturnVal = New MailboxAddress(String.Empty, Address)
            Else
               ReturnVal = New MailboxAddress(Name, Address)
            End If 'If String.IsNullOrWhiteSpace(Name)
         End If 'If ValidMailAddress(Address)

      Catch ex As Exception
         'Eat the error
      End Try 'Try

      Return ReturnVal

   End Function 'CreateMailAddress

   Private Function SetMsgFromAddress(CurrSettings As MailSettings, ByRef MailMsg As MimeMessage) As Boolean

      Try
         Dim FromAddress As String

         'Employ an automated address, using the domain specified in the settings
         FromAddress = BuildMailAddressString(CurrSettings.FromAddress, CurrSettings.Domain)

         'Now test and add the automated address
         Dim AutoAddress As MailboxAddress

         AutoAddress = Me.CreateMailAddress(My.Application.Info.Title, FromAddress)

         If AutoAddress IsNot Nothing Then

            MailMsg.From.Add(AutoAddress)
            Return True
         End If 'If AutoAddress IsNot Nothing

         Return False

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'SetMsgFromAddress

   Private Function SetMsgImportance(BaseMsg As BaseMailMsg, ByRef MailMsg As MimeMessage) As Boolean

      Try
         Dim Result As Boolean
         Dim NewImportance As MessageImportance
         Dim CurrImportance As MessageImportance

         'Assume success
         Result = True

         'Validate incoming data
         If (BaseMsg Is Nothing) Or (MailMsg Is Nothing) Then
            Result = False

         Else

            NewImportance = BaseMsg.Importance
            CurrImportance = MailMsg.Importance

            Select Case NewImportance

               Case MessageImportance.High
                  MailMsg.Importance = NewImportance

               Case MessageImportance.Normal
                  If CurrImportance = MessageImportance.High Then
                  Else
                     MailMsg.Importance = NewImportance
                  End If 'If CurrImportance = MessageImportance.High

               Case MessageImportance.Low

                  If Not (CurrImportance = MessageImportance.High) And
                      Not (CurrImportance = MessageImportance.Normal) Then

                     MailMsg.Importance = NewImportance
                  End If 'If Not (CurrImportance = MessageImportance.High) And ...

            End Select 'Select Case NewImportance

         End If 'If (BaseMsg Is Nothing) Or (MailMsg Is Nothing)

         'Return success/fail
         Return Result

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'SetMsgImportance

   Private Function SetMsgSubject(BaseMsg As BaseMailMsg, ByRef MailMsg As MimeMessage,
       ByRef CurrSubjectType As SUBJECTS) As Boolean

      Try
         Dim Result As Boolean
         Dim NewSubjectType As SUBJECTS
         Dim SubjectList As List(Of SUBJECTS)

         'Assume success
         Result = True

         'Validate items
         If (BaseMsg Is Nothing) Or (MailMsg Is Nothing) Then
            Result = False

         Else
            If MailMsg.Subject Is Nothing Then MailMsg.Subject = ""

            'Assign the message subject...replace what's already in
            'place if the current is higher priority than the existing
            SubjectList = New List(Of SUBJECTS) From
               {
                  SUBJECTS.None,
                    SUBJECTS.Normal,
                    SUBJECTS.Warning,
                    SUBJECTS.Failure,
                    SUBJECTS.Alarm,
                    SUBJECTS.Manual
                }

            Dim CurrIndex As Integer = SubjectList.IndexOf(CurrSubjectType)
            Dim NewIndex As Integer = SubjectList.IndexOf(BaseMsg.SubjectType)

            If (NewIndex >= 0) And (NewIndex >= CurrIndex) Then

               Select Case BaseMsg.SubjectType

                  Case SUBJECTS.Manual

                     If Not (String.IsNullOrWhiteSpace(BaseMsg.ManualSubject)) Then
                        MailMsg.Subject = BaseMsg.ManualSubject
                        CurrSubjectType = SUBJECTS.Manual
                     End If 'If Not (String.IsNullOrWhiteSpace(ManualSubject))

                  Case SUBJECTS.Alarm
                     MailMsg.Subject = "Alarm Message from " & My.Application.Info.Title
                     CurrSubjectType = SUBJECTS.Alarm

                  Case SUBJECTS.Failure
                     MailMsg.Subject = "Failure Message from " & My.Application.Info.Title
                     CurrSubjectType = SUBJECTS.Failure

                  Case SUBJECTS.Warning
                     MailMsg.Subject = "Warning Message from " & My.Application.Info.Title
                     CurrSubjectType = SUBJECTS.Warning

                  Case SUBJECTS.Normal
                     MailMsg.Subject = "Message from " & My.Application.Info.Title
                     CurrSubjectType = SUBJECTS.Normal

               End Select 'Select Case CurrSubjectType

            End If

            If (String.IsNullOrWhiteSpace(MailMsg.Subject)) Then
               MailMsg.Subject = "Message from " & My.Application.Info.Title
               CurrSubjectType = SUBJECTS.Normal
            End If 'If (String.IsNullOrWhiteSpace(MailMsg.Subject)) Then

         End If 'If (BaseMsg Is Nothing) Or (MailMsg Is Nothing)

         'Return success/fail
         Return Result

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'SetMsgSubject

   Private Function SetMsgToAddressList(CurrSettings As MailSettings, ByRef MailMsg As MimeMessage) As Boolean

      Try
         Dim AddressList() As String
         Dim Index As Integer
         Dim CurrAddress As String
         Dim AddAddress As MailboxAddress

         'Assume success, set failure in the To address if need be
         Dim Result As Boolean = True

         'If no TO addresses, drop out
         If CurrSettings.ToAddressList.Length = 0 Then
            Result = False
         Else

            'Parse the list of addresses into their constituent parts
            AddressList = Split(CurrSettings.ToAddressList, ",")
            If AddressList.Count = 0 Then
               Result = False
            Else

               'Look at each address...skip any that are not valid
               For Index = 0 To AddressList.Count - 1

                  CurrAddress = Trim(AddressList(Index))

                  If Not String.IsNullOrWhiteSpace(CurrAddress) Then

                     CurrAddress = BuildMailAddressString(CurrAddress,
                         CurrSettings.Domain)

                     AddAddress = Me.CreateMailAddress(String.Empty, CurrAddress)
                     If AddAddress IsNot Nothing Then
                        MailMsg.To.Add(AddAddress)
                     End If 'If AddAddress IsNot Nothing

                  End If 'If Not String.IsNullOrWhiteSpace(CurrAddress)

               Next Index  'For Index = 0 To AddressList.Count - 1

               'Confirm data
               If MailMsg.To.Count = 0 Then Result = False
            End If 'If AddressList.Count = 0 Then
         End If 'If CurrSettings.ToAddressList.Length = 0 Then

         'Return success/fail
         Return Result

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'SetMsgToAddressList

   ''' <summary>
   ''' Clears out all queued messages
   ''' </summary>
   Private Function ClearAllQueuedItems() As Boolean

      Try
         'Clear all message lists and the buffer timer
         Call m_MsgQueue.Clear()
         Call m_BufferQueue.Clear()

         m_BufferTimer.Enabled = False
         m_SendSignal.Reset()

         Return True

      Catch ex As ThreadAbortException
         Return False
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'ClearAllQueuedItems

   Private Function CreateMailClient(CurrSettings As MailSettings,
       LocalEndPoint As IPEndPoint) As SmtpClient
      Dim MailClient As SmtpClient = Nothing
      Dim Success As Boolean

      Try
         'Create the client...the connection is made when the message is sent
         MailClient = New SmtpClient()
         MailClient.Timeout = CurrSettings.ServerTimeout * 1000
         If LocalEndPoint IsNot Nothing Then MailClient.LocalEndPoint = LocalEndPoint

         If CurrSettings.IgnoreCerts Then
            MailClient.CheckCertificateRevocation = False
            MailClient.ServerCertificateValidationCallback =
                AddressOf Me.ValidateCertificate
         End If 'If CurrSettings.IgnoreCerts

         'Success...return to caller
         Success = True

      Catch ex As Exception

      Finally

         'On a failure, make sure we dispose of the item
         'before it would go out of scope and die
         If Not (Success) Then DestroyMailClient(MailClient)

      End Try 'Try

      Return MailClient

   End Function 'CreateMailClient

   Private Sub DisconnectMailClient(MailClient As SmtpClient)

      Try

         'Shut down the connection and return
         If (MailClient IsNot Nothing) Then
            If (MailClient.IsConnected) Then
               MailClient.Disconnect(True)
            Else
               MailClient.Disconnect(False)
            End If 'If (MailClient.IsConnected)
         End If 'If (MailClient isNot Nothing)

      Catch ex As Exception
         'Eat the errror
      End Try

   End Sub 'DisconnectMailClient

   Private Sub DestroyMailClient(ByRef MailClient As SmtpClient)

      Try

         'Shut down the connection and return
         If (MailClient IsNot Nothing) Then
            Me.DisconnectMailClient(MailClient)
            MailClient.Dispose()
         End If 'If (MailClient isNot Nothing)

      Catch ex As Exception
         'Eat the exception
      Finally
         MailClient = Nothing
      End Try 'Try

   End Sub 'DestroyMailClient

   Private Sub DestroyStatusData(ByRef StatusData As SendMailData)

      Try
         If (StatusData IsNot Nothing) Then
            If (StatusData.DoneSignal IsNot Nothing) Then StatusData.DoneSignal.Dispose()
            If (StatusData.CancelToken IsNot Nothing) Then StatusData.CancelToken.Dispose()
         End If 'If (StatusData IsNot Nothing)

      Catch ex As Exception
         'Eat the exception
      Finally
         StatusData = Nothing
      End Try 'Try

   End Sub 'DestroyStatusData

   ''' <summary>
   ''' Picks up all items to be sent
   ''' </summary>
   Private Function GetQueueItemsForSend(CurrSettings As MailSettings) As List(Of BaseMailMsg)

      Try
         Dim CurrMsg As BaseMailMsg
         Dim ReturnList As List(Of BaseMailMsg)

         'Create the current items to send list
         ReturnList = New List(Of BaseMailMsg)

         'Lock 'n load...this via the send signal from the main thread
         SyncLock m_MainLock

            'Clean out the list for sending...this will add messages with large
            'or important data to the send queue...if we have items in the buffer
            'queue and the timer is expired, transfer all items in the buffer for sending.
            'Otherwise send a single item in the queue
            Call PrepareQueueItems(CurrSettings)

            'If we're closing don't invest any more time in adding
            'messages why we shut down
            If Not (Me.m_Stopped) Then

               'Buffer queue is set regardless of if the settings
               'still allow for buffering...allows messages set to
               'buffer when the feature was enabled to be sent
               'after the feature is disabled
               If (m_BufferQueue.Count > 0) And Not (m_BufferTimer.Enabled) Then

                  'Add all buffered items
                  While (m_BufferQueue.Count > 0)
                     CurrMsg = m_BufferQueue.Dequeue
                     ReturnList.Add(CurrMsg)
                  End While 'While (m_BufferQueue.Count > 0)

               ElseIf m_MsgQueue.Count > 0 Then

                  'Add a single item
                  CurrMsg = m_MsgQueue.Dequeue
                  ReturnList.Add(CurrMsg)

               End If 'If (m_BufferQueue.Count > 0) And Not (m_BufferTimer.Enabled)

            End If 'If (Not (Me.m_Stopped))

         End SyncLock 'm_MainLock

         'Messages ready for sending or empty
         Return ReturnList

      Catch ex As ThreadAbortException
         Return Nothing
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return Nothing
      End Try 'Try

   End Function 'GetQueueItemsForSend

   Private Function GetLocalEndPoint(Addr As String) As IPEndPoint
      Dim LocalAddr As IPAddress = Nothing
      Dim LocalEndPoint As IPEndPoint = Nothing

      Try

         If Not (String.IsNullOrWhiteSpace(Addr)) AndAlso Not (Addr = IPAddress.Any.ToString) AndAlso
             ValidIPSyntax(Addr) AndAlso IPAddress.TryParse(Addr, LocalAddr) Then

            LocalEndPoint = New IPEndPoint(LocalAddr, 0)
         End If 'If Not (String.IsNullOrWhiteSpace(Addr)) AndAlso

      Catch ex As Exception
         'Eat the exception
      End Try 'Try

      Return LocalEndPoint

   End Function 'GetLocalEndPoint

   Private Function PerformSendMailItems(CurrSettings As MailSettings,
       LocalAddress As String, ItemList As List(Of BaseMailMsg), IsTestMessage As Boolean,
       ByRef ActiveClient As SmtpClient) As Boolean
      Dim CloseConnection As Boolean
      Dim Success As Boolean
      Dim TaskResult As Boolean
      Dim MsgID As String = ""
      Dim MailMsg As MimeMessage = Nothing
      Dim StatusData As SendMailData = Nothing
      Dim ReusedClient As Boolean
      Dim SendTask As System.Threading.Tasks.Task = Nothing
      Dim HandleList() As WaitHandle
      Dim EndPoint As IPEndPoint
      Dim MailClient As SmtpClient = Nothing

      Try
         'Default return on a thread abort
         TaskResult = False

         'Check for fail of stop
         If (Me.m_Stopped) Then Return False

         'Validate data
         If (CurrSettings Is Nothing) Or
             (ItemList Is Nothing) OrElse (ItemList.Count <= 0) Then

            Return False
         End If 'If (CurrSettings Is Nothing) Or

         'Close the connection after the send for a test and where the send mode
         'is immediate
         If (IsTestMessage) Or (CurrSettings.MailMode = MailModes.Immediate) Then
            CloseConnection = True
         Else
            CloseConnection = False
         End If 'If (IsTestMessage) Or (CurrSettings.MailMode = MailModes.Immediate)

         'Assemble the message...if we fail send errors out to
         'the UI and leave
         Success = Me.BuildMsgForItems(CurrSettings, ItemList,
              MailMsg, MsgID)

         'Initialize the outgoing data...the class constructor assigns
         'a new signal object
         StatusData = New SendMailData(MsgID, IsTestMessage)

         If Not (Success) Then
            'Set the error...indicate failure, bail out
            StatusData.ErrorMsg = "Unable to build mail message.  Settings may be invalid."
            RaiseEvent SendMailComplete(Me, StatusData.ToBaseResult)

         ElseIf (Not (Me.m_Stopped) And (MailMsg IsNot Nothing)) Then

            'Get the local endpoint...we'll use null settings on a fail
            'since we can't get an address
            EndPoint = GetLocalEndPoint(LocalAddress)

            'Open the connection and send the mail...a second pass is made
            'if a reused active client fails
            For Counter = 1 To If(ActiveClient Is Nothing, 1, 2)

               Try

                  'Figure out what to do with the active client...if we have one-and-its
                  'connected-then use that...otherwise create a new connection
                  If ActiveClient Is Nothing Then
                     MailClient = Me.CreateMailClient(CurrSettings, EndPoint)
                  ElseIf ActiveClient.IsConnected Then
                     ReusedClient = True
                     MailClient = ActiveClient
                  Else
                     'Active client isn't connected...disconnect it and make a new connection
                     Me.DestroyMailClient(ActiveClient)
                     MailClient = Me.CreateMailClient(CurrSettings, EndPoint)
                  End If 'If ActiveClient Is Nothing

                  'Make sure we have a client and the mailer is up and running
                  If Not (Me.m_Stopped) And (MailClient IsNot Nothing) Then

                     'Initialize fresh status data for the second pass
                     If Counter > 1 Then
                        If (SendTask Is Nothing) Then Me.DestroyStatusData(StatusData)
                        StatusData = New SendMailData(MsgID, IsTestMessage)
                     End If 'If Counter > 1

                     'Attempt to start a send task
                     ReDim HandleList(If(IsTestMessage, 2, 1))
                     HandleList(0) = Me.m_StopSignal
                     If (IsTestMessage) Then HandleList(2) = Me.m_TestCancel
                     HandleList(1) = StatusData.DoneSignal
                     Dim Timeout As Integer = CurrSettings.ServerTimeout * 1000 + EXTRA_WAIT_TIMEOUT

                     'Start the send task to instantiate the send
                     'result object and process the send in a thread
                     SendTask = System.Threading.Tasks.Task.Run(
                          Sub() SendMailMsg(CurrSettings, MailClient,
                          MailMsg, StatusData, CloseConnection))

                     If (WaitHandle.WaitAny(HandleList, Timeout) <> 1) Then

                        If Not (StatusData.Result) Then
                           StatusData.CancelToken.Cancel()
                           StatusData.ErrorMsg = "Attempt to send mail timed out or was canceled."
                        End If 'If Not (StatusData.Result)

                     End If 'If (WaitHandle.WaitAny(HandleList, Timeout) <> 1)

                     'Get the task result.  One way or another, ensure the send task is
                     'dead if we have a return that's true and we don't set the cancel
                     TaskResult = StatusData.Result
                     If (SendTask.Wait(EXTRA_WAIT_TIMEOUT)) Then
                        SendTask.Dispose()
                        SendTask = Nothing
                     End If 'If (results)
                  End If 'If Not(Me.m_Stopped) And (MailClient IsNot Nothing)

               Catch ex As ThreadAbortException
               Catch ex As Exception
                  Trace.WriteLine(ex.ToString)
               Finally
                  StatusData.CancelToken.Cancel()

                  'Destroy the connection
                  If (CloseConnection) Or Not (TaskResult) Then DestroyMailClient(MailClient)

                  'Make sure our client status is set and we release the connection ref
                  ActiveClient = MailClient

               End Try

               'Jump out on success, on stop or when we did not reuse an active client
               If (TaskResult) Or (Me.m_Stopped) Or Not (ReusedClient) Then Exit For

            Next Counter

            'Pass back a complete event if the send failed or have a setting that flags
            'us to always send, regardless of mail result.  We always pass a value
            'back if we are here for a test message
            If (IsTestMessage) Or
                Not (TaskResult) Or Not (RaiseFailedSendsOnly) Then
               RaiseEvent SendMailComplete(Me, StatusData.ToBaseResult)
            End If 'If (IsTestMessage) Or

         End If 'If Not (Success)

         'Release the status signals once no send task still holds them
         If (SendTask Is Nothing) Then Me.DestroyStatusData(StatusData)

         'Clean up as we leave
         If (MailMsg IsNot Nothing) Then
            MailMsg.Dispose()
            MailMsg = Nothing
         End If 'If (MailMsg IsNot Nothing)

      Catch ex As ThreadAbortException
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

      Return TaskResult

   End Function 'PerformSendMailItem

   Private Sub PrepareQueueItems(CurrSettings As MailSettings)

      Try
         Dim CurrMsg As BaseMailMsg
         Dim IsBuffered As Boolean

         Do Until IsBuffered

            'Confirm mail is enabled...if not, clear all
            'outgoing queues and leave
            If Not (CurrSettings.Enabled) Then
               ClearAllQueuedItems()
               IsBuffered = True

            ElseIf m_MsgQueue.Count = 0 Then
               IsBuffered = True

            Else
               'Pull the next data item
               CurrMsg = m_MsgQueue.Peek

               If (CurrMsg.SendAlone) Then

                  'Always send data after the current active data
                  IsBuffered = True

               ElseIf Not (CurrSettings.AllowBuffering) Then

                  'We do not buffer...send everything
                  IsBuffered = True

               ElseIf (m_BufferTimer.Enabled) Or (m_BufferQueue.Count > 0) Then

                  'Buffer this value...the timer is performing an initial timeout
                  'or we already have items in the queue.  We send all the items
                  'in the queue once the queued values timeout
                  CurrMsg = m_MsgQueue.Dequeue
                  m_BufferQueue.Enqueue(CurrMsg)

               ElseIf CurrMsg.PreferBuffer Then

                  'If set to buffer, add to the buffer queue and start the timer
                  'otherwise go ahead and send this value
                  CurrMsg = m_MsgQueue.Dequeue
                  m_BufferQueue.Enqueue(CurrMsg)

                  'Bump the timer if present
                  Call StartBufferTimer(CurrSettings)

               Else
                  'If we are here, send this value even though we are
                  'checking for buffers
                  IsBuffered = True
               End If 'If (CurrMsg.SendAlone)
            End If 'If Not (CurrSettings.Enabled)

         Loop 'Loop Until IsBuffered = True

      Catch ex As ThreadAbortException
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try

   End Sub 'PrepareQueueItems

   Private Sub ProcessMailQueue()
      Dim ExitLoop As Boolean
      Dim SignalIndex As Integer
      Dim CurrSettingsID As String
      Dim CurrLocalIP As String
      Dim TestLocalIP As String
      Dim SendResult As Boolean
      Dim SendAlone As Boolean
      Dim CurrSettings As MailSettings
      Dim LocalSettings As MailSettings
      Dim MailData As List(Of BaseMailMsg)
      Dim MailClient As SmtpClient = Nothing

      Dim SignalArray(3) As WaitHandle

      Try
         'Clear the flags set in the event we abort
         ExitLoop = False
         CurrSettingsID = String.Empty
         LocalSettings = Nothing
         CurrLocalIP = Me.m_LocalIP

         'Assign handles to the signal array
         SignalArray(0) = Me.m_StopSignal
         SignalArray(1) = Me.m_TestSignal
         SignalArray(2) = Me.m_SendSignal
         SignalArray(3) = Me.m_KeepAliveSignal

         'Kick into a loop that's processing until we get the stop signal
         While Not (ExitLoop)
            Try

               'Bail out on our exit condition
               If (Me.m_Stopped) Then
                  ExitLoop = True
               Else

                  MailData = Nothing
                  SendResult = False
                  SendAlone = False
                  CurrSettings = Nothing
                  TestLocalIP = String.Empty

                  'Wait for someone to tell us something
                  SignalIndex = WaitHandle.WaitAny(SignalArray)

                  'Bail out if we stop
                  If (Me.m_Stopped) Then
                     ExitLoop = True
                  Else

                     Select Case SignalIndex

                        Case 1
                           'A test signal...send the test message on its own
                           'connection and leave
                           SyncLock m_TestLock
                              If m_TestMsg IsNot Nothing Then

                                 Try

                                    'Add the test message to the test message list, copy the test settings to the
                                    'current settings structure and copy off
                                    'the local IP
                                    MailData = New List(Of BaseMailMsg)
                                    MailData.Add(m_TestMsg)
                                    CurrSettings = m_TestSettings.Clone
                                    TestLocalIP = Me.m_LocalIP

                                 Catch ex As ThreadAbortException
                                    ExitLoop = True
                                 Catch ex As Exception
                                    Trace.WriteLine(ex.ToString)
                                 Finally
                                    'Make sure test mode is cleared
                                    m_TestMsg = Nothing
                                    m_TestSettings = Nothing
                                 End Try 'Try
                              End If ' (m_TestMsg IsNot Nothing)

                           End SyncLock ' m_TestLock

                           If ExitLoop Then
                              'We get a thread abort...not likely, but who knows?
                           Else
                              'Now send the message
                              SendResult = PerformSendMailItems(CurrSettings, TestLocalIP,
                                    MailData, True, Nothing)

                           End If 'If ExitLoop

                        Case 2
                           'A normal send signal.  Fetch the current settings and
                           'see if we need to send out data.

                           'Update our local settings structure if we start or have a settings change.
                           'Compare by local IP as well since static monitoring data depends
                           'on a clear set of data when the interface card has been changed
                           'or the service's state has changed.
                           If (LocalSettings Is Nothing) Or
                               (CurrSettingsID <> m_SettingsID) Or
                               (CurrLocalIP <> Me.m_LocalIP) Then

                              SyncLock m_SettingsLock
                                 LocalSettings = m_MailValues.Clone
                                 CurrSettingsID = m_SettingsID
                                 CurrLocalIP = Me.m_LocalIP
                              End SyncLock 'm_SettingsLock

                              'If we have a settings change, stop the keep alive timer, close
                              'out the connection and start over again
                              Me.StopKeepAliveTimer()
                              Me.DestroyMailClient(MailClient)
                           End If 'If CurrSettings Is Nothing) Or ...

                           'Fetch any items to send
                           MailData = Me.GetQueueItemsForSend(LocalSettings)

                           'Determine if we send this message alone or not
                           If (MailData IsNot Nothing) AndAlso (MailData.Count = 1) Then _
                               SendAlone = MailData(0).SendAlone

                           'Now send...
                           SendResult = PerformSendMailItems(LocalSettings, CurrLocalIP,
                              MailData, False, MailClient)

                           'Set off the status timers...if the send is good and there's still
                           'something to send, start the timer.  On error, clear out any sends
                           'in the buffer
                           Me.SetSignalsAfterSend(SendResult, SendAlone)

                           're-start the timer if things are active and we are still connected
                           If (SendResult) AndAlso (MailClient IsNot Nothing) AndAlso
                               (MailClient.IsConnected) Then

                              Me.RestartKeepAliveTimer()

                           End If 'If (SendResult) AndAlso

                        Case 3
                           'A keep alive...test to see if we keep alive or close the connection
                           'but only if we're still using the local IP that created the connection.
                           'If we have a new IP, do not perform a keep alive...let the connection
                           'go down and pick up a fresh connection using the new IP
                           If MailClient Is Nothing Then

                              'No connection to keep alive, stop the timer
                              Me.StopKeepAliveTimer()

                           ElseIf (Me.m_KeepAliveCount = 0) OrElse
                                Not (MailClient.IsConnected) OrElse
                                (CurrLocalIP <> Me.m_LocalIP) Then

                              'We either dropped the connection or are at the end of the
                              'allotted keep alive time...stop the timer and disconnect
                              Me.StopKeepAliveTimer()
                              Me.DestroyMailClient(MailClient)
                           End If

                     End Select ' Select Case SignalIndex

                  End If 'If (Me.m_Stopped)
               End If 'if (Me.m_Stopped)

            Catch ex As ThreadAbortException
               ExitLoop = True
            Catch ex As Exception
               Trace.WriteLine(ex.ToString)
            Finally
               If (Me.m_Stopped) Then
                  ExitLoop = True
                  StopKeepAliveTimer()
                  DestroyMailClient(MailClient)
               End If 'If (Me.m_Stopped)
            End Try 'Try

         End While 'While Not (ExitLoop)

      Catch ex As ThreadAbortException
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'ProcessMailQueue

   Private Sub SendMailMsg(CurrSettings As MailSettings, MailClient As SmtpClient,
       MailMsg As MimeMessage, MsgData As SendMailData, CloseConnection As Boolean)
      Dim ReturnVal As Boolean
      Dim SecureOption As MailKit.Security.SecureSocketOptions
      Dim CancelToken As System.Threading.CancellationToken = Nothing

      Try
         'Assume failure on the send
         ReturnVal = False

         'Only send if:  1.) Everything is valid.  2.) We aren't canceling the task.
         'We can see what happened with the task result once we leave the routine
         If (MailClient IsNot Nothing) And (MailMsg IsNot Nothing) And
             (CurrSettings IsNot Nothing) And (MsgData IsNot Nothing) Then

            'Assign the cancel token
            CancelToken = MsgData.CancelToken.Token

            'Convert the secured settings to enumeration
            Select Case CurrSettings.SecureType
               Case SecureMailTypes.Unsecured
                  SecureOption = MailKit.Security.SecureSocketOptions.None
               Case SecureMailTypes.SSL_Auto
                  SecureOption = MailKit.Security.SecureSocketOptions.StartTlsWhenAvailable
               Case SecureMailTypes.SSL_TLS
                  SecureOption = MailKit.Security.SecureSocketOptions.StartTls
               Case SecureMailTypes.SSL_TLS_Always
                  SecureOption = MailKit.Security.SecureSocketOptions.SslOnConnect
               Case Else
                  SecureOption = MailKit.Security.SecureSocketOptions.Auto
            End Select 'Select Case CurrSettings.Secure

            'Make sure we connected
            If (Not MailClient.IsConnected) AndAlso Not (CancelToken.IsCancellationRequested) Then _
                Call MailClient.Connect(CurrSettings.Host,
                        CurrSettings.Port, SecureOption, CancelToken)

            'Check for authenticated access
            If (CurrSettings.AuthRequired) And Not (MailClient.IsAuthenticated) AndAlso
                Not (CancelToken.IsCancellationRequested) Then _
                Call MailClient.Authenticate(CurrSettings.UserName, CurrSettings.Passwd, CancelToken)

            'Only send if we remain authenticated and we aren't canceling the task
            If Not (CancelToken.IsCancellationRequested) Then

               'Send the mail
               Call MailClient.Send(MailMsg, CancelToken)

               'Flag success if we weren't canceled
               If Not (CancelToken.IsCancellationRequested) Then
                  ReturnVal = True
                  MsgData.Result = True
               End If

            End If 'If Not (CancelToken.IsCancellationRequested)
         End If 'If (MailClient IsNot Nothing) And ...

      Catch ex As ThreadAbortException
      Catch ex As Exception
         If (MsgData IsNot Nothing) AndAlso Not (MsgData.Result) Then _
         MsgData.ErrorMsg = ex.Message
      Finally

         'Get rid of the connection if we are not keeping
         'the connection open OR we failed the send
         If (CloseConnection) Or Not (ReturnVal) Then _
         Me.DisconnectMailClient(MailClient)

         'Confirm done
         If (MsgData IsNot Nothing) Then MsgData.DoneSignal.Set()

      End Try 'Try

   End Sub 'SendMailMsg

   Private Sub SetSignalsAfterSend(SendResult As Boolean, SendAlone As Boolean)
      Dim StartBuffer As Boolean
      Dim CurrSettings As MailSettings = Nothing

      Try
         'Grab the current settings...do it separate from running in the
         'main synclock so we bypass by getting in a lock at the same
         'time we request the signal for more work
         If Not (Me.m_Stopped) Then
            SyncLock m_SettingsLock
               CurrSettings = m_MailValues.Clone
            End SyncLock 'm_SettingsLock
         End If 'If Not (Me.m_Stopped)

         'Lock down and evaluate the queue status...and set the events
         SyncLock m_MainLock

            If (Not (Me.m_Stopped)) And (CurrSettings IsNot Nothing) Then
               If Not (CurrSettings.Enabled) Then

                  'Turn off mailing...do no add any more items to the
                  'outgoing mail queue
                  ClearAllQueuedItems()

               Else
                  'Flag that we'll want to start the buffer timer
                  StartBuffer = True

                  'Fire off the buffered values if we have expired the timer
                  If (m_BufferQueue.Count > 0) And Not (m_BufferTimer.Enabled) Then

                     'Bump the send signal and flag not to start the buffer timer
                     'after the transfer...there's no point in starting it up if we
                     'send all the buffered values
                     m_SendSignal.Set()
                     StartBuffer = False

                  ElseIf (m_MsgQueue.Count > 0) Then

                     'Something to send...set the signal and start the buffer timer if need be
                     m_SendSignal.Set()
                  End If 'If (m_BufferQueue.Count > 0) And Not (m_BufferTimer.Enabled)

                  'Flag to start the buffer timer if all checks out
                  If (StartBuffer) AndAlso (CurrSettings.AllowBuffering) AndAlso
                      (SendResult) And Not (SendAlone) AndAlso Not (m_BufferTimer.Enabled) Then

                     Call StartBufferTimer(CurrSettings)
                  End If 'If (StartBuffer) AndAlso (CurrSettings.AllowBuffering) and...

               End If 'If Not (CurrSettings.Enabled)

            End If 'If Not(Me.m_Stopped) And (CurrSettings IsNot Nothing) Then

         End SyncLock 'm_MainLock

      Catch ex As ThreadAbortException
      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'SetSignalsAfterSend

   Private Function ValidateCertificate(sender As Object,
       certificate As X509Certificate, chain As X509Chain,
       sslPolicyErrors As SslPolicyErrors) As Boolean

      'Implements a non auth condition
      Return True

   End Function 'ValidateCertificate

#End Region

#Region "Send Buffer Routines"

#Region "Private Data Items"

   Private m_SettingsLock As Object    'Locks down access to the program settings
   Private m_MainLock As Object  'Locks down the routine which sets worker thread statuses
   Private m_SettingsID As String = "" 'ID of current settings.  Compared with the work thread's
   'copy to see if settings have changed

   Private m_LocalIP As String = ""   'Local IP address used on a particular send

   Private m_MailValues As MailSettings   'Settings used to send log messages

   Private m_SendSignal As AutoResetEvent  'Set to signal that we have new data
   'to send
   Private m_StopSignal As ManualResetEvent   'Dropped signal to break threads out of a wait state

   Private m_MsgQueue As Queue(Of BaseMailMsg)   'Current queue of messages not assigned to the
   'buffer queue for timeout.  Not used when buffering is disabled
   Private m_BufferQueue As Queue(Of BaseMailMsg)    'Current list of messages which are buffered
   'awaiting the expiration of the timeout buffer timer

   Private m_BufferTimer As System.Timers.Timer   'Timer set to buffer data flow to save on
   'extraneous email messaging...we buffer messages within the buffer timeout
   'number of seconds in order to stage a small set of status reports

   Private m_WorkThread As Thread    'Thread which performs the transactions
   Private m_Stopped As Boolean  'Set when we wish to close down the thread...transfers are suspended
   Private m_Disposed As Boolean  'Set when the Dispose method is called...the object is unreachable

#End Region

#Region "Buffer Timer Methods"

   Private Sub BufferTimerEvent(source As Object, e As ElapsedEventArgs)

      Try
         'Stop the timer...the while loop will see if we have anything left to send
         'and no timer will be active.  If we have something to send then the
         'timer will start back up again via a send trigger exercised from the
         'signal check in the main send concept
         StopBufferTimer()

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'BufferTimerEvent

#End Region

#Region "Buffer Timer Support Methods"

   Private Function CreateBufferTimer() As Boolean

      Try
         'Create timer...settings provided during the send routine...this thing
         'never repeats unless a send occurs beforehand
         m_BufferTimer = New System.Timers.Timer
         m_BufferTimer.AutoReset = True
         m_BufferTimer.Enabled = False
         AddHandler m_BufferTimer.Elapsed, AddressOf Me.BufferTimerEvent

         'Success
         Return True

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'CreateBufferTimer

   Private Function DestroyBufferTimer() As Boolean

      Try
         SyncLock m_MainLock   'Block access to m_BufferTimer in a mutex so it is destroyed and set
            'to Nothing before the queue routines can address it again

            'Destroy timer
            If (m_BufferTimer IsNot Nothing) Then
               m_BufferTimer.Enabled = False
               RemoveHandler m_BufferTimer.Elapsed, AddressOf Me.BufferTimerEvent
               m_BufferTimer.Dispose()
               m_BufferTimer = Nothing
            End If 'If (m_BufferTimer IsNot Nothing)

         End SyncLock 'm_MainLock

         'Success
         Return True

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'DestroyBufferTimer

   Private Function StartBufferTimer(CurrSettings As MailSettings) As Boolean

      Try
         SyncLock m_MainLock  'Mutex with the queue routines

            If (m_BufferTimer IsNot Nothing) Then
               If (m_BufferTimer.Enabled) Then

                  'Already enabled...just return success
                  Return True

               ElseIf (CurrSettings IsNot Nothing) AndAlso (CurrSettings.AllowBuffering) Then

                  'Start the buffer timer
                  m_BufferTimer.Interval = CurrSettings.BufferTimeout * 1000
                  m_BufferTimer.Enabled = True

                  'Success
                  Return True
               End If 'If (m_BufferTimer.Enabled)

            End If 'If (m_BufferTimer IsNot Nothing)

         End SyncLock 'm_MainLock

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Function 'StartBufferTimer

   Private Function StopBufferTimer() As Boolean

      Try
         SyncLock m_MainLock  'Mutex with the queue routines

            If (m_BufferTimer IsNot Nothing) Then
               If (m_BufferTimer.Enabled) Then

                  'Disable the buffer timer and set the send signal event
                  m_BufferTimer.Enabled = False

                  'Trigger the send event to check for incoming data
                  m_SendSignal.Set()

               End If 'If (m_BufferTimer.Enabled)

            End If 'If (m_BufferTimer IsNot Nothing)

         End SyncLock 'm_MainLock

         'Success
         Return True

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'StopBufferTimer

#End Region

#End Region

#Region "Keep Alive Variables"

   Private m_KeepAliveTimer As System.Timers.Timer
   Private m_KeepAliveCount As Integer
   Private m_KeepAliveLock As Object
   Private m_KeepAliveSignal As AutoResetEvent

#End Region

#Region "Keep Alive Routines"

   Private Function CreateKeepAliveTimer() As Boolean

      Try
         'Enable keep alive count first thing
         m_KeepAliveCount = 0

         'Create timer...fires at the keep alive interval
         m_KeepAliveTimer = New System.Timers.Timer
         m_KeepAliveTimer.Interval = KEEP_ALIVE_INTERVAL
         m_KeepAliveTimer.AutoReset = True
         m_KeepAliveTimer.Enabled = False
         AddHandler m_KeepAliveTimer.Elapsed, AddressOf Me.KeepAliveTimerEvent

         'Success
         Return True

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'CreateKeepAliveTimer

   Private Function DestroyKeepAliveTimer() As Boolean

      Try
         SyncLock m_KeepAliveLock   'Block access to m_KeepAliveTimer in a mutex so it is destroyed and set
            'to Nothing before it is addressed again

            'Destroy timer first thing
            If (m_KeepAliveTimer IsNot Nothing) Then
               m_KeepAliveTimer.Enabled = False
               RemoveHandler m_KeepAliveTimer.Elapsed, AddressOf Me.KeepAliveTimerEvent
               m_KeepAliveTimer.Dispose()
               m_KeepAliveTimer = Nothing
            End If 'If (m_KeepAliveTimer IsNot Nothing)

         End SyncLock 'm_KeepAliveLock

         'Success
         Return True

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
         Return False
      End Try 'Try

   End Function 'DestroyKeepAliveTimer

   Private Sub KeepAliveTimerEvent(source As Object, e As ElapsedEventArgs)

      Try

         'Grab the timer lock and set the signal for the work thread
         'to check the connection
         SyncLock m_KeepAliveLock
            If Not (m_Stopped) And Not (m_Disposed) Then
               If m_KeepAliveCount > 0 Then
                  m_KeepAliveCount -= 1
                  m_KeepAliveSignal.Set()
               End If 'If m_KeepAliveCount > 0
            End If 'If Not (m_Stopped) And Not (m_Disposed)
         End SyncLock

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'KeepAliveTimerEvent

   Private Sub RestartKeepAliveTimer()

      Try
         SyncLock m_KeepAliveLock

            If (m_KeepAliveTimer IsNot Nothing) Then
               m_KeepAliveTimer.Enabled = False
               m_KeepAliveCount = KEEP_ALIVE_COUNT
               m_KeepAliveSignal.Reset()

               If Not (m_Stopped) And Not (m_Disposed) Then m_KeepAliveTimer.Enabled = True

            End If 'If (m_KeepAliveTimer IsNot Nothing)

         End SyncLock

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'RestartKeepAliveTimer

   Private Sub StopKeepAliveTimer()

      Try
         SyncLock m_KeepAliveLock

            If (m_KeepAliveTimer IsNot Nothing) Then
               m_KeepAliveTimer.Enabled = False
               m_KeepAliveSignal.Reset()
               m_KeepAliveCount = 0
            End If 'If (m_KeepAliveTimer IsNot Nothing)

         End SyncLock

      Catch ex As Exception
         Trace.WriteLine(ex.ToString)
      End Try 'Try

   End Sub 'StopKeepAliveTimer

#End Region

#Region "Test Variables"

   Private m_TestLock As Object
   Private m_TestSettings As MailSettings
   Private m_TestSignal As AutoResetEvent
   Private m_TestCancel As ManualResetEvent
   Private m_TestMsg As BaseMailMsg = Nothing

#End Region

End Class 'MailManager
