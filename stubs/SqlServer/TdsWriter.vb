' Stand-in for SQL Server, used only to run the library's tests and example here.
' Builds the tokens of one TDS reply message and sends it split into packets.

Public Class TdsWriter
    Public Const DoneFinal As Integer = &H0
    Public Const DoneMore As Integer = &H1
    Public Const DoneError As Integer = &H2
    Public Const DoneCount As Integer = &H10
    Public Const DoneAttn As Integer = &H20
    Public Const TokenDone As Byte = &HFD
    Public Const TokenDoneProc As Byte = &HFE
    Public Const TokenDoneInProc As Byte = &HFF
    Public Const CmdSelect As Integer = &HC1
    Public Const CmdDml As Integer = &HC3

    ''' <summary>SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case-insensitive, sort id 52.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Epoch1900 As New DateTime(1900, 1, 1)

    Private ReadOnly _buffer As New MemoryStream()

    Public Sub WriteByte(value As Integer)
        _buffer.WriteByte(CByte(value And &HFF))
    End Sub

    Public Sub WriteUInt16(value As Integer)
        WriteByte(value)
        WriteByte(value >> 8)
    End Sub

    Public Sub WriteInt32(value As Integer)
        _buffer.Write(BitConverter.GetBytes(value), 0, 4)
    End Sub

    Public Sub WriteInt64(value As Long)
        _buffer.Write(BitConverter.GetBytes(value), 0, 8)
    End Sub

    Public Sub WriteBytes(value As Byte())
        _buffer.Write(value, 0, value.Length)
    End Sub

    Public Sub WriteBVarChar(value As String)
        WriteByte(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub WriteUsVarChar(value As String)
        WriteUInt16(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>Sends the message as packets of at most packetSize bytes (header included).</summary>
    Public Sub Send(stream As Stream, packetType As Byte, packetSize As Integer)
        If _buffer.Length = 0 Then Return
        Dim data = _buffer.ToArray()
        Dim offset = 0
        Dim packetId = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = packetType
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            ' Only the packet id is filled in. The SPID and window bytes stay zero, whereas SQL
            ' Server puts the session's process id into the header of each packet it sends.
            packet(6) = CByte(packetId And &HFF)
            Buffer.BlockCopy(data, offset, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            offset += n
            packetId += 1
            If last Then Exit Do
        Loop
        stream.Flush()
        _buffer.SetLength(0)
    End Sub

    Public Sub WriteDone(token As Byte, status As Integer, curCmd As Integer, count As Long)
        WriteByte(token)
        WriteUInt16(status)
        WriteUInt16(curCmd)
        WriteInt64(count)
    End Sub

    Public Sub WriteError(number As Integer, severity As Byte, message As String, procName As String)
        Dim body As New TdsWriter()
        body.WriteInt32(number)
        body.WriteByte(1)
        body.WriteByte(severity)
        body.WriteUsVarChar(message)
        ' The server name is always localhost and the line number (the last Int32) always 1,
        ' unlike SQL Server, which reports its own name and the line that raised the error.
        body.WriteBVarChar("localhost")
        body.WriteBVarChar(procName)
        body.WriteInt32(1)
        WriteToken(&HAA, body)
    End Sub

    Public Sub WriteReturnStatus(value As Integer)
        WriteByte(&H79)
        WriteInt32(value)
    End Sub

    ''' <summary>Writes token, USHORT length, then the body.</summary>
    Private Sub WriteToken(token As Byte, body As TdsWriter)
        WriteByte(token)
        WriteUInt16(CInt(body._buffer.Length))
        body._buffer.WriteTo(_buffer)
    End Sub

    Public Sub WriteEnvChange(type As Integer, newValue As String, oldValue As String)
        Dim body As New TdsWriter()
        body.WriteByte(type)
        body.WriteBVarChar(newValue)
        body.WriteBVarChar(oldValue)
        WriteToken(&HE3, body)
    End Sub

    Public Sub WriteEnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim body As New TdsWriter()
        body.WriteByte(type)
        body.WriteByte(newValue.Length)
        body.WriteBytes(newValue)
        body.WriteByte(oldValue.Length)
        body.WriteBytes(oldValue)
        WriteToken(&HE3, body)
    End Sub

    Public Sub WriteLoginAck()
        Dim body As New TdsWriter()
        body.WriteByte(1)
        body.WriteBytes({&H74, &H0, &H0, &H4})
        body.WriteBVarChar("Microsoft SQL Server")
        body.WriteBytes({12, 0, &H7, &HD0})
        WriteToken(&HAD, body)
    End Sub

    ' ---- result sets ----

    Private Class ColumnFormat
        Public Type As SqlType
        Public IsMax As Boolean
        Public Scale As Integer
    End Class

    ''' <summary>Writes COLMETADATA and the ROW tokens of a result set.</summary>
    Public Sub WriteResultSet(results As ResultSet)
        Dim formats As New List(Of ColumnFormat)
        For c = 0 To results.Columns.Count - 1
            Dim f As New ColumnFormat With {.Type = results.Columns(c).Type}
            For Each row In results.Rows
                Dim v = row(c)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                If f.Type = SqlType.NVarChar AndAlso CStr(ToText(v)).Length > 4000 Then f.IsMax = True
                If f.Type = SqlType.Decimal Then f.Scale = Math.Max(f.Scale, (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF)
            Next
            formats.Add(f)
        Next

        WriteByte(&H81)
        WriteUInt16(results.Columns.Count)
        For c = 0 To results.Columns.Count - 1
            Dim f = formats(c)
            WriteInt32(0)       ' user type
            ' Every column is declared nullable with user type 0. Its type and decimal scale come
            ' from the SqlType and the row values, not from the declared type of the result column
            ' as in SQL Server. Decimals always go out with precision 38 and the largest scale
            ' found among the values.
            WriteUInt16(&H1)    ' flags: nullable
            Select Case f.Type
                Case SqlType.Int : WriteByte(&H26) : WriteByte(4)
                Case SqlType.BigInt : WriteByte(&H26) : WriteByte(8)
                Case SqlType.Bit : WriteByte(&H68) : WriteByte(1)
                Case SqlType.DateTime : WriteByte(&H6F) : WriteByte(8)
                Case SqlType.Decimal : WriteByte(&H6C) : WriteByte(17) : WriteByte(38) : WriteByte(f.Scale)
                Case SqlType.Float : WriteByte(&H6D) : WriteByte(8)
                Case SqlType.NVarChar
                    WriteByte(&HE7)
                    ' Text columns are always announced as 8000 bytes (4000 characters) or as max,
                    ' whatever length SQL Server would report for the column.
                    WriteUInt16(If(f.IsMax, &HFFFF, 8000))
                    WriteBytes(Collation)
                Case SqlType.VarBinary : WriteByte(&HA5) : WriteUInt16(&HFFFF)
            End Select
            WriteBVarChar(If(results.Columns(c).Name, ""))
        Next

        For Each row In results.Rows
            WriteByte(&HD1)
            For c = 0 To formats.Count - 1
                WriteValue(formats(c), row(c))
            Next
        Next
    End Sub

    Private Shared Function ToText(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub WriteValue(f As ColumnFormat, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case f.Type
            Case SqlType.Int
                If isNull Then WriteByte(0) Else WriteByte(4) : WriteInt32(Convert.ToInt32(v))
            Case SqlType.BigInt
                If isNull Then WriteByte(0) Else WriteByte(8) : WriteInt64(Convert.ToInt64(v))
            Case SqlType.Bit
                If isNull Then WriteByte(0) Else WriteByte(1) : WriteByte(If(Convert.ToBoolean(v), 1, 0))
            Case SqlType.Float
                If isNull Then WriteByte(0) Else WriteByte(8) : WriteInt64(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v)))
            Case SqlType.DateTime
                If isNull Then
                    WriteByte(0)
                Else
                    Dim d = Convert.ToDateTime(v)
                    Dim days = CInt((d.Date - Epoch1900).TotalDays)
                    Dim t300 = CLng(Math.Floor(d.TimeOfDay.Ticks / 10000.0 * 0.3 + 0.5))
                    If t300 >= 25920000 Then days += 1 : t300 = 0
                    WriteByte(8)
                    WriteInt32(days)
                    WriteInt32(CInt(t300))
                End If
            Case SqlType.Decimal
                If isNull Then
                    WriteByte(0)
                Else
                    Dim d = Convert.ToDecimal(v)
                    Dim bits = Decimal.GetBits(d)
                    Dim scale = (bits(3) >> 16) And &HFF
                    Dim mantissa = (New BigInteger(CUInt(bits(2))) << 64) + (New BigInteger(CUInt(bits(1))) << 32) + New BigInteger(CUInt(bits(0)))
                    mantissa *= BigInteger.Pow(10, f.Scale - scale)
                    Dim magnitude(15) As Byte
                    Dim raw = mantissa.ToByteArray()
                    Array.Copy(raw, magnitude, Math.Min(raw.Length, 16))
                    WriteByte(17)
                    WriteByte(If(d < 0, 0, 1))
                    WriteBytes(magnitude)
                End If
            Case SqlType.NVarChar
                Dim bytes = If(isNull, Nothing, Encoding.Unicode.GetBytes(ToText(v)))
                If f.IsMax Then
                    WritePlp(bytes)
                ElseIf isNull Then
                    WriteUInt16(&HFFFF)
                Else
                    WriteUInt16(bytes.Length)
                    WriteBytes(bytes)
                End If
            Case SqlType.VarBinary
                WritePlp(If(isNull, Nothing, CType(v, Byte())))
        End Select
    End Sub

    Private Sub WritePlp(bytes As Byte())
        If bytes Is Nothing Then
            WriteInt64(-1)
            Return
        End If
        WriteInt64(bytes.Length)
        If bytes.Length > 0 Then
            WriteInt32(bytes.Length)
            WriteBytes(bytes)
        End If
        WriteInt32(0)
    End Sub
End Class
