' Stand-in for Nortavio.LogWriters.FileStreamWithBackup, written for this project from its use in
' the client's Application.vb: a file stream that, when a write would take the file past its
' maximum length, moves the contents to a backup (name.1.ext, older ones shifted to .2, .3 ...;
' at most MaxFileCount files in all) and starts the file afresh.
Imports System.IO

Namespace Nortavio.LogWriters
    Public Class FileStreamWithBackup
        Inherits FileStream

        Private ReadOnly m_Path As String
        Private ReadOnly m_MaxFileLength As Long
        Private ReadOnly m_MaxFileCount As Integer

        Public Sub New(FilePath As String, MaxFileLength As Long, MaxFileCount As Integer, Mode As FileMode, Share As FileShare)
            ' Append is opened as read/write at the end, so the contents can be read back for the backup
            MyBase.New(FilePath, If(Mode = FileMode.Append, FileMode.OpenOrCreate, Mode), FileAccess.ReadWrite, Share)
            m_Path = FilePath
            m_MaxFileLength = MaxFileLength
            m_MaxFileCount = MaxFileCount
            If Mode = FileMode.Append Then Seek(0, SeekOrigin.End)
        End Sub

        Public Overrides Sub Write(Buffer() As Byte, Offset As Integer, Count As Integer)
            If Length > 0 AndAlso Length + Count > m_MaxFileLength Then MakeBackup()
            MyBase.Write(Buffer, Offset, Count)
        End Sub

        Private Function BackupName(Number As Integer) As String
            Return Path.Combine(Path.GetDirectoryName(Path.GetFullPath(m_Path)),
                                Path.GetFileNameWithoutExtension(m_Path) & "." & Number & Path.GetExtension(m_Path))
        End Function

        Private Sub MakeBackup()
            If m_MaxFileCount > 1 Then
                File.Delete(BackupName(m_MaxFileCount - 1))
                For Number As Integer = m_MaxFileCount - 2 To 1 Step -1
                    If File.Exists(BackupName(Number)) Then File.Move(BackupName(Number), BackupName(Number + 1))
                Next
                Flush()
                Position = 0
                Using Backup As New FileStream(BackupName(1), FileMode.Create, FileAccess.Write)
                    CopyTo(Backup)
                End Using
            End If
            SetLength(0)
        End Sub
    End Class
End Namespace
