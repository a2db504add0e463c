' Stand-in for SQL Server, used only to run the library's tests and example here.
' Reads the fields of one TDS request message, including the typed parameters of an RPC request.

Public Class TdsReader
    Private ReadOnly _data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte())
        _data = data
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return _data.Length - Position
        End Get
    End Property

    Public Function PeekByte() As Byte
        Return _data(Position)
    End Function

    Public Function ReadByte() As Byte
        Position += 1
        Return _data(Position - 1)
    End Function

    Public Function ReadUInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(_data, Position - 2)
    End Function

    Public Function ReadInt32() As Integer
        Position += 4
        Return BitConverter.ToInt32(_data, Position - 4)
    End Function

    Public Function ReadUInt32() As UInteger
        Position += 4
        Return BitConverter.ToUInt32(_data, Position - 4)
    End Function

    Public Function ReadInt64() As Long
        Position += 8
        Return BitConverter.ToInt64(_data, Position - 8)
    End Function

    Public Function ReadBytes(count As Integer) As Byte()
        If count < 0 OrElse count > Remaining Then Throw New InvalidOperationException("TDS message is truncated")
        Dim result(count - 1) As Byte
        Buffer.BlockCopy(_data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Function ReadUnicode(charCount As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(charCount * 2))
    End Function

    Public Function ReadBVarChar() As String
        Return ReadUnicode(ReadByte())
    End Function

    Public Function ReadUsVarChar() As String
        Return ReadUnicode(ReadUInt16())
    End Function

    ''' <summary>Skips the ALL_HEADERS block of a batch, RPC or transaction-manager request.</summary>
    Public Sub SkipAllHeaders()
        Dim total = BitConverter.ToInt32(_data, Position)
        If total >= 4 AndAlso total <= Remaining Then Position += total
    End Sub

    ' ---- RPC parameters ----

    Private Class TypeInfo
        Public Id As Byte
        Public Length As Integer     ' fixed size, or maximum length from TYPE_INFO
        Public LengthKind As Integer ' 0 fixed, 1 byte, 2 ushort, 4 long, 8 PLP
        Public Scale As Integer
        Public IsUnicode As Boolean
    End Class

    ''' <summary>Reads ParamName, StatusFlags, TYPE_INFO and the value of one RPC parameter.</summary>
    Public Function ReadParam() As SqlParam
        Dim p As New SqlParam()
        p.Name = ReadBVarChar()
        If Not p.Name.StartsWith("@") Then p.Name = "@" & p.Name
        Dim status = ReadByte()
        Dim info = ReadTypeInfo()
        p.Type = MapType(info)
        p.Value = ReadValue(info)
        If (status And &H2) <> 0 Then p.Supplied = False
        Return p
    End Function

    Private Function ReadTypeInfo() As TypeInfo
        Dim t As New TypeInfo With {.Id = ReadByte()}
        Select Case t.Id
            Case &H1F : t.Length = 0                                  ' NULL
            Case &H30, &H32 : t.Length = 1                            ' INT1, BIT
            Case &H34 : t.Length = 2                                  ' INT2
            Case &H38, &H3A, &H3B, &H7A : t.Length = 4                ' INT4, DATETIM4, FLT4, MONEY4
            Case &H3C, &H3D, &H3E, &H7F : t.Length = 8                ' MONEY, DATETIME, FLT8, INT8
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F                   ' GUID, INTN, BITN, FLTN, MONEYN, DATETIMN
                t.LengthKind = 1 : t.Length = ReadByte()
            Case &H37, &H3F, &H6A, &H6C                               ' DECIMAL, NUMERIC, DECIMALN, NUMERICN
                t.LengthKind = 1 : t.Length = ReadByte()
                ReadByte()
                t.Scale = ReadByte()
            Case &H28 : t.LengthKind = 1                              ' DATEN
            Case &H29, &H2A, &H2B : t.LengthKind = 1 : t.Scale = ReadByte() ' TIMEN, DATETIME2N, DATETIMEOFFSETN
            Case &HA5, &HAD                                           ' BIGVARBINARY, BIGBINARY
                t.Length = ReadUInt16()
                t.LengthKind = If(t.Length = &HFFFF, 8, 2)
            Case &HA7, &HAF, &HE7, &HEF                               ' BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
                t.Length = ReadUInt16()
                t.LengthKind = If(t.Length = &HFFFF, 8, 2)
                ' The five collation bytes are read and dropped, and ConvertBytes always decodes
                ' non-Unicode text as Latin-1, whereas SQL Server decodes char and varchar data
                ' with the code page of the collation that was sent.
                ReadBytes(5)
                t.IsUnicode = t.Id = &HE7 OrElse t.Id = &HEF
            Case &H23, &H63                                           ' TEXT, NTEXT
                t.LengthKind = 4 : t.Length = ReadInt32()
                ReadBytes(5)
                t.IsUnicode = t.Id = &H63
            Case &H22 : t.LengthKind = 4 : t.Length = ReadInt32()     ' IMAGE
            Case Else
                ' Any other type id, such as xml, sql_variant or a table-valued parameter, raises
                ' NotSupportedException in this stub, whereas SQL Server accepts those parameter
                ' types.
                Throw New NotSupportedException("Parameter type 0x" & t.Id.ToString("X2") & " is not supported")
        End Select
        Return t
    End Function

    Private Shared Function MapType(t As TypeInfo) As SqlType
        Select Case t.Id
            Case &H30, &H34, &H38 : Return SqlType.Int
            Case &H7F : Return SqlType.BigInt
            Case &H26 : Return If(t.Length = 8, SqlType.BigInt, SqlType.Int)
            Case &H32, &H68 : Return SqlType.Bit
            Case &H3B, &H3E, &H6D : Return SqlType.Float
            Case &H3A, &H3D, &H6F, &H28, &H2A, &H2B : Return SqlType.DateTime
            Case &H37, &H3F, &H6A, &H6C, &H3C, &H7A, &H6E : Return SqlType.Decimal
            Case &HA5, &HAD, &H22 : Return SqlType.VarBinary
            Case Else : Return SqlType.NVarChar
        End Select
    End Function

    Private Function ReadValue(t As TypeInfo) As Object
        Dim length As Integer
        Select Case t.LengthKind
            Case 0
                length = t.Length
                If t.Id = &H1F Then Return DBNull.Value
            Case 1
                length = ReadByte()
                If length = 0 Then Return DBNull.Value
            Case 2
                length = ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
            Case 4
                Dim n = ReadUInt32()
                If n = &HFFFFFFFFUI Then Return DBNull.Value
                length = CInt(n)
            Case 8
                Dim total = ReadInt64()
                If total = -1 Then Return DBNull.Value
                Dim chunks As New IO.MemoryStream()
                Do
                    Dim chunk = ReadInt32()
                    If chunk = 0 Then Exit Do
                    chunks.Write(ReadBytes(chunk), 0, chunk)
                Loop
                Return ConvertBytes(t, chunks.ToArray())
        End Select
        Return ConvertBytes(t, ReadBytes(length))
    End Function

    Private Shared Function ConvertBytes(t As TypeInfo, b As Byte()) As Object
        Select Case t.Id
            Case &H30, &H34, &H38, &H26, &H7F
                Select Case b.Length
                    Case 1 : Return CInt(b(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H32, &H68 : Return b(0) <> 0
            Case &H3B, &H3E, &H6D
                If b.Length = 4 Then Return CDbl(BitConverter.ToSingle(b, 0))
                Return BitConverter.ToDouble(b, 0)
            Case &H3C, &H7A, &H6E
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Dim money = (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)
                Return money / 10000D
            Case &H37, &H3F, &H6A, &H6C
                Dim magnitude(16) As Byte
                Array.Copy(b, 1, magnitude, 0, b.Length - 1)
                Dim digits = New BigInteger(magnitude).ToString().PadLeft(t.Scale + 1, "0"c)
                If t.Scale > 0 Then digits = digits.Insert(digits.Length - t.Scale, ".")
                If b(0) = 0 Then digits = "-" & digits
                Return Decimal.Parse(digits, Globalization.CultureInfo.InvariantCulture)
            Case &H3A, &H3D, &H6F
                If b.Length = 4 Then
                    Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                End If
                Dim ms = Math.Floor(BitConverter.ToUInt32(b, 4) / 0.3 + 0.5)
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(ms)
            Case &H28 : Return ReadDate(b, 0)
            Case &H2A, &H2B
                Dim timeLength = b.Length - 3 - If(t.Id = &H2B, 2, 0)
                Dim units As Long = 0
                For i = timeLength - 1 To 0 Step -1
                    units = (units << 8) Or b(i)
                Next
                Dim value = ReadDate(b, timeLength).AddTicks(units * CLng(Math.Pow(10, 7 - t.Scale)))
                ' The offset is added into the time and then dropped, so a datetimeoffset
                ' parameter arrives as a plain local DateTime, unlike SQL Server, which keeps the
                ' offset with the value.
                If t.Id = &H2B Then value = value.AddMinutes(BitConverter.ToInt16(b, timeLength + 3))
                Return value
            ' A uniqueidentifier parameter becomes an upper-case string, which MapType types as
            ' NVarChar, whereas SQL Server keeps it as a uniqueidentifier.
            Case &H24 : Return New Guid(b).ToString().ToUpperInvariant()
            Case &HA5, &HAD, &H22 : Return b
            Case Else
                If t.IsUnicode Then Return Encoding.Unicode.GetString(b)
                Return Encoding.Latin1.GetString(b)
        End Select
    End Function

    Private Shared Function ReadDate(b As Byte(), offset As Integer) As DateTime
        Dim days = b(offset) Or (CInt(b(offset + 1)) << 8) Or (CInt(b(offset + 2)) << 16)
        Return DateTime.MinValue.AddDays(days)
    End Function
End Class
