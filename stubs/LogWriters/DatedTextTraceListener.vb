' Stand-in for Nortavio.LogWriters.DatedTextTraceListener, written for this project from its use
' in the client's Application.vb: a trace listener that writes each line to a stream with the
' date and time in front, and a blank line after each entry when AddBlankLines is set.
Imports System.IO

Namespace Nortavio.LogWriters
    Public Class DatedTextTraceListener
        Inherits TextWriterTraceListener

        Private m_AtLineStart As Boolean = True

        Public Property AddBlankLines As Boolean

        Public Sub New(Stream As Stream)
            MyBase.New(Stream)
        End Sub

        Public Overrides Sub Write(Message As String)
            If Writer Is Nothing Then Return
            If m_AtLineStart Then Writer.Write(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  ")
            Writer.Write(Message)
            m_AtLineStart = False
        End Sub

        Public Overrides Sub WriteLine(Message As String)
            Write(Message)
            If Writer Is Nothing Then Return
            Writer.WriteLine()
            If AddBlankLines Then Writer.WriteLine()
            m_AtLineStart = True
        End Sub
    End Class
End Namespace
