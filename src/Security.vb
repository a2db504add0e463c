' Builds random passwords and salts from a cryptographic random generator, and hashes text or
' bytes with SHA-256 after appending a salt.
Imports System.Security.Cryptography
Imports System.Text
Public Module Security

#Region "Public"

    Public Function GeneratePassword(Optional length As Integer = 8) As String
        Dim alphabet As String = "ABCDEFGHIJKLMNPQRSTUVWXYZabcdefghjkmnpqrstuvwxyz23456789@#$=+?"
        Dim r As New RNGCryptoServiceProvider()
        Dim result As New StringBuilder()
        Dim bytes(3) As Byte
        For i As Integer = 1 To length
            r.GetBytes(bytes)
            ' Four fresh random bytes per character form an unsigned value taken modulo the
            ' 62-character alphabet. For example, 130 Mod 62 gives index 6.
            Dim p As Integer = CInt(BitConverter.ToUInt32(bytes, 0) Mod CUInt(alphabet.Length))
            Dim c As Char = alphabet.Chars(p)
            result.Append(c)
        Next
        Return result.ToString()
    End Function

    Public Function GenerateSalt() As Byte()
        Dim r As New RNGCryptoServiceProvider()
        Dim salt(63) As Byte
        r.GetBytes(salt)
        Return salt
    End Function

    Public Function Hash(src As Byte(), salt As Byte()) As Byte()
        If salt Is Nothing Then
            Throw New ArgumentNullException()
        End If
        Dim srcLength As Integer = src.Length
        ' src is passed ByVal, so Resize gives this method a new array and leaves the caller's
        ' bytes unchanged. The hashed input is src followed by salt.
        Array.Resize(src, srcLength + salt.Length)
        salt.CopyTo(src, srcLength)
        Return New SHA256Managed().ComputeHash(src)
    End Function

    Public Function Hash(src As String, salt As Byte()) As Byte()
        ' Encoding.Default depends on the platform, so a stored hash only matches when it was
        ' computed with the same encoding.
        Return Hash(Encoding.Default.GetBytes(src), salt)
    End Function

#End Region

End Module
