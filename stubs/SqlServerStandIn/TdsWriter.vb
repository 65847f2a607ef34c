' SqlServerStandIn: a stand-in for SQL Server, used only to run the project here. It speaks enough
' TDS for System.Data.SqlClient and hands the work to PostgreSQL through Npgsql.
' TdsWriter: builds the server's token stream (LOGINACK, ENVCHANGE, COLMETADATA, ROW, ERROR, DONE).
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

' A result column: its TDS type (INTN, FLTN, DECIMALN, BITN, DATETIMN, NVARCHAR(max), VARBINARY(max)).
Friend Class TdsColumn
    Public Const TInt As Byte = &H26, TFloat As Byte = &H6D, TDecimal As Byte = &H6A, TBit As Byte = &H68,
                 TDateTime As Byte = &H6F, TNVarChar As Byte = &HE7, TVarBinary As Byte = &HA5
    Public Name As String, Type As Byte, Size As Byte, Scale As Byte
End Class

Friend Class TdsWriter
    ' SQL_Latin1_General_CP1_CI_AS, as sent in ENVCHANGE and in NVARCHAR TYPE_INFO.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Limit96 As BigInteger = BigInteger.One << 96
    Private ReadOnly ms As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(ms)

    Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Sub B(ParamArray v As Byte())
        w.Write(v)
    End Sub

    Private Sub U16(v As Integer)
        w.Write(CUShort(v))
    End Sub

    Private Sub BVarChar(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token with a USHORT length: Open writes it with a place for the length, Close fills it in.
    Private Function Open(token As Byte) As Long
        w.Write(token) : U16(0)
        Return ms.Position
    End Function

    Private Sub Close(start As Long)
        Dim len = ms.Position - start
        ms.Position = start - 2 : U16(CInt(len)) : ms.Position = ms.Length
    End Sub

    Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Dim at = Open(&HE3) : B(type) : BVarChar(newValue) : BVarChar(oldValue) : Close(at)
    End Sub

    Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Dim at = Open(&HE3) : B(type, CByte(newValue.Length)) : B(newValue) : B(CByte(oldValue.Length)) : B(oldValue) : Close(at)
    End Sub

    ' LOGINACK: interface T-SQL, TDS 7.4, program name and version 16.0.
    Sub LoginAck()
        Dim at = Open(&HAD) : B(1, &H74, 0, 0, 4) : BVarChar("Microsoft SQL Server") : B(16, 0, 0, 0) : Close(at)
    End Sub

    ' ERROR token; SqlClient turns it into a SqlException carrying the message.
    Sub Fail(message As String, Optional number As Integer = 50000, Optional severity As Byte = 16)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim at = Open(&HAA) : w.Write(number) : B(1, severity)
        U16(message.Length) : w.Write(Encoding.Unicode.GetBytes(message))
        BVarChar("SqlServerStandIn") : BVarChar("") : w.Write(1) : Close(at)
    End Sub

    ' DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF); status &H1 more, &H2 error, &H10 count, &H20 attention.
    Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        B(token) : U16(status) : U16(curCmd) : w.Write(count)
    End Sub

    Sub ReturnStatus(value As Integer)
        B(&H79) : w.Write(value)
    End Sub

    Sub ColMetadata(cols As TdsColumn())
        B(&H81) : U16(cols.Length)
        For Each c In cols
            w.Write(0) : U16(1) : B(c.Type) ' user type, flags (nullable), TYPE_INFO
            Select Case c.Type
                Case TdsColumn.TDecimal : B(17, 38, c.Scale)
                Case TdsColumn.TNVarChar : U16(&HFFFF) : B(Collation)
                Case TdsColumn.TVarBinary : U16(&HFFFF)
                Case Else : B(c.Size)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    Sub Row(cols As TdsColumn(), values As Object())
        B(&HD1)
        For i = 0 To cols.Length - 1
            Dim c = cols(i), v = values(i)
            Dim isPlp = c.Type = TdsColumn.TNVarChar OrElse c.Type = TdsColumn.TVarBinary
            If v Is Nothing OrElse v Is DBNull.Value Then
                If isPlp Then w.Write(ULong.MaxValue) Else B(0)
                Continue For
            End If
            Select Case c.Type
                Case TdsColumn.TInt
                    B(c.Size)
                    Select Case c.Size
                        Case 1 : B(CByte(v))
                        Case 2 : w.Write(CShort(v))
                        Case 4 : w.Write(CInt(v))
                        Case Else : w.Write(CLng(v))
                    End Select
                Case TdsColumn.TFloat
                    B(c.Size)
                    If c.Size = 4 Then w.Write(CSng(v)) Else w.Write(CDbl(v))
                Case TdsColumn.TBit : B(1, CByte(If(CBool(v), 1, 0)))
                Case TdsColumn.TDecimal
                    Dim d = CDec(v), m = Mantissa(d, c.Scale).ToByteArray()
                    Array.Resize(m, 16) : B(17, CByte(If(d < 0, 0, 1))) : B(m)
                Case TdsColumn.TDateTime
                    Dim dt = CDate(v), days = (dt.Date - New DateTime(1900, 1, 1)).Days
                    Dim t = (dt.TimeOfDay.Ticks * 3 + 50000) \ 100000 ' in 1/300 s
                    If t >= 25920000 Then days += 1 : t = 0
                    B(8) : w.Write(days) : w.Write(CInt(t))
                Case Else ' PLP: total length, one chunk, terminator
                    Dim bytes = If(TryCast(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
                    w.Write(CULng(bytes.Length))
                    If bytes.Length > 0 Then w.Write(bytes.Length) : B(bytes)
                    w.Write(0)
            End Select
        Next
    End Sub

    ' The unsigned integer that a DECIMAL of the given scale carries for the value.
    Shared Function Mantissa(v As Decimal, scale As Integer) As BigInteger
        Dim bits = Decimal.GetBits(Decimal.Round(v, scale, MidpointRounding.AwayFromZero))
        Dim raw(12) As Byte
        Buffer.BlockCopy(bits, 0, raw, 0, 12)
        Return New BigInteger(raw) * BigInteger.Pow(10, scale - ((bits(3) >> 16) And &HFF))
    End Function

    ' One scale for a DECIMAL column: the largest among its values, lowered while a value would
    ' not fit the 96 bits of a .NET Decimal.
    Shared Function DecimalScale(values As IEnumerable(Of Object)) As Byte
        Dim decs = values.OfType(Of Decimal)().ToList()
        Dim s = decs.Select(Function(d) (Decimal.GetBits(d)(3) >> 16) And &HFF).DefaultIfEmpty(0).Max()
        While s > 0 AndAlso decs.Any(Function(d) Mantissa(d, s) >= Limit96)
            s -= 1
        End While
        Return CByte(s)
    End Function
End Class
