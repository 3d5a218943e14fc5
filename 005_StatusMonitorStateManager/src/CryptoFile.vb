Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Stores a text encrypted under a pass phrase: AES-256 (CBC, PKCS7) with the key derived from
''' the phrase by Rfc2898DeriveBytes, and an HMAC-SHA256 over salt, IV and cipher text.
''' File layout: salt (16 bytes), IV (16 bytes), cipher text, HMAC (32 bytes).
''' A wrong phrase or a damaged file fails the HMAC check and DecryptFromFile returns False.
''' </summary>
Friend Class CryptoFile
    ''' <summary>
    ''' The salt and IV sizes fix the header, so the cipher text always starts at byte offset 32 of
    ''' the file.
    ''' </summary>
    Private Const SALT_SZ As Integer = 16
    Private Const IV_SZ As Integer = 16
    Private Const MAC_SZ As Integer = 32
    Private Const KEY_SZ As Integer = 32
    ''' <summary>
    ''' Both methods derive keys with this count; changing it makes every file written before
    ''' unreadable, since the keys come out different.
    ''' </summary>
    Private Const ITERATIONS As Integer = 10000

    Private m_Phrase As String

    Public Sub New(ByVal Phrase As String)
        m_Phrase = If(Phrase, "")
    End Sub

    Public Function EncryptToFile(ByVal FileName As String, ByVal Text As String) As Boolean
        Try
            Dim salt(SALT_SZ - 1) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create
                ' A fresh random salt for each file gives different keys each time, even for the
                ' same phrase.
                rng.GetBytes(salt)
            End Using
            Dim encKey() As Byte = Nothing, macKey() As Byte = Nothing
            DeriveKeys(salt, encKey, macKey)
            Using myAes As Aes = Aes.Create
                myAes.Key = encKey
                ' A new IV for each write means that writing the same text twice gives different
                ' cipher text.
                myAes.GenerateIV()
                Dim plain() As Byte = Encoding.UTF8.GetBytes(If(Text, ""))
                Dim cipher() As Byte
                Using enc As ICryptoTransform = myAes.CreateEncryptor
                    cipher = enc.TransformFinalBlock(plain, 0, plain.Length)
                End Using
                ' Example: a 5-byte text pads under PKCS7 to one 16-byte block, so the body is 16
                ' + 16 + 16 = 48 bytes, and the file is 80 bytes with the HMAC.
                Dim body() As Byte = salt.Concat(myAes.IV).Concat(cipher).ToArray
                Using mac As New HMACSHA256(macKey)
                    ' The HMAC covers the salt and IV as well as the cipher text, so a change to
                    ' any of them fails the check on reading; WriteAllBytes replaces an existing
                    ' file.
                    File.WriteAllBytes(FileName, body.Concat(mac.ComputeHash(body)).ToArray)
                End Using
            End Using
            Return True
        Catch ex As Exception
            ' Any failure, from key derivation to writing, is only traced, and the caller sees
            ' False.
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Public Function DecryptFromFile(ByVal FileName As String, ByRef Text As String) As Boolean
        Try
            ' Cleared first so that every False return leaves Text empty.
            Text = ""
            Dim data() As Byte = File.ReadAllBytes(FileName)
            ' A file shorter than 64 bytes cannot hold the salt, IV and HMAC. A 64-byte file holds
            ' no cipher text, which EncryptToFile never writes, because PKCS7 always adds at least
            ' one block.
            If data.Length < SALT_SZ + IV_SZ + MAC_SZ Then Return False
            ' For the 80-byte example, bodyLen is 48, the HMAC is read from byte 48 to byte 79,
            ' and the cipher text is the 16 bytes from offset 32.
            Dim bodyLen As Integer = data.Length - MAC_SZ
            Dim salt() As Byte = data.Take(SALT_SZ).ToArray
            Dim encKey() As Byte = Nothing, macKey() As Byte = Nothing
            DeriveKeys(salt, encKey, macKey)
            Dim hash() As Byte
            Using mac As New HMACSHA256(macKey)
                hash = mac.ComputeHash(data, 0, bodyLen)
            End Using
            ' The HMAC is checked before any decryption, so a wrong phrase returns False here
            ' instead of reaching the padding check.
            If Not hash.SequenceEqual(data.Skip(bodyLen)) Then Return False
            Using myAes As Aes = Aes.Create
                myAes.Key = encKey
                myAes.IV = data.Skip(SALT_SZ).Take(IV_SZ).ToArray
                Using dec As ICryptoTransform = myAes.CreateDecryptor
                    ' The cipher text starts after the salt and IV and ends where the HMAC begins.
                    Dim plain() As Byte = dec.TransformFinalBlock(data, SALT_SZ + IV_SZ, bodyLen - SALT_SZ - IV_SZ)
                    Text = Encoding.UTF8.GetString(plain)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    Private Sub DeriveKeys(ByVal Salt() As Byte, ByRef EncKey() As Byte, ByRef MacKey() As Byte)
        ' The two GetBytes calls continue one derived stream: the first 32 bytes are the AES key
        ' and the next 32 the HMAC key, so the call order must be the same for writing and
        ' reading.
        Using kdf As New Rfc2898DeriveBytes(m_Phrase, Salt, ITERATIONS)
            EncKey = kdf.GetBytes(KEY_SZ)
            MacKey = kdf.GetBytes(KEY_SZ)
        End Using
    End Sub
End Class
