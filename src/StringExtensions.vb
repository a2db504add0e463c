' String helpers for masking an ID number, rotating characters and taking raw UTF-16 bytes.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Public Module StringExtensions

    <Extension()>
    Public Function MaskSocial(this As String) As String
        ' Four leading spaces keep Right from running short, so "12" gives "***-**-  12".
        Return "***-**-" & Right("    " + this, 4)
    End Function

    <Extension()>
    Public Function Rotate(ByVal this As String, ByVal count As Integer) As String
        If this.Length <= 1 OrElse count Mod this.Length = 0 Then Return this
        While count < 0
            ' Negative counts rotate right, so "abcde" with -1 becomes 4, giving "eabcd".
            count += this.Length
        End While
        count = count Mod this.Length
        Return this.Substring(count) & this.Substring(0, count)
    End Function

    <Extension()>
    Public Function ToBytes(this As String) As Byte()
        ' Each char gives two bytes, copied in memory order.
        Dim bytes(this.Length * Text.UnicodeEncoding.CharSize - 1) As Byte
        Buffer.BlockCopy(this.ToCharArray(), 0, bytes, 0, bytes.Length)
        Return bytes
    End Function

End Module
