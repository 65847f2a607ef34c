' SqlServerStandIn: a stand-in for SQL Server, used only to run the project here. It speaks enough
' TDS for System.Data.SqlClient and hands the work to PostgreSQL through Npgsql.
' TdsSession: one client connection: PRELOGIN, LOGIN7, SQL batches, sp_executesql RPCs and
' transaction requests, each run on the session's own PostgreSQL connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Friend Class TdsSession
    Private Shared lastSpid As Integer = 50
    Private ReadOnly client As TcpClient, net As NetworkStream, pg As NpgsqlConnection, spid As Integer
    Private tx As NpgsqlTransaction, txId As Long
    Private packetSize As Integer = 4096, nextPacketSize As Integer

    Sub New(client As TcpClient, pgConnectionString As String)
        Me.client = client
        client.NoDelay = True
        net = client.GetStream()
        pg = New NpgsqlConnection(pgConnectionString)
        spid = Threading.Interlocked.Increment(lastSpid)
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If (status And &H2) <> 0 Then Continue Do ' the client dropped this message
                ' Only an open transaction is rolled back on a connection reset, whereas SQL
                ' Server also resets the rest of the session state, such as SET options and
                ' temporary tables.
                If (status And &H18) = &H8 AndAlso tx IsNot Nothing Then EndTransaction(False) ' pooled connection reset
                Dim w As New TdsWriter()
                Select Case type
                    Case 18 : w.B(0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, ' VERSION, ENCRYPTION, INSTOPT, MARS
                                  16, 0, 0, 0, 0, 0, 2, 0, 0) ' 16.0, ENCRYPT_NOT_SUP, no instance, no MARS
                    Case 16 : Login(msg, w)
                    Case 1 : Dim at = SkipHeaders(msg) : Execute(Encoding.Unicode.GetString(msg, at, msg.Length - at), Nothing, w, False)
                    Case 3 : Rpc(msg, w)
                    Case 14 : TransactionRequest(msg, w)
                    Case 6 : w.Done(&HFD, &H20, 0, 0) ' attention: acknowledged, nothing is running
                    Case Else : w.Fail("SqlServerStandIn does not handle TDS packet type " & type) : w.Done(&HFD, 2, 0, 0)
                End Select
                Send(w.ToArray())
                If nextPacketSize > 0 Then packetSize = nextPacketSize : nextPacketSize = 0
            Loop
        Catch ex As IOException ' the client went away
        Catch ex As Exception
            Console.Error.WriteLine("session " & spid & ": " & ex.ToString())
        Finally
            tx?.Dispose()
            pg.Dispose()
            client.Dispose()
        End Try
    End Sub

    ' A whole message: its packets' data up to the one marked end-of-message.
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream(), h(7) As Byte
        status = 0
        Do
            net.ReadExactly(h, 0, 8)
            type = h(0) : status = status Or h(1)
            Dim data(((CInt(h(2)) << 8) Or h(3)) - 9) As Byte
            net.ReadExactly(data, 0, data.Length)
            body.Write(data, 0, data.Length)
            If (h(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    ' A response, cut into tabular-result packets of the negotiated size.
    Private Sub Send(data As Byte())
        Dim off = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - off)
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = CByte(If(off + n = data.Length, 1, 0))
            p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
            p(4) = CByte(spid >> 8) : p(5) = CByte(spid And &HFF) : p(6) = CByte(id And &HFF)
            Buffer.BlockCopy(data, off, p, 8, n)
            net.Write(p, 0, p.Length)
            off += n : id += 1
        Loop While off < data.Length
    End Sub

    ' LOGIN7: any user is accepted; the reply names the database, collation and packet size.
    Private Sub Login(m As Byte(), w As TdsWriter)
        Dim at = BitConverter.ToUInt16(m, 68), db = Encoding.Unicode.GetString(m, at, BitConverter.ToUInt16(m, 70) * 2)
        Dim size = BitConverter.ToInt32(m, 8)
        Try
            pg.Open()
        Catch ex As Exception
            w.Fail("Login failed: " & ex.Message, 18456, 14) : w.Done(&HFD, 2, 0, 0)
            Return
        End Try
        ' The database name is only echoed back, and statements run in the database of the Npgsql
        ' connection string, whereas SQL Server would switch to the named database or fail the
        ' login.
        w.EnvChange(1, If(db = "", "master", db), "master")
        w.EnvChange(7, TdsWriter.Collation, Array.Empty(Of Byte)())
        w.LoginAck()
        nextPacketSize = If(size = 0, 4096, Math.Min(Math.Max(size, 512), 32767))
        w.EnvChange(4, nextPacketSize.ToString(), packetSize.ToString())
        w.Done(&HFD, 0, 0, 0)
    End Sub

    ' RPC: only sp_executesql (ProcID 10 or by name): statement, declarations, then named values.
    Private Sub Rpc(m As Byte(), w As TdsWriter)
        Dim r As New BinaryReader(New MemoryStream(m))
        r.BaseStream.Position = SkipHeaders(m)
        Dim nameLength = r.ReadUInt16()
        Dim proc = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16() ' option flags
        Dim prms As New List(Of KeyValuePair(Of String, Object))
        Try
            While r.BaseStream.Position < m.Length
                Dim n = r.ReadByte()
                If n >= &HFE Then Exit While ' a second RPC in the same request is not run
                Dim name = Encoding.Unicode.GetString(r.ReadBytes(n * 2))
                r.ReadByte() ' status flags
                prms.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
            End While
            If proc <> "#10" AndAlso Not proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse prms.Count = 0 Then
                Throw New NotSupportedException("SqlServerStandIn runs only sp_executesql, not " & proc)
            End If
        Catch ex As Exception
            w.Fail(ex.Message) : w.Done(&HFE, 2, 0, 0)
            Return
        End Try
        ' The declaration list in the second parameter is skipped, so each value keeps the type it
        ' was sent with instead of being converted to its declared type as SQL Server does.
        Execute(CStr(prms(0).Value), prms.Skip(2).ToList(), w, True)
    End Sub

    ' Runs each statement; a batch ends each with DONE, an RPC with DONEINPROC, RETURNSTATUS, DONEPROC.
    Private Sub Execute(sql As String, prms As List(Of KeyValuePair(Of String, Object)), w As TdsWriter, rpc As Boolean)
        Dim statements = SplitStatements(sql)
        Try
            For i = 0 To statements.Count - 1
                RunStatement(statements(i), prms, w, CByte(If(rpc, &HFF, &HFD)), If(rpc OrElse i < statements.Count - 1, 1, 0))
            Next
            If rpc Then
                w.ReturnStatus(0) : w.Done(&HFE, 0, 0, 0)
            ElseIf statements.Count = 0 Then
                w.Done(&HFD, 0, 0, 0)
            End If
        Catch ex As Exception
            ' An error stops the rest of the batch, and after a failed statement inside a
            ' transaction PostgreSQL rejects further statements until rollback, which SQL Server
            ' does not do for most statement errors.
            w.Fail(If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
            w.Done(CByte(If(rpc, &HFE, &HFD)), 2, 0, 0)
        End Try
    End Sub

    Private Sub RunStatement(sql As String, prms As List(Of KeyValuePair(Of String, Object)), w As TdsWriter, doneToken As Byte, more As Integer)
        Using cmd As New NpgsqlCommand(sql, pg, tx)
            If prms IsNot Nothing Then
                For Each p In prms
                    cmd.Parameters.Add(ToNpgsql(p.Key, p.Value))
                Next
            End If
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount = 0 Then
                    Dim n = rd.RecordsAffected
                    w.Done(doneToken, more Or If(n >= 0, &H10, 0), 0, Math.Max(n, 0))
                    Return
                End If
                ' All rows are read into memory before any is sent, since the decimal scale is
                ' taken from the values, whereas SQL Server streams rows and takes the scale from
                ' the column type.
                Dim rows As New List(Of Object())
                While rd.Read()
                    Dim v(rd.FieldCount - 1) As Object
                    rd.GetValues(v)
                    rows.Add(v)
                End While
                Dim cols = Enumerable.Range(0, rd.FieldCount).Select(Function(i) Describe(rd, i, rows, sql)).ToArray()
                w.ColMetadata(cols)
                For Each row In rows
                    w.Row(cols, row)
                Next
                w.Done(doneToken, more Or &H10, &HC1, rows.Count) ' &HC1: SELECT
            End Using
        End Using
    End Sub

    ' A SqlClient value as an Npgsql parameter. Strings go untyped, so PostgreSQL reads them as the
    ' type their context wants (as SQL Server converts nvarchar); so do NULLs.
    Private Shared Function ToNpgsql(name As String, value As Object) As NpgsqlParameter
        Dim p As New NpgsqlParameter() With {.ParameterName = name}
        If TypeOf value Is String Then p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
        p.Value = value
        Return p
    End Function

    Private Shared Function Describe(rd As NpgsqlDataReader, i As Integer, rows As List(Of Object()), sql As String) As TdsColumn
        Dim c As New TdsColumn With {.Name = OriginalCase(rd.GetName(i), sql), .Type = TdsColumn.TNVarChar}
        Dim t = rd.GetFieldType(i)
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Byte : c.Type = TdsColumn.TInt : c.Size = 1
            Case TypeCode.Int16 : c.Type = TdsColumn.TInt : c.Size = 2
            Case TypeCode.Int32 : c.Type = TdsColumn.TInt : c.Size = 4
            Case TypeCode.Int64 : c.Type = TdsColumn.TInt : c.Size = 8
            Case TypeCode.Single : c.Type = TdsColumn.TFloat : c.Size = 4
            Case TypeCode.Double : c.Type = TdsColumn.TFloat : c.Size = 8
            Case TypeCode.Boolean : c.Type = TdsColumn.TBit : c.Size = 1
            Case TypeCode.DateTime : c.Type = TdsColumn.TDateTime : c.Size = 8
            Case TypeCode.Decimal : c.Type = TdsColumn.TDecimal : c.Scale = TdsWriter.DecimalScale(rows.Select(Function(r) r(i)))
            Case Else : If t Is GetType(Byte()) Then c.Type = TdsColumn.TVarBinary
        End Select
        Return c
    End Function

    ' PostgreSQL folds unquoted names to lower case; give back the spelling the statement used,
    ' preferring an alias after AS. An unnamed expression gets no name, as in SQL Server.
    Private Shared Function OriginalCase(name As String, sql As String) As String
        If name = "?column?" Then Return ""
        If name <> name.ToLowerInvariant() Then Return name
        Dim n = Regex.Escape(name)
        For Each pattern In {"\bAS\s+(" & n & ")\b", "(?<![\w@#$])(" & n & ")\b"}
            Dim m = Regex.Match(sql, pattern, RegexOptions.IgnoreCase)
            If m.Success Then Return m.Groups(1).Value
        Next
        Return name
    End Function

    ' Transaction manager requests: begin, commit, rollback (to a savepoint when named), save.
    Private Sub TransactionRequest(m As Byte(), w As TdsWriter)
        Dim r As New BinaryReader(New MemoryStream(m))
        r.BaseStream.Position = SkipHeaders(m)
        Dim request = r.ReadUInt16()
        Try
            Select Case request
                Case 5 ' TM_BEGIN_XACT
                    Dim iso = r.ReadByte()
                    If tx IsNot Nothing Then Throw New InvalidOperationException("A transaction is already open.")
                    ' Snapshot (5) falls back to read committed, and PostgreSQL runs read
                    ' uncommitted as read committed, so dirty reads cannot happen here as they can
                    ' in SQL Server.
                    tx = pg.BeginTransaction(If(iso = 0 OrElse iso > 4, Data.IsolationLevel.ReadCommitted,
                                                {Data.IsolationLevel.ReadUncommitted, Data.IsolationLevel.ReadCommitted, Data.IsolationLevel.RepeatableRead, Data.IsolationLevel.Serializable}(iso - 1)))
                    txId += 1
                    w.EnvChange(8, BitConverter.GetBytes(txId), Array.Empty(Of Byte)())
                Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                    Dim name = ReadBVarChar(r)
                    If tx Is Nothing Then Throw New InvalidOperationException("There is no open transaction to " & If(request = 7, "commit.", "roll back."))
                    If request = 8 AndAlso name <> "" Then
                        tx.Rollback(name)
                    Else
                        Try
                            EndTransaction(request = 7)
                            w.EnvChange(CByte(If(request = 7, 9, 10)), Array.Empty(Of Byte)(), BitConverter.GetBytes(txId))
                        Catch
                            w.EnvChange(10, Array.Empty(Of Byte)(), BitConverter.GetBytes(txId)) ' the transaction is gone either way
                            Throw
                        End Try
                    End If
                Case 9 ' TM_SAVE_XACT
                    If tx Is Nothing Then Throw New InvalidOperationException("There is no open transaction.")
                    tx.Save(ReadBVarChar(r))
                Case Else
                    Throw New NotSupportedException("SqlServerStandIn does not handle transaction request " & request)
            End Select
            w.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            w.Fail(If(TryCast(ex, PostgresException)?.MessageText, ex.Message)) : w.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Sub EndTransaction(commit As Boolean)
        Dim t = tx
        tx = Nothing
        Try
            If commit Then t.Commit() Else t.Rollback()
        Finally
            t.Dispose()
        End Try
    End Sub
End Class
