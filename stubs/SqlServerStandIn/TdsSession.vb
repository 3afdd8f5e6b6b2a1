' One client connection: TDS packets in and out, login, and each request run on MariaDB.

''' <summary>A parameter of an RPC request (or an argument of an EXEC inside sp_executesql).</summary>
Public Class RpcParam
    Public Name As String           ' "@x", or Nothing for a positional EXEC argument
    Public Value As Object
    Public IsOutput As Boolean
    Public OutputKey As String      ' the caller's parameter that receives an output value
End Class

''' <summary>What one run on MariaDB gave.</summary>
Public Class RunResult
    Public Affected As Integer = -1
    Public HadResults As Boolean
    Public Failed As Boolean
    Public Outputs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
End Class

Public Class TdsSession
    Private Const DoneToken As Integer = &HFD, DoneProc As Integer = &HFE, DoneInProc As Integer = &HFF
    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20
    Private Const CmdSelect As Integer = &HC1, CmdInsert As Integer = &HC3

    ' Procedure parameter lists (database.procedure -> names and modes), shared by all sessions.
    Private Shared ReadOnly ProcCache As New Dictionary(Of String, List(Of String()))(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly spid As Integer
    Private packetSize As Integer = 4096
    Private db As MySqlConnection
    Private transactionId As Long
    Private inTransaction As Boolean

    Public Sub New(client As TcpClient, spid As Integer)
        Me.client = client
        Me.stream = client.GetStream()
        Me.spid = spid
    End Sub

    Public Sub Run()
        Try
            Do
                Dim msgType, status As Integer
                Dim msg = ReadMessage(msgType, status)
                If msg Is Nothing Then Exit Do
                Dim w As New TdsWriter()
                ' SQL Server resets the whole session state when a pooled connection sets a reset
                ' bit in the header status. This stub only rolls back a transaction it has marked
                ' open. It does so for either bit, including the one meant to keep the
                ' transaction.
                If (status And &H18) <> 0 AndAlso inTransaction Then
                    ' RESETCONNECTION from the pool: end what the last user left open.
                    RunSimple("ROLLBACK") : inTransaction = False
                End If
                Select Case msgType
                    Case &H12
                        Send(PreloginReply())
                        Continue Do
                    Case &H10
                        Dim requested = BitConverter.ToInt32(msg, 8)
                        Dim ok = Login(msg, w, requested)
                        Send(w.ToArray())
                        If Not ok Then Exit Do
                        packetSize = If(requested < 512 OrElse requested > 32767, 4096, requested)
                        Continue Do
                    Case &H1 : SqlBatch(msg, w)
                    Case &H3 : Rpc(msg, w)
                    ' SQL Server cancels the running request on an attention message. Requests
                    ' here finish before the next message is read, so this only answers with a
                    ' DONE carrying the attention bit.
                    Case &H6 : w.Done(DoneToken, DoneAttn, 0, 0)
                    Case &HE : TransactionRequest(msg, w)
                    ' Any other message type, such as a bulk load, is answered with an empty DONE
                    ' and is otherwise ignored, whereas SQL Server would process it.
                    Case Else : w.Done(DoneToken, 0, 0, 0)
                End Select
                Send(w.ToArray())
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("session {0}: {1}", spid, ex)
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' ---- Packets ----

    Private Function ReadExact(buffer As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = stream.Read(buffer, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Reads one message, joining its packets; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef msgType As Integer, ByRef status As Integer) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        status = 0
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            msgType = header(0)
            status = status Or header(1)
            Dim body(CInt(header(2)) * 256 + header(3) - 9) As Byte
            If Not ReadExact(body, body.Length) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) <> 0
        Return message.ToArray()
    End Function

    ''' <summary>Sends a reply (packet type 4), split into packets of the negotiated size.</summary>
    Private Sub Send(payload As Byte())
        Dim offset = 0, packetId = 1
        Do
            Dim n = Math.Min(packetSize - 8, payload.Length - offset)
            Dim last = offset + n >= payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
            packet(4) = CByte(spid >> 8) : packet(5) = CByte(spid And &HFF)
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(payload, offset, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            offset += n : packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    ' ---- Login ----

    Private Shared Function PreloginReply() As Byte()
        ' Options: VERSION (6 bytes), ENCRYPTION (1: NOT_SUP), INSTOPT (1), MARS (1), terminator.
        Dim options = {New Byte() {0, 6}, New Byte() {1, 1}, New Byte() {2, 1}, New Byte() {4, 1}}
        Dim data = New Byte() {10, 50, &H6, &H40, 0, 0, 2, 0, 0}
        Dim w As New TdsWriter()
        Dim offset = options.Length * 5 + 1
        For Each opt In options
            w.Byte1(opt(0)) : w.Byte1(0) : w.Byte1(offset) : w.Byte1(0) : w.Byte1(opt(1))
            offset += opt(1)
        Next
        w.Byte1(&HFF)
        w.Bytes(data)
        Return w.ToArray()
    End Function

    Private Shared Function LoginField(msg As Byte(), at As Integer) As Byte()
        Dim start = BitConverter.ToUInt16(msg, at), chars = BitConverter.ToUInt16(msg, at + 2)
        Dim result(chars * 2 - 1) As Byte
        Array.Copy(msg, start, result, 0, chars * 2)
        Return result
    End Function

    Private Function Login(msg As Byte(), w As TdsWriter, requestedPacketSize As Integer) As Boolean
        Dim user = Encoding.Unicode.GetString(LoginField(msg, 40))
        Dim secret = LoginField(msg, 44)
        For i = 0 To secret.Length - 1
            Dim b = secret(i) Xor &HA5
            secret(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim database = Encoding.Unicode.GetString(LoginField(msg, 68))
        Dim builder As New MySqlConnectionStringBuilder() With {
            .Server = Setting("MariaDbServer", "127.0.0.1"),
            .Port = CUInt(Setting("MariaDbPort", "3307")),
            .Database = database,
            .UserID = user,
            .Password = Encoding.Unicode.GetString(secret),
            .AllowUserVariables = True,
            .ConvertZeroDateTime = True,
            .TreatTinyAsBoolean = True}
        Try
            db = New MySqlConnection(builder.ConnectionString)
            db.Open()
        Catch ex As Exception
            w.ErrorToken(18456, 1, 14, "Login failed for user '" & user & "'. " & ex.Message, "")
            w.Done(DoneToken, DoneError, 0, 0)
            Return False
        End Try
        w.EnvChange(1, database, "master")
        w.EnvChangeBytes(7, TdsWriter.Collation, New Byte() {})
        w.EnvChange(2, "us_english", "")
        ' The login acknowledgement always reports the SQL Server product name and this fixed
        ' version, whatever database actually runs behind the session.
        w.LoginAck("Microsoft SQL Server", 10, 50, 1600)
        ' Sizes outside 512..32767 fall back to 4096 instead of being negotiated as SQL Server
        ' would. Run applies the same clamp after the reply is sent.
        Dim size = If(requestedPacketSize < 512 OrElse requestedPacketSize > 32767, 4096, requestedPacketSize)
        w.EnvChange(4, size.ToString(), "4096")
        w.Done(DoneToken, 0, 0, 0)
        Return True
    End Function

    ' ---- Requests ----

    Private Sub SqlBatch(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim text = r.Ucs2((msg.Length - r.Position) \ 2)
        Dim result = RunText(w, text, New List(Of RpcParam), DoneToken)
        Dim status = If(result.Failed, DoneError, 0)
        If CountsRows(result) Then
            w.Done(DoneToken, status Or DoneCount, CmdInsert, result.Affected)
        Else
            w.Done(DoneToken, status, 0, 0)
        End If
    End Sub

    Private Shared Function CountsRows(result As RunResult) As Boolean
        Return result.Affected > 0 OrElse (result.Affected = 0 AndAlso Not result.HadResults)
    End Function

    Private Sub Rpc(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim nameLength = r.UShort2()
        ' Of the well-known procedure IDs, only 10 (sp_executesql) is understood. Every other ID
        ' becomes a name that matches no procedure.
        Dim procName = If(nameLength = &HFFFF, If(r.UShort2() = 10, "sp_executesql", "sp_unsupported"), r.Ucs2(nameLength))
        r.UShort2()     ' option flags
        Dim params As New List(Of RpcParam)
        Dim result As RunResult
        Try
            While Not r.AtEnd
                Dim p As New RpcParam With {.Name = r.BVarChar()}
                p.IsOutput = (r.Byte1() And 1) <> 0
                p.OutputKey = p.Name
                p.Value = r.Value(r.TypeInfo())
                params.Add(p)
            End While
            If SqlRewriter.StripName(procName).Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Dim statement = If(params.Count > 0, Convert.ToString(params(0).Value), "")
                result = RunText(w, statement, params.Skip(2).ToList(), DoneInProc)
            Else
                result = RunProcedure(w, procName, params, DoneInProc)
            End If
        Catch ex As Exception
            result = New RunResult With {.Failed = True}
            ReportError(w, ex, procName)
        End Try
        If CountsRows(result) Then w.Done(DoneInProc, DoneMore Or DoneCount, CmdInsert, result.Affected)
        If Not result.Failed Then
            w.ReturnStatus(0)
            For i = 0 To params.Count - 1
                If Not params(i).IsOutput Then Continue For
                Dim value As Object = DBNull.Value
                result.Outputs.TryGetValue(params(i).Name, value)
                ' An output that is NULL or missing is always described as int. SQL Server would
                ' keep the declared parameter type.
                Dim kind = If(value Is Nothing OrElse TypeOf value Is DBNull, ColumnKind.Int,
                              TdsWriter.KindFor(value.GetType(), "", {value}))
                w.ReturnValue(i, params(i).Name, kind, value)
            Next
        End If
        w.Done(DoneProc, If(result.Failed, DoneError, 0), 0, 0)
    End Sub

    ''' <summary>Runs T-SQL text (a batch or the statement of sp_executesql).</summary>
    Private Function RunText(w As TdsWriter, sql As String, params As List(Of RpcParam), token As Integer) As RunResult
        Dim result As New RunResult()
        Try
            sql = SqlRewriter.StripSetOptions(sql)
            If sql.Trim().Trim(";"c) = "" Then Return result
            Dim procName As String = Nothing, returnVar As String = Nothing
            Dim execArgs As New List(Of Tuple(Of String, String, Boolean))
            If SqlRewriter.ParseExec(sql, procName, returnVar, execArgs) Then
                Dim args As New List(Of RpcParam)
                For Each a In execArgs
                    Dim source = params.FirstOrDefault(Function(p) p.Name.Equals(a.Item2, StringComparison.OrdinalIgnoreCase))
                    Dim value = If(source IsNot Nothing, source.Value, If(a.Item2.StartsWith("@"), DBNull.Value, SqlRewriter.LiteralValue(a.Item2)))
                    args.Add(New RpcParam With {.Name = a.Item1, .Value = value, .IsOutput = a.Item3, .OutputKey = a.Item2})
                Next
                result = RunProcedure(w, procName, args, token)
                If returnVar IsNot Nothing Then result.Outputs(returnVar) = 0
                Return result
            End If
            Using cmd As New MySqlCommand(SqlRewriter.ToMariaDb(sql), db)
                For Each p In params
                    cmd.Parameters.AddWithValue(p.Name, p.Value)
                Next
                ReadResults(w, cmd, token, result)
            End Using
        Catch ex As Exception
            result.Failed = True
            ReportError(w, ex, "")
        End Try
        Return result
    End Function

    ''' <summary>Runs a MariaDB procedure by CALL, the caller's parameters matched by name (or by
    ''' position when they have none); missing ones are NULL; OUT parameters go through user variables.</summary>
    Private Function RunProcedure(w As TdsWriter, procName As String, args As List(Of RpcParam), token As Integer) As RunResult
        Dim result As New RunResult()
        Dim name = SqlRewriter.StripName(procName)
        Dim declared = ProcedureParameters(name)
        Dim prefix As New StringBuilder(), callText As New StringBuilder("CALL `" & name.Replace("`", "``") & "`(")
        Dim outputs As New List(Of Tuple(Of String, RpcParam))
        Using cmd As New MySqlCommand("", db)
            For i = 0 To declared.Count - 1
                Dim index = i
                Dim arg = If(args.FirstOrDefault(Function(a) a.Name IsNot Nothing AndAlso NameMatches(a.Name, declared(index)(0))),
                             If(i < args.Count AndAlso args(i).Name Is Nothing, args(i), Nothing))
                If i > 0 Then callText.Append(", ")
                If arg IsNot Nothing Then cmd.Parameters.AddWithValue("@a" & i, arg.Value)
                Dim argText = If(arg IsNot Nothing, "@a" & i, "NULL")
                If declared(i)(1) <> "IN" Then
                    prefix.Append("SET @_sso" & i & " = " & argText & "; ")
                    argText = "@_sso" & i
                    If arg IsNot Nothing AndAlso arg.IsOutput Then outputs.Add(Tuple.Create(argText, arg))
                End If
                callText.Append(argText)
            Next
            cmd.CommandText = prefix.ToString() & callText.ToString() & ")"
            Try
                ReadResults(w, cmd, token, result)
            Catch ex As MySqlException
                ' The procedure may have been redefined since its parameters were cached.
                SyncLock ProcCache
                    ProcCache.Remove(db.Database & "." & name)
                End SyncLock
                Throw
            End Try
        End Using
        If outputs.Count > 0 Then
            Using cmd As New MySqlCommand("SELECT " & String.Join(", ", outputs.Select(Function(o) o.Item1)), db)
                Using reader = cmd.ExecuteReader()
                    reader.Read()
                    For i = 0 To outputs.Count - 1
                        result.Outputs(outputs(i).Item2.OutputKey) = reader.GetValue(i)
                    Next
                End Using
            End Using
        End If
        Return result
    End Function

    Private Shared Function NameMatches(callerName As String, declaredName As String) As Boolean
        Dim n = callerName.TrimStart("@"c)
        Return declaredName.Equals(n, StringComparison.OrdinalIgnoreCase) OrElse
               declaredName.Equals("p_" & n, StringComparison.OrdinalIgnoreCase) OrElse
               declaredName.Equals("_" & n, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The procedure's parameters (name, mode) from information_schema, cached.</summary>
    Private Function ProcedureParameters(name As String) As List(Of String())
        Dim key = db.Database & "." & name
        SyncLock ProcCache
            Dim cached As List(Of String()) = Nothing
            If ProcCache.TryGetValue(key, cached) Then Return cached
        End SyncLock
        Dim list As New List(Of String())
        Using cmd As New MySqlCommand("SELECT PARAMETER_NAME, PARAMETER_MODE FROM information_schema.PARAMETERS " &
                                      "WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @n AND ROUTINE_TYPE = 'PROCEDURE' " &
                                      "AND ORDINAL_POSITION > 0 ORDER BY ORDINAL_POSITION", db)
            cmd.Parameters.AddWithValue("@n", name)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    list.Add(New String() {reader.GetString(0), reader.GetString(1).ToUpperInvariant()})
                End While
            End Using
        End Using
        SyncLock ProcCache
            ProcCache(key) = list
        End SyncLock
        Return list
    End Function

    ''' <summary>Sends every result set of the command: COLMETADATA, ROWs and a DONE(INPROC) each.</summary>
    Private Sub ReadResults(w As TdsWriter, cmd As MySqlCommand, token As Integer, result As RunResult)
        Using reader = cmd.ExecuteReader()
            Do
                If reader.FieldCount > 0 Then
                    result.HadResults = True
                    Dim count = reader.FieldCount
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim values(count - 1) As Object
                        reader.GetValues(values)
                        rows.Add(values)
                    End While
                    Dim names(count - 1) As String, kinds(count - 1) As ColumnKind
                    For i = 0 To count - 1
                        Dim column = i
                        names(i) = reader.GetName(i)
                        kinds(i) = TdsWriter.KindFor(reader.GetFieldType(i), reader.GetDataTypeName(i), rows.Select(Function(v) v(column)))
                    Next
                    w.ColMetadata(names, kinds)
                    For Each values In rows
                        w.Row(kinds, values)
                    Next
                    w.Done(token, DoneMore Or DoneCount, CmdSelect, rows.Count)
                End If
            Loop While reader.NextResult()
            result.Affected = reader.RecordsAffected
        End Using
    End Sub

    Private Sub ReportError(w As TdsWriter, ex As Exception, procName As String)
        Dim mysql = TryCast(ex, MySqlException)
        ' MariaDB error numbers pass through unchanged as SQL Server numbers. Only SIGNAL's 1644
        ' and non-MariaDB exceptions become 50000, and the severity is always 16.
        Dim number = If(mysql Is Nothing OrElse mysql.Number = 1644, 50000, mysql.Number)
        w.ErrorToken(number, 1, 16, ex.Message, SqlRewriter.StripName(If(procName, "")))
    End Sub

    Private Sub RunSimple(sql As String)
        Using cmd As New MySqlCommand(sql, db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Transaction manager request: begin, commit or rollback a local transaction.</summary>
    Private Sub TransactionRequest(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim requestType = r.UShort2()
        Dim descriptor = BitConverter.GetBytes(transactionId)
        Try
            Select Case requestType
                Case 5
                    RunSimple("START TRANSACTION")
                    inTransaction = True
                    transactionId += 1
                    w.EnvChangeBytes(8, BitConverter.GetBytes(transactionId), New Byte() {})
                Case 7, 8
                    RunSimple(If(requestType = 7, "COMMIT", "ROLLBACK"))
                    inTransaction = False
                    w.EnvChangeBytes(If(requestType = 7, 9, 10), New Byte() {}, descriptor)
            End Select
            w.Done(DoneToken, 0, 0, 0)
        Catch ex As Exception
            ReportError(w, ex, "")
            w.Done(DoneToken, DoneError, 0, 0)
        End Try
    End Sub

End Class
