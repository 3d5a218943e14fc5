' Base class for trackers that holds a version number and supplies helpers to derived classes:
' text for booleans and MD5 digests of strings or byte arrays. The version comes from the
' constructor or from Initialize, and both go through SetVersion. Both hash helpers return a
' 16-byte array. For null or empty input, or when hashing throws, that array is all zeros.
Namespace Trackers
Public Class TrackBase
    'Protected Support Items
    Protected Const HASH_SIZE = 16
    Protected Const EOL As String = vbLf
    Protected Const DELIMETER As String = ","
    'Private Support Items
    Private m_Version As Integer = 0

    Public Sub New()
    End Sub

    Public Sub New(ByVal Vers As Integer)
        SetVersion(Vers)
    End Sub

    'Public Properties ------------------------------------------------

    Public ReadOnly Property Version As Integer
        Get
            Return m_Version
        End Get
    End Property

    'Public Methods ---------------------------------------------------
    Public Overridable Sub Initialize(ByVal Vers As Integer)
        SetVersion(Vers)
    End Sub

    'Private Methods --------------------------------------------------
    Private Sub SetVersion(ByVal Vers As Integer)
        ' Negative values are ignored, so the version keeps its current value (0 on a new
        ' instance).
        If Vers >= 0 Then
            m_Version = Vers
        End If
    End Sub

    'Protected Methods ------------------------------------------------
    Protected Function BoolToStringValue(ByVal value As Boolean) As String
        If value = False Then
            Return "0"
        End If
        Return "1"
    End Function

    Protected Function CreateHash(ByVal str As String) As Byte()
        ' This zero-filled buffer is the fallback result. Its size matches the 16-byte MD5 digest.
        Dim state(HASH_SIZE - 1) As Byte

        Try
            If str IsNot Nothing AndAlso str.Length > 0 Then
                Using hash As New Security.Cryptography.MD5CryptoServiceProvider()
                    ' The text is hashed as its UTF-8 bytes, so a string such as "é" contributes
                    ' two bytes.
                    state = hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(str))
                End Using
            End If
            Return state
        Catch ex As Exception
            ' The exception is only traced, not rethrown, and the caller gets the zero buffer.
            Trace.WriteLine(ex.ToString)
            Return state
        End Try
    End Function

    ''' <summary>
    ''' Works the same as the string overload but hashes the given bytes directly.
    ''' </summary>
    Protected Function CreateHash(ByVal SrcBytes() As Byte) As Byte()
        Dim state(HASH_SIZE - 1) As Byte

        Try
            If SrcBytes IsNot Nothing AndAlso SrcBytes.Length > 0 Then
                Using hash As New Security.Cryptography.MD5CryptoServiceProvider()
                    state = hash.ComputeHash(SrcBytes)
                End Using
            End If
            Return state
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return state
        End Try
    End Function

End Class
End Namespace
