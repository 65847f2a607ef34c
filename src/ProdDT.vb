Namespace Global.DB.Prod.DAT
    Public Class ProdDT
        Private Const PayOfLine As String = " FROM payVisa Y WHERE Y.acmYear = V.acmYear AND Y.acmNo = V.acmNo AND Y.acmNo1 = V.acmNo1" &
            " AND Y.acvNo = V.acvNo AND Y.acvNo1 = V.acvNo1 AND Y.acmNo2 = V.acmNo2 AND Y.acvNo2 = V.acvNo2"

        ''' <summary>
        ''' The lines (actVisa, all columns; the grid rows) of approval parAcmYear/parAcmNo/parAcmNo1,
        ''' with the names of their codes, acvBgtDepName, the approval's acmMonth, acmWordNum,
        ''' acmStatus, acmBgtUnitNo and BgtDepName, and:
        ''' VisaMoneyLeft, the approved amount less the amounts and adjustments of all pay lines under
        ''' the line; TotalPayThisTime, those of payment parPayYear/parPayNo alone; acvDateMemo, that
        ''' payment's date memo on the line.
        ''' "Any" is: 0 or less for parAcvNo, parAcvNo1, parAcmNo2 and parAcvNo2; below 0 for
        ''' parInspect; 0 for the other numbers; Nothing or "" for texts. parLeftOnly 1 keeps only lines
        ''' with money left. parAcmStatus is the approval's status ("3": approved).
        ''' </summary>
        Public Shared Function GetAllActVisaDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
                ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
                ByVal parAcmMonth As Integer, ByVal parPayYear As Integer, ByVal parPayNo As Integer, ByVal parAcvBgtYear As Integer,
                ByVal parAcvBgtMonth As Integer, ByVal parAcmWordNum As String, ByVal parInspect As Integer, ByVal parAcvOutlayYear As Integer,
                ByVal parLeftOnly As Integer, ByVal parAcvPlanCode As String, ByVal parAcvOutlayCode As String, ByVal parAcvAccKind As String,
                ByVal parAcvBgtSourceCode As String, ByVal parAcvBizCode As String, ByVal parAcvCostKind As String,
                ByVal parAcvBgtDepCode As String, ByVal parAcmStatus As String, ByVal parAcvPrePayFlag As String,
                ByVal parAcmBgtUnitNo As String) As DataTable
            Dim q As New SqlQuery
            Dim strThis As String = " AND Y.acpPayYear = " & q.P("payYear", parPayYear) & " AND Y.acpPayNo = " & q.P("payNo", parPayNo)
            Dim strPaid As String = "SELECT SUM(COALESCE(Y.acvMoney, 0) + COALESCE(Y.acvAdjustMoney, 0))" & PayOfLine
            Dim strLeft As String = "V.acvMoney - COALESCE((" & strPaid & "), 0)"
            q.Eq("V.acmYear", parAcmYear) : q.Eq("V.acmNo", parAcmNo) : q.Eq("V.acmNo1", parAcmNo1)
            q.LineKey("V.", parAcvNo, parAcvNo1, parAcmNo2, parAcvNo2)
            If parAcmMonth <> 0 Then q.Eq("M.acmMonth", parAcmMonth)
            If parAcvBgtYear <> 0 Then q.Eq("V.acvBgtYear", parAcvBgtYear)
            If parAcvBgtMonth <> 0 Then q.Eq("V.acvBgtMonth", parAcvBgtMonth)
            If parInspect >= 0 Then q.Eq("V.inspect", parInspect)
            If parAcvOutlayYear <> 0 Then q.Eq("V.acvOutlayYear", parAcvOutlayYear)
            If parLeftOnly = 1 Then q.Where(strLeft & " > 0")
            q.Eq("M.acmWordNum", parAcmWordNum) : q.Eq("M.acmStatus", parAcmStatus) : q.Eq("M.acmBgtUnitNo", parAcmBgtUnitNo)
            q.Eq("V.acvPlanCode", parAcvPlanCode) : q.Eq("V.acvOutlayCode", parAcvOutlayCode) : q.Eq("V.acvAccKind", parAcvAccKind)
            q.Eq("V.acvBgtSourceCode", parAcvBgtSourceCode) : q.Eq("V.acvBizCode", parAcvBizCode)
            q.Eq("V.acvCostKind", parAcvCostKind) : q.Eq("V.acvBgtDepCode", parAcvBgtDepCode) : q.Eq("V.acvPrePayFlag", parAcvPrePayFlag)
            Return q.Fill("SELECT V.*, M.acmMonth, M.acmWordNum, M.acmStatus, M.acmBgtUnitNo, U.depName AS BgtDepName, D.depName AS acvBgtDepName, " &
                Global.DB.BaseSql.DAT.BasePayDT.CodeNames & ", " & strLeft & " AS VisaMoneyLeft, COALESCE((" & strPaid & strThis & "), 0) AS TotalPayThisTime," &
                " (SELECT MAX(Y.acvDateMemo)" & PayOfLine & strThis & ") AS acvDateMemo" &
                " FROM actVisa V JOIN actMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo AND M.acmNo1 = V.acmNo1" &
                " LEFT JOIN codDepart U ON U.depCode = M.acmBgtUnitNo LEFT JOIN codDepart D ON D.depCode = V.acvBgtDepCode" &
                Global.DB.BaseSql.DAT.BasePayDT.CodeJoins("V") & q.WhereSql & " ORDER BY V.acvNo, V.acvNo1, V.acmNo2, V.acvNo2")
        End Function
    End Class
End Namespace
