Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Globalization

Namespace Global.DB
    ''' <summary>
    ''' A statement under construction: values become @name parameters and conditions gather into a
    ''' WHERE clause. It runs on a connection from ToolsFun.MsDbFun.NewConn(), or on the command,
    ''' transaction or connection a caller hands in.
    ''' </summary>
    Friend Class SqlQuery
        Private ReadOnly objCmd As New SqlCommand
        Private strConds As String = "1 = 1"

        ''' <summary>Adds a parameter of that value (Nothing gives NULL) and returns its name.</summary>
        Public Function P(ByVal parName As String, ByVal parValue As Object) As String
            Dim strName As String = "@" & parName.Substring(parName.IndexOf(".") + 1)
            If objCmd.Parameters.Contains(strName) Then strName &= objCmd.Parameters.Count
            objCmd.Parameters.AddWithValue(strName, If(parValue, DBNull.Value))
            Return strName
        End Function

        ''' <summary>Adds "AND parSql" to the conditions.</summary>
        Public Sub Where(ByVal parSql As String)
            strConds &= " AND " & parSql
        End Sub

        ''' <summary>" AND parCol parOp @value", or "" for a text value of Nothing or "".</summary>
        Public Function Cond(ByVal parCol As String, ByVal parValue As Object, Optional ByVal parOp As String = " = ") As String
            If (TypeOf parValue Is String OrElse parValue Is Nothing) AndAlso parValue & "" = "" Then Return ""
            Return " AND " & parCol & parOp & P(parCol, parValue)
        End Function

        ''' <summary>Adds Cond(parCol, parValue, parOp) to the conditions.</summary>
        Public Sub Eq(ByVal parCol As String, ByVal parValue As Object, Optional ByVal parOp As String = " = ")
            strConds &= Cond(parCol, parValue, parOp)
        End Sub

        ''' <summary>Adds the line-key parts acvNo, acvNo1, acmNo2 and acvNo2 of parAlias; 0 or less means any.</summary>
        Public Sub LineKey(ByVal parAlias As String, ByVal parAcvNo As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer)
            Dim aryCols() As String = {"acvNo", "acvNo1", "acmNo2", "acvNo2"}
            Dim aryVals() As Integer = {parAcvNo, parAcvNo1, parAcmNo2, parAcvNo2}
            For i As Integer = 0 To 3
                If aryVals(i) > 0 Then Eq(parAlias & aryCols(i), aryVals(i))
            Next
        End Sub

        ''' <summary>
        ''' Codes in force on parDate (text such as "2026/03/31" or "2026/3/5"; Nothing or "" adds
        ''' nothing): started by then and, unless parWithStopped, not stopped before. NULL dates are
        ''' open.
        ''' </summary>
        Public Sub InForce(ByVal parStart As String, ByVal parStop As String, ByVal parDate As String, Optional ByVal parWithStopped As Boolean = False)
            If parDate & "" = "" Then Return
            Dim strDate As String = P("date", DateTime.Parse(parDate, CultureInfo.InvariantCulture))
            Where("(" & parStart & " IS NULL OR " & parStart & " <= " & strDate & ")")
            If Not parWithStopped Then Where("(" & parStop & " IS NULL OR " & parStop & " >= " & strDate & ")")
        End Sub

        Public ReadOnly Property Conds() As String
            Get
                Return strConds
            End Get
        End Property

        Public ReadOnly Property WhereSql() As String
            Get
                Return " WHERE " & strConds
            End Get
        End Property

        ''' <summary>Adds one parameter per column and returns their names, comma separated.</summary>
        Public Function Vals(ByVal parCols As String, ByVal ParamArray parValues() As Object) As String
            Dim aryCols() As String = parCols.Split(","c)
            Dim aryNames(aryCols.Length - 1) As String
            For i As Integer = 0 To aryCols.Length - 1
                aryNames(i) = P(aryCols(i).Trim(), parValues(i))
            Next
            Return String.Join(", ", aryNames)
        End Function

        ''' <summary>The rows that parSql returns.</summary>
        Public Function Fill(ByVal parSql As String) As DataTable
            Dim objDT As New DataTable
            Using objConn As SqlConnection = ToolsFun.MsDbFun.NewConn()
                objCmd.Connection = objConn
                objCmd.CommandText = parSql
                Using objDA As New SqlDataAdapter(objCmd)
                    objDA.Fill(objDT)
                End Using
            End Using
            Return objDT
        End Function

        ''' <summary>
        ''' Runs parSql on parSqlCm, or on a new command; on parTrans when given, else on parConn, else
        ''' on a new connection. A connection found closed is opened and closed again here.
        ''' </summary>
        Public Sub Exec(ByVal parSql As String, ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection)
            Dim objCm As SqlCommand = If(parSqlCm, New SqlCommand)
            If parTrans IsNot Nothing Then
                objCm.Connection = parTrans.Connection
                objCm.Transaction = parTrans
            ElseIf parSqlCm Is Nothing Then
                objCm.Connection = If(parConn, ToolsFun.MsDbFun.NewConn())
            End If
            Dim aryPars(objCmd.Parameters.Count - 1) As SqlParameter
            objCmd.Parameters.CopyTo(aryPars, 0)
            objCmd.Parameters.Clear()
            objCm.Parameters.Clear()
            objCm.Parameters.AddRange(aryPars)
            objCm.CommandType = CommandType.Text
            objCm.CommandText = parSql
            Dim bolOpened As Boolean = objCm.Connection.State = ConnectionState.Closed
            Try
                If bolOpened Then objCm.Connection.Open()
                objCm.ExecuteNonQuery()
            Finally
                If bolOpened Then objCm.Connection.Close()
                If parSqlCm Is Nothing Then
                    If parTrans Is Nothing AndAlso parConn Is Nothing Then objCm.Connection.Dispose()
                    objCm.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>parSelect, with "SELECT " put before it unless it starts with SELECT.</summary>
        Public Shared Function SelectSql(ByVal parSelect As String) As String
            If parSelect.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Return parSelect
            Return "SELECT " & parSelect
        End Function

        ''' <summary>" ORDER BY " and parOrderBy, or the first column when empty.</summary>
        Public Shared Function OrderSql(ByVal parOrderBy As String) As String
            Return " ORDER BY " & If(Trim(parOrderBy) = "", "1", parOrderBy)
        End Function

        ''' <summary>The text, or NULL for Nothing, DBNull or "".</summary>
        Public Shared Function NStr(ByVal parValue As Object) As SqlString
            If IsDBNull(parValue) OrElse parValue & "" = "" Then Return SqlString.Null
            Return New SqlString(CStr(parValue))
        End Function

        ''' <summary>A "0"/"1" flag: "0" for an empty value, else its text ("1" for a Val of 1).</summary>
        Public Shared Function NFlag(ByVal parValue As Object) As SqlString
            If IsDBNull(parValue) OrElse parValue & "" = "" Then Return New SqlString("0")
            Return New SqlString(CStr(parValue))
        End Function

        ''' <summary>The whole number, or NULL for empty text (and for 0 when parZeroNull).</summary>
        Public Shared Function NInt(ByVal parValue As Object, Optional ByVal parZeroNull As Boolean = False) As SqlInt32
            If IsDBNull(parValue) OrElse Trim(parValue & "") = "" Then Return SqlInt32.Null
            Dim intValue As Integer = CInt(Val(parValue & ""))
            If parZeroNull AndAlso intValue = 0 Then Return SqlInt32.Null
            Return intValue
        End Function

        ''' <summary>The date and time, or NULL for empty text.</summary>
        Public Shared Function NDate(ByVal parValue As Object) As SqlDateTime
            If IsDBNull(parValue) OrElse Trim(parValue & "") = "" Then Return SqlDateTime.Null
            Return CDate(parValue)
        End Function
    End Class
End Namespace
