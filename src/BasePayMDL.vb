Imports System.Data.SqlClient

Namespace Global.DB.BaseSql.DAT
    ''' <summary>
    ''' Writes pay lines (payVisa) and their GBA sub rows (payVisaGBA). Each method runs on parSqlCm
    ''' when given, else on a new command; on parTrans when given, else on parConn, else on a new
    ''' connection. Errors pass on to the caller.
    ''' </summary>
    Public Class BasePayMDL
        Private Const LineKeys As String = "acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo"

        ''' <summary>
        ''' Inserts one pay line. Texts arrive as the control holds them: empty codes, memos and dates
        ''' are stored as NULL, empty flags as "0", an outlay year of 0 as NULL; dates are read in the
        ''' current culture. parUpdUser, parPayeeNo and parPayeeName (Nothing: NULL) record who saved
        ''' the line and whom it pays.
        ''' </summary>
        Public Shared Sub InsertActPayVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer,
                ByVal parPayNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer,
                ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, ByVal parAcmNoPrv As Integer,
                ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Integer, ByVal parAcvOutlayCode As String,
                ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String, ByVal parAcvBizCode As String,
                ByVal parAcvPrePayFlag As String, ByVal parAcvVisaMoney As Double, ByVal parAcvMoney As Double,
                ByVal parAcvDateMemo As String, ByVal parAcvMemo As String, ByVal parAcvFinalKind As String,
                ByVal parAcvFinalDate As String, ByVal parAcvAdjustMoney As Double, ByVal parAcvTranID As String,
                ByVal parAcvTranBNo As String, ByVal parAcvTranDTime As String, ByVal parAcvTranUser As String,
                ByVal parAcvExchNo As String, ByVal parAcvPassMoney As Double, ByVal parAcvPassAdjustMoney As Double,
                ByVal parInspect As String, ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction,
                ByVal parConn As SqlConnection, ByVal parUpdUser As String, ByVal parAcvCostKind As String,
                ByVal parAcvBgtDepCode As String, ByVal parPayeeNo As String, ByVal parPayeeName As String,
                ByVal parFK_VisaNo As String, ByVal parFK_DetailNo As String, ByVal parAcvShouldPayFlag As String)
            Dim q As New SqlQuery
            Dim strCols As String = LineKeys & ", acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode," &
                " acvPrePayFlag, acvVisaMoney, acvMoney, acvDateMemo, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acvTranID," &
                " acvTranBNo, acvTranDTime, acvTranUser, acvExchNo, acvPassMoney, acvPassAdjustMoney, inspect, updUser, acvCostKind," &
                " acvBgtDepCode, acvPayeeNo, acvPayeeName, FK_VisaNo, FK_DetailNo, acvShouldPayFlag"
            q.Exec("INSERT INTO payVisa (" & strCols & ") VALUES (" & q.Vals(strCols, parAcmYear, parAcmNo, parPayYear, parPayNo, parAcvNo,
                parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, parAcmNoPrv, SqlQuery.NStr(parAcvPlanCode),
                SqlQuery.NInt(parAcvOutlayYear, True), SqlQuery.NStr(parAcvOutlayCode), SqlQuery.NStr(parAcvBgtSourceCode),
                SqlQuery.NStr(parAcvAccKind), SqlQuery.NStr(parAcvBizCode), SqlQuery.NFlag(parAcvPrePayFlag), CDec(parAcvVisaMoney),
                CDec(parAcvMoney), SqlQuery.NStr(parAcvDateMemo), SqlQuery.NStr(parAcvMemo), SqlQuery.NFlag(parAcvFinalKind),
                SqlQuery.NDate(parAcvFinalDate), CDec(parAcvAdjustMoney), SqlQuery.NStr(parAcvTranID), SqlQuery.NStr(parAcvTranBNo),
                SqlQuery.NDate(parAcvTranDTime), SqlQuery.NStr(parAcvTranUser), SqlQuery.NStr(parAcvExchNo), CDec(parAcvPassMoney),
                CDec(parAcvPassAdjustMoney), SqlQuery.NInt(parInspect), SqlQuery.NStr(parUpdUser), SqlQuery.NStr(parAcvCostKind),
                SqlQuery.NStr(parAcvBgtDepCode), SqlQuery.NStr(parPayeeNo), SqlQuery.NStr(parPayeeName), SqlQuery.NInt(parFK_VisaNo),
                SqlQuery.NInt(parFK_DetailNo), SqlQuery.NFlag(parAcvShouldPayFlag)) & ")", parSqlCm, parTrans, parConn)
        End Sub

        ''' <summary>
        ''' Inserts one GBA sub row under a pay line, numbered (gbaNo) after the line's last one. Empty
        ''' codes and an outlay year of 0 are stored as NULL: the pay line's code applies.
        ''' </summary>
        Public Shared Sub InsertPayVisaGBA(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer,
                ByVal parPayNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer,
                ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, ByVal parAcvPlanCode As String,
                ByVal parAcvOutlayYear As Integer, ByVal parAcvOutlayCode As String, ByVal parAcvBgtSourceCode As String,
                ByVal parAcvAccKind As String, ByVal parAcvPrePayFlag As String, ByVal parAcmNoPrv As Object,
                ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection)
            Dim q As New SqlQuery
            Dim strCols As String = LineKeys & ", acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvPrePayFlag"
            Dim strVals As String = q.Vals(strCols, parAcmYear, parAcmNo, parPayYear, parPayNo, parAcvNo, parAcmNo1, parAcvNo1,
                parAcmNo2, parAcvNo2, parAcvSubNo, SqlQuery.NInt(parAcmNoPrv), SqlQuery.NStr(parAcvPlanCode),
                SqlQuery.NInt(parAcvOutlayYear, True), SqlQuery.NStr(parAcvOutlayCode), SqlQuery.NStr(parAcvBgtSourceCode),
                SqlQuery.NStr(parAcvAccKind), SqlQuery.NFlag(parAcvPrePayFlag))
            Dim strSame As String = String.Join(" AND ", Array.ConvertAll(LineKeys.Split(","c), Function(c) c.Trim() & " = @" & c.Trim()))
            q.Exec("INSERT INTO payVisaGBA (" & strCols & ", gbaNo) SELECT " & strVals & ", COALESCE(MAX(gbaNo), 0) + 1 FROM payVisaGBA WHERE " & strSame,
                   parSqlCm, parTrans, parConn)
        End Sub

        ''' <summary>
        ''' Deletes the pay lines of payment parPayYear/parPayNo under approval
        ''' parAcmYear/parAcmNo/parAcmNo1; parAcvNo and parAcvSubNo of 0 or less mean all lines.
        ''' </summary>
        Public Shared Sub DeleteActPayVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer,
                ByVal parPayNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo As Integer, ByVal parAcvSubNo As Integer,
                ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection)
            Dim q As New SqlQuery
            q.Eq("acmYear", parAcmYear) : q.Eq("acmNo", parAcmNo) : q.Eq("acmNo1", parAcmNo1)
            q.Eq("acpPayYear", parPayYear) : q.Eq("acpPayNo", parPayNo)
            If parAcvNo > 0 Then q.Eq("acvNo", parAcvNo)
            If parAcvSubNo > 0 Then q.Eq("acvSubNo", parAcvSubNo)
            q.Exec("DELETE FROM payVisa" & q.WhereSql, parSqlCm, parTrans, parConn)
        End Sub

        ''' <summary>
        ''' Deletes the GBA sub rows of payment parPayYear/parPayNo under approval
        ''' parAcmYear/parAcmNo/parAcmNo1; line-key parts of 0 or less mean all.
        ''' </summary>
        Public Shared Sub DeletePayVisaGBA(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer,
                ByVal parPayNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo As Integer, ByVal parAcvSubNo As Integer,
                ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
                ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection)
            Dim q As New SqlQuery
            q.Eq("acmYear", parAcmYear) : q.Eq("acmNo", parAcmNo) : q.Eq("acmNo1", parAcmNo1)
            q.Eq("acpPayYear", parPayYear) : q.Eq("acpPayNo", parPayNo)
            q.LineKey("", parAcvNo, parAcvNo1, parAcmNo2, parAcvNo2)
            If parAcvSubNo > 0 Then q.Eq("acvSubNo", parAcvSubNo)
            q.Exec("DELETE FROM payVisaGBA" & q.WhereSql, parSqlCm, parTrans, parConn)
        End Sub
    End Class
End Namespace
