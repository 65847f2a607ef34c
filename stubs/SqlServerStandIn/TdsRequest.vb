' SqlServerStandIn: a stand-in for SQL Server, used only to run the project here. It speaks enough
' TDS for System.Data.SqlClient and hands the work to PostgreSQL through Npgsql.
' TdsRequest: reads what a client request carries: RPC parameter values and the statements of a batch.
Imports System.IO
Imports System.Text

Friend Module TdsRequest
    ' Where a request's data starts, past its ALL_HEADERS.
    Function SkipHeaders(m As Byte()) As Integer
        Dim total = If(m.Length >= 4, BitConverter.ToInt32(m, 0), 0)
        Return If(total >= 4 AndAlso total <= m.Length, total, 0)
    End Function

    Function ReadBVarChar(r As BinaryReader) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
    End Function

    ' One parameter value: TYPE_INFO, then the value (DBNull.Value for NULL).
    Function ReadValue(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H26, &H68, &H6D, &H6F, &H24, &H6E ' INTN, BITN, FLTN, DATETIMN, GUID, MONEYN
                r.ReadByte()
                Dim b = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return DBNull.Value
                Select Case t
                    Case &H26
                        Select Case b.Length
                            Case 1 : Return CShort(b(0))
                            Case 2 : Return BitConverter.ToInt16(b, 0)
                            Case 4 : Return BitConverter.ToInt32(b, 0)
                            Case Else : Return BitConverter.ToInt64(b, 0)
                        End Select
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(b.Length = 4, CObj(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6F
                        Dim base = New DateTime(1900, 1, 1)
                        If b.Length = 4 Then Return base.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return base.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds((BitConverter.ToUInt32(b, 4) * 20L + 3) \ 6)
                    Case &H24 : Return New Guid(b)
                    Case Else ' money in ten-thousandths; the 8-byte form comes high half first
                        Dim v = If(b.Length = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4))
                        Return v / 10000D
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim positive = r.ReadByte() = 1
                Dim mag = r.ReadBytes(n - 1)
                Array.Resize(mag, 16)
                Return New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), Not positive, scale)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim max = r.ReadUInt16()
                If t <> &HA5 AndAlso t <> &HAD Then r.ReadBytes(5) ' collation
                Dim b As Byte()
                If max = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    Dim n = r.ReadUInt16()
                    b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
                If b Is Nothing Then Return DBNull.Value
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(b)
                If t = &HA7 OrElse t = &HAF Then Return Encoding.Latin1.GetString(b)
                Return b
            Case &H28, &H29, &H2A, &H2B ' DATEN, TIMEN, DATETIME2N, DATETIMEOFFSETN
                Dim scale = If(t = &H28, 0, CInt(r.ReadByte()))
                Dim b = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return DBNull.Value
                Dim timeLen = If(t = &H28, 0, b.Length - If(t = &H29, 0, 3) - If(t = &H2B, 2, 0))
                Dim ticks = 0L
                For i = timeLen - 1 To 0 Step -1
                    ticks = ticks * 256 + b(i)
                Next
                ticks *= CLng(Math.Pow(10, 7 - scale))
                If t = &H29 Then Return TimeSpan.FromTicks(ticks)
                Dim dt = New DateTime(1, 1, 1).AddDays(b(timeLen) Or (CInt(b(timeLen + 1)) << 8) Or (CInt(b(timeLen + 2)) << 16)).AddTicks(ticks)
                If t <> &H2B Then Return dt
                Dim offset = TimeSpan.FromMinutes(BitConverter.ToInt16(b, timeLen + 3))
                Return New DateTimeOffset(dt + offset, offset)
            Case Else
                Throw New NotSupportedException("SqlServerStandIn cannot read parameters of TDS type 0x" & t.ToString("X2"))
        End Select
    End Function

    ' A PLP value: total length (all ones for NULL), chunks, and a zero-length terminator.
    Private Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    ' The statements of a batch, split at semicolons outside quotes and comments.
    Function SplitStatements(sql As String) As List(Of String)
        Dim list As New List(Of String), start = 0, i = 0
        While i < sql.Length
            Dim c = sql(i), nx = If(i + 1 < sql.Length, sql(i + 1), " "c)
            If c = "'"c OrElse c = """"c Then
                i = sql.IndexOf(c, i + 1)
            ElseIf c = "-"c AndAlso nx = "-"c Then
                i = sql.IndexOf(ControlChars.Lf, i)
            ElseIf c = "/"c AndAlso nx = "*"c Then
                i = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                If i >= 0 Then i += 1
            ElseIf c = ";"c Then
                list.Add(sql.Substring(start, i - start)) : start = i + 1
            End If
            If i < 0 Then i = sql.Length
            i += 1
        End While
        If start < sql.Length Then list.Add(sql.Substring(start))
        Return list.Where(Function(s) s.Trim().Length > 0).ToList()
    End Function
End Module
