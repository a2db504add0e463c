' Stand-in for SQL Server, used only to run the library's tests and example here.
' One client connection on its own thread: reads TDS requests and answers them through its own engine Session.

Public Class TdsConnection
    Private Const ReplyPacket As Byte = 4
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _engine As Engine
    Private ReadOnly _engineLock As Object
    Private _out As New TdsWriter()
    Private _session As Session
    Private _packetSize As Integer = 4096
    Private _database As String = "master"
    Private _transaction As Long
    Private Shared _lastTransaction As Long

    Public Sub New(client As TcpClient, engine As Engine, engineLock As Object)
        _client = client
        _stream = client.GetStream()
        _engine = engine
        _engineLock = engineLock
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim data = ReadMessage(type, status)
                If data Is Nothing Then Exit Do
                If (status And &H2) <> 0 Then Continue Do ' the client dropped this message
                Try
                    Dispatch(type, status, data)
                Catch ex As IOException
                    Throw
                Catch ex As Exception
                    _out = New TdsWriter()
                    Dim sqlError = TryCast(ex, SqlErrorException)
                    If sqlError IsNot Nothing Then
                        _out.WriteError(sqlError.Number, sqlError.Severity, ex.Message, "")
                    Else
                        _out.WriteError(50000, 16, ex.Message, "")
                    End If
                    _out.WriteDone(TdsWriter.TokenDone, TdsWriter.DoneError, 0, 0)
                    _out.Send(_stream, ReplyPacket, _packetSize)
                End Try
            Loop
        Catch ex As Exception
            ' the client went away
        Finally
            If _session IsNot Nothing Then
                SyncLock _engineLock
                    Try
                        _session.Dispose()
                    Catch ex As Exception
                    End Try
                End SyncLock
            End If
            _client.Close()
        End Try
    End Sub

    ''' <summary>Reads packets up to the end of a message; Nothing when the client closed the connection.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadFully(header) Then
                If first Then Return Nothing
                Throw New IOException("connection closed inside a message")
            End If
            If first OrElse header(0) = 6 Then ' an attention inside an unfinished request drops that request
                message.SetLength(0)
                type = header(0)
                status = header(1)
                first = False
            End If
            status = status Or (header(1) And CByte(&H3))
            Dim body((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadFully(body) Then Throw New IOException("connection closed inside a packet")
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim offset = 0
        While offset < buffer.Length
            Dim n = _stream.Read(buffer, offset, buffer.Length - offset)
            If n <= 0 Then Return False
            offset += n
        End While
        Return True
    End Function

    Private Sub Dispatch(type As Byte, status As Byte, data As Byte())
        Select Case type
            ' The client's PRELOGIN options are not read, so the reply is the same whatever the
            ' client asks for.
            Case 18 : PreLogin()
            Case 16 : Login(data)
            Case 1, 3, 14
                If (status And &H18) <> 0 Then ResetConnection((status And &H8) <> 0)
                Dim r As New TdsReader(data)
                r.SkipAllHeaders()
                If type = 1 Then
                    RunStatements(r.ReadUnicode(r.Remaining \ 2), New List(Of SqlParam), False, False)
                ElseIf type = 3 Then
                    Rpc(r)
                Else
                    TransactionRequest(r)
                End If
            Case 6 : _out.WriteDone(TdsWriter.TokenDone, TdsWriter.DoneAttn, 0, 0)
            Case Else : Throw New NotSupportedException("TDS message type " & type & " is not supported")
        End Select
        _out.Send(_stream, ReplyPacket, _packetSize)
    End Sub

    Private Sub PreLogin()
        ' options: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off)
        Dim lengths = {6, 1, 1, 4, 1}
        Dim offset = lengths.Length * 5 + 1
        For i = 0 To lengths.Length - 1
            _out.WriteByte(i)
            _out.WriteByte(offset >> 8) : _out.WriteByte(offset)
            _out.WriteByte(lengths(i) >> 8) : _out.WriteByte(lengths(i))
            offset += lengths(i)
        Next
        _out.WriteByte(&HFF)
        _out.WriteBytes({12, 0, &H7, &HD0, 0, 0})
        _out.WriteByte(2)
        _out.WriteByte(0)
        _out.WriteInt32(Environment.CurrentManagedThreadId)
        _out.WriteByte(0)
    End Sub

    Private Sub Login(data As Byte())
        Dim r As New TdsReader(data)
        r.Position = 8
        Dim requested = r.ReadInt32()
        If requested >= 512 AndAlso requested <= 32767 Then _packetSize = requested
        r.Position = 68
        Dim ibDatabase = r.ReadUInt16()
        Dim cchDatabase = r.ReadUInt16()
        ' The requested database is taken as is and never checked, while SQL Server refuses a
        ' login to a database that does not exist.
        If cchDatabase > 0 Then
            r.Position = ibDatabase
            _database = r.ReadUnicode(cchDatabase)
        End If
        ' No credentials are checked and any login is accepted, while SQL Server rejects a bad
        ' login with error 18456.
        SyncLock _engineLock
            _session = _engine.OpenSession()
        End SyncLock

        _out.WriteEnvChange(1, _database, "master")
        _out.WriteEnvChange(7, TdsWriter.Collation, New Byte() {})
        _out.WriteEnvChange(2, "us_english", "")
        _out.WriteLoginAck()
        _out.WriteEnvChange(4, _packetSize.ToString(), "4096")
        _out.WriteDone(TdsWriter.TokenDone, TdsWriter.DoneFinal, 0, 0)
        ' the login reply still goes out in packets of the initial size
        _out.Send(_stream, ReplyPacket, 4096)
    End Sub

    ''' <summary>A pooled connection is reused: roll back what the last user left open.</summary>
    Private Sub ResetConnection(rollback As Boolean)
        ' A reset here only rolls back the open transaction, while SQL Server also restores
        ' session state such as SET options and temporary tables.
        If rollback Then
            SyncLock _engineLock
                If _session.InTransaction Then _session.Rollback()
            End SyncLock
            _transaction = 0
        End If
        _out.WriteEnvChange(18, New Byte() {}, New Byte() {})
    End Sub

    Private Sub Rpc(r As TdsReader)
        Do
            Dim nameLength = r.ReadUInt16()
            Dim isExecuteSql As Boolean
            Dim procName = "sp_executesql"
            ' Only procedure ID 10, sp_executesql, is run here, while SQL Server also runs the
            ' other well-known IDs such as sp_prepare and sp_execute.
            If nameLength = &HFFFF Then
                isExecuteSql = r.ReadUInt16() = 10
            Else
                procName = r.ReadUnicode(nameLength)
                isExecuteSql = procName.ToLowerInvariant().EndsWith("sp_executesql")
            End If
            r.ReadUInt16() ' option flags
            Dim params As New List(Of SqlParam)
            While r.Remaining > 0 AndAlso r.PeekByte() <> &H80 AndAlso r.PeekByte() <> &HFF AndAlso r.PeekByte() <> &HFE
                params.Add(r.ReadParam())
            End While
            Dim more = r.Remaining > 0
            If more Then r.ReadByte()

            If Not isExecuteSql Then
                _out.WriteError(2812, 16, "Could not find stored procedure '" & procName & "'.", "")
                _out.WriteDone(TdsWriter.TokenDoneProc, TdsWriter.DoneError Or If(more, TdsWriter.DoneMore, 0), 0, 0)
            ElseIf params.Count = 0 Then
                _out.WriteError(201, 16, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.", "sp_executesql")
                _out.WriteDone(TdsWriter.TokenDoneProc, TdsWriter.DoneError Or If(more, TdsWriter.DoneMore, 0), 0, 0)
            Else
                Dim sql = CStr(params(0).Value)
                ' The second parameter, the declaration list, is skipped unread, while SQL Server
                ' parses it and checks the remaining parameters against it.
                RunStatements(sql, params.Skip(2).ToList(), True, more)
            End If
            If Not more Then Exit Do
        Loop
    End Sub

    ''' <summary>Runs a batch (or the statement of sp_executesql when inProc) and writes its results.</summary>
    Private Sub RunStatements(sql As String, params As IList(Of SqlParam), inProc As Boolean, more As Boolean)
        Dim results As List(Of StatementResult)
        Dim failure As Exception = Nothing
        Dim wasInTransaction, isInTransaction As Boolean
        ' Statements of all connections run one at a time under a single shared lock, while SQL
        ' Server runs sessions concurrently.
        SyncLock _engineLock
            wasInTransaction = _session.InTransaction
            Try
                results = _session.Execute(sql, params)
            Catch ex As SqlErrorException
                results = ex.PartialResults
                failure = ex
            Catch ex As Exception
                results = New List(Of StatementResult)
                failure = ex
            End Try
            isInTransaction = _session.InTransaction
        End SyncLock

        ' a BEGIN TRAN / COMMIT / ROLLBACK inside the batch
        If isInTransaction AndAlso Not wasInTransaction Then
            BeginDescriptor()
        ElseIf wasInTransaction AndAlso Not isInTransaction Then
            EndDescriptor(If(failure Is Nothing, 9, 10))
        End If

        Dim token = If(inProc, TdsWriter.TokenDoneInProc, TdsWriter.TokenDone)
        Dim lastIndex = If(inProc OrElse failure IsNot Nothing, -1, results.Count - 1)
        For i = 0 To results.Count - 1
            Dim status = If(i = lastIndex AndAlso Not more, TdsWriter.DoneFinal, TdsWriter.DoneMore)
            Dim result = results(i)
            If result.Results IsNot Nothing AndAlso result.Results.Columns.Count > 0 Then
                _out.WriteResultSet(result.Results)
                _out.WriteDone(token, status Or TdsWriter.DoneCount, TdsWriter.CmdSelect, result.Results.Rows.Count)
            ElseIf result.RowCount >= 0 Then
                _out.WriteDone(token, status Or TdsWriter.DoneCount, TdsWriter.CmdDml, result.RowCount)
            Else
                _out.WriteDone(token, status, 0, 0)
            End If
        Next

        Dim endStatus = If(more, TdsWriter.DoneMore, TdsWriter.DoneFinal)
        If failure IsNot Nothing Then
            Dim sqlError = TryCast(failure, SqlErrorException)
            If sqlError IsNot Nothing Then
                _out.WriteError(sqlError.Number, sqlError.Severity, sqlError.Message, "")
            Else
                _out.WriteError(50000, 16, failure.Message, "")
            End If
            _out.WriteDone(If(inProc, TdsWriter.TokenDoneProc, TdsWriter.TokenDone), endStatus Or TdsWriter.DoneError, 0, 0)
        ElseIf inProc Then
            _out.WriteReturnStatus(0)
            _out.WriteDone(TdsWriter.TokenDoneProc, endStatus, 0, 0)
        ElseIf results.Count = 0 Then
            _out.WriteDone(TdsWriter.TokenDone, endStatus, 0, 0)
        End If
    End Sub

    Private Sub TransactionRequest(r As TdsReader)
        Dim request = r.ReadUInt16()
        Select Case request
            ' The isolation level and transaction name sent with this request are ignored, while
            ' SQL Server applies them.
            Case 5 ' TM_BEGIN_XACT
                SyncLock _engineLock
                    _session.BeginTransaction()
                End SyncLock
                BeginDescriptor()
            Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                r.ReadBVarChar()
                Dim beginAgain = r.Remaining > 0 AndAlso (r.ReadByte() And 1) <> 0
                SyncLock _engineLock
                    If request = 7 Then
                        _session.Commit()
                    ElseIf _session.InTransaction Then
                        _session.Rollback()
                    End If
                    If beginAgain Then _session.BeginTransaction()
                End SyncLock
                EndDescriptor(If(request = 7, 9, 10))
                If beginAgain Then BeginDescriptor()
            Case 9 ' TM_SAVE_XACT: savepoints are not kept
            Case Else
                Throw New NotSupportedException("Transaction request " & request & " is not supported")
        End Select
        _out.WriteDone(TdsWriter.TokenDone, TdsWriter.DoneFinal, 0, 0)
    End Sub

    Private Sub BeginDescriptor()
        _transaction = Threading.Interlocked.Increment(_lastTransaction)
        _out.WriteEnvChange(8, BitConverter.GetBytes(_transaction), New Byte() {})
    End Sub

    Private Sub EndDescriptor(type As Integer)
        _out.WriteEnvChange(type, New Byte() {}, BitConverter.GetBytes(_transaction))
        _transaction = 0
    End Sub
End Class
