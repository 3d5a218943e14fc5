' Writes timestamped messages into log files named after the day of the week, in a LogFiles folder
' under the configured data path. WriteMessage holds one lock around the whole write and picks the
' file for today's weekday. It then uses AppendToFile to decide whether to extend that file or
' start it over. A file last written on an earlier date is overwritten, so each weekday file keeps
' only its latest day's entries. Failures show up in Trace and as a False return, not as
' exceptions.
Imports System.IO

Friend Class LogFileManager
    Private Const LOG_DIRECTORY As String = "LogFiles"

    ''' <summary>
    ''' Makes calls on this instance take turns, so two threads never open the same day file at
    ''' once.
    ''' </summary>
    Private m_FileLock As New Object
    Public Property DataPath As String = ""

    Public Sub New(ByVal Data_Path As String)
        Try
            ' An empty path makes every later WriteMessage call skip writing and return False.
            _DataPath = Data_Path
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try
    End Sub

#Region " Support Functions "

    'Determine whether we are appending to an existing file or starting a new one.
    Private Function AppendToFile(ByVal FileName As String, TimeStamp As Date) As Boolean
        Try
            Dim ReturnVal As Boolean = False

            If (FileName.Length > 0) Then
                If (File.Exists(FileName)) Then
                    ' This is True only when the file was last written on today's calendar date.
                    ' For example, last week's Monday.log on a new Monday gives False, so the
                    ' caller truncates it.
                    If (File.GetLastWriteTime(FileName).Date.CompareTo(TimeStamp.Date) = 0) Then
                        ReturnVal = True
                    End If
                End If
            End If

            Return (ReturnVal)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return (False)
        End Try
    End Function
#End Region

    Public Function WriteMessage(ByVal msgStr As String) As Boolean
        Dim msgFileName As String
        Dim ioWriter As StreamWriter = Nothing
        Dim Append As Boolean
        Dim TimeStamp As Date
        Dim ReturnVal As Boolean
        Dim DirectoryName As String
        Dim FileName As String
        Dim BuildStr As String

        Try
            ReturnVal = False

            SyncLock m_FileLock
                ' An empty path or an empty message skips the write and leaves the result False.
                If ((_DataPath.Length > 0) And (msgStr.Length > 0)) Then
                    'Get system date/time.
                    TimeStamp = Date.Now

                    'Find out if we are appending to an existing file or creating a new one.
                    Append = False
                    DirectoryName = Path.Combine(_DataPath, LOG_DIRECTORY)
                    ' Naming files after the day of the week limits the log to seven files, each
                    ' reused every week.
                    FileName = TimeStamp.DayOfWeek.ToString() & ".log"
                    msgFileName = Path.Combine(DirectoryName, FileName)
                    If (File.Exists(msgFileName) = True) Then
                        Append = AppendToFile(msgFileName, TimeStamp)
                    End If

                    ' The escaped separators keep "/" and ":" literal whatever the culture. The
                    ' result is month/day/year and 24-hour time, then two spaces, then the
                    ' message.
                    BuildStr = String.Format("{0:MM\/dd\/yyyy HH\:mm\:ss}", TimeStamp) & "  " & msgStr

                    Try
                        'Check for the log directory.
                        If (Not Directory.Exists(DirectoryName)) Then
                            Directory.CreateDirectory(DirectoryName)
                        End If

                        ' With Append set to False, the file is created or truncated, which drops
                        ' the previous week's entries for this weekday.
                        ioWriter = New StreamWriter(msgFileName, Append)
                        ioWriter.WriteLine(BuildStr)
                        ' A blank line follows each entry to separate messages.
                        ioWriter.WriteLine("")
                        ioWriter.Flush()
                        ioWriter.Close()
                        ioWriter = Nothing

                        ReturnVal = True
                    Catch ex As Exception
                    Finally
                        'Make sure we close the file before we leave.
                        If (ioWriter IsNot Nothing) Then
                            ' The writer is still open here only when writing threw after it was
                            ' opened; the normal path has already closed it and set it to Nothing.
                            ioWriter.Close()
                            ioWriter = Nothing
                        End If
                    End Try
                End If
            End SyncLock

            Return (ReturnVal)
        Catch ex As Exception
            ' Exceptions outside the inner Try, such as one from a Nothing message, are written to
            ' Trace, and the method returns False.
            Trace.WriteLine(ex.ToString)
            Return (ReturnVal)
        End Try
    End Function

End Class
