Namespace Global.DB.BaseSql.DAT
    Public Class BasePayDT
        ''' <summary>Names of the codes of a line: AccKindName, orgName, BizName, PlanName, plnAliasNo, OulName, CostKindName.</summary>
        Friend Const CodeNames As String = "K.akName AS AccKindName, S.orgName, B.bizName AS BizName, P.plnPlanName AS PlanName, P.plnAliasNo, O.oulOutlayName AS OulName, C.ckName AS CostKindName"

        ''' <summary>The joins behind CodeNames for the line alias parAlias (without business and cost kind when not parFull).</summary>
        Friend Shared Function CodeJoins(ByVal parAlias As String, Optional ByVal parFull As Boolean = True) As String
            Dim strSql As String = " LEFT JOIN codAccKind K ON K.akCode = X.acvAccKind LEFT JOIN codBgtSource S ON S.orgCode = X.acvBgtSourceCode" &
                " LEFT JOIN codPlan P ON P.codCodeVer = X.acvOutlayYear AND P.codPlanCode = X.acvPlanCode" &
                " LEFT JOIN codOutlay O ON O.codCodeVer = X.acvOutlayYear AND O.oulOutlayCode = X.acvOutlayCode"
            If parFull Then strSql &= " LEFT JOIN codBiz B ON B.codCodeVer = X.acvOutlayYear AND B.bizCode = X.acvBizCode LEFT JOIN codCostKind C ON C.ckCode = X.acvCostKind"
            Return strSql.Replace("X.", parAlias & ".")
        End Function

        ''' <summary>
        ''' The pay lines (payVisa, all columns) of payment parPayYear/parPayNo under approval
        ''' parAcmYear/parAcmNo/parAcmNo1, with the names of their codes (CodeNames) and EditFlag ("1"
        ''' while the line has neither exchange nor transfer number, else "0"). "Any" is: 0 or less for
        ''' parAcvNo, parAcvNo1, parAcvSubNo, parAcmNo2 and parAcvNo2; below 0 for parInspect; 0 for the
        ''' other numbers; Nothing or "" for texts. parOrderKind "2" orders by payment and sub-number,
        ''' anything else by approval line and sub-number.
        ''' </summary>
        Public Shared Function GetAllPayVisaDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
                ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parPayYear As Integer, ByVal parPayNo As Integer,
                ByVal parAcvSubNo As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvOutlayYear As Integer,
                ByVal parFK_VisaNo As Integer, ByVal parFK_DetailNo As Integer, ByVal parAcmWordNum As String, ByVal parInspect As Integer,
                ByVal parAcmMonth As Integer, ByVal parAcmNoPrv As Integer, ByVal parAcvPlanCode As String, ByVal parAcvOutlayCode As String,
                ByVal parAcvAccKind As String, ByVal parAcvBgtSourceCode As String, ByVal parAcvBizCode As String,
                ByVal parAcvCostKind As String, ByVal parAcvBgtDepCode As String, ByVal parOrderKind As String) As DataTable
            Dim q As New SqlQuery
            q.Eq("Y.acmYear", parAcmYear) : q.Eq("Y.acmNo", parAcmNo) : q.Eq("Y.acmNo1", parAcmNo1)
            q.Eq("Y.acpPayYear", parPayYear) : q.Eq("Y.acpPayNo", parPayNo)
            q.LineKey("Y.", parAcvNo, parAcvNo1, parAcmNo2, parAcvNo2)
            If parAcvSubNo > 0 Then q.Eq("Y.acvSubNo", parAcvSubNo)
            If parAcvOutlayYear <> 0 Then q.Eq("Y.acvOutlayYear", parAcvOutlayYear)
            If parFK_VisaNo <> 0 Then q.Eq("Y.FK_VisaNo", parFK_VisaNo)
            If parFK_DetailNo <> 0 Then q.Eq("Y.FK_DetailNo", parFK_DetailNo)
            If parInspect >= 0 Then q.Eq("Y.inspect", parInspect)
            If parAcmMonth <> 0 Then q.Eq("M.acmMonth", parAcmMonth)
            If parAcmNoPrv <> 0 Then q.Eq("Y.acmNoPrv", parAcmNoPrv)
            q.Eq("M.acmWordNum", parAcmWordNum)
            q.Eq("Y.acvPlanCode", parAcvPlanCode) : q.Eq("Y.acvOutlayCode", parAcvOutlayCode) : q.Eq("Y.acvAccKind", parAcvAccKind)
            q.Eq("Y.acvBgtSourceCode", parAcvBgtSourceCode) : q.Eq("Y.acvBizCode", parAcvBizCode)
            q.Eq("Y.acvCostKind", parAcvCostKind) : q.Eq("Y.acvBgtDepCode", parAcvBgtDepCode)
            Return q.Fill("SELECT Y.*, " & CodeNames & ", CASE WHEN COALESCE(Y.acvExchNo, '') = '' AND COALESCE(Y.acvTranBNo, '') = '' THEN '1' ELSE '0' END AS EditFlag" &
                " FROM payVisa Y JOIN actMain M ON M.acmYear = Y.acmYear AND M.acmNo = Y.acmNo AND M.acmNo1 = Y.acmNo1" & CodeJoins("Y") & q.WhereSql &
                If(parOrderKind = "2", " ORDER BY Y.acpPayYear, Y.acpPayNo, Y.acvSubNo",
                   " ORDER BY Y.acvNo, Y.acvNo1, Y.acmNo2, Y.acvNo2, Y.acpPayYear, Y.acpPayNo, Y.acvSubNo"))
        End Function

        ''' <summary>
        ''' The GBA sub rows (payVisaGBA, all columns) of payment parPayYear/parPayNo under approval
        ''' parAcmYear/parAcmNo/parAcmNo1, with accKindName, OrgName, PlanName, plnAliasNo and OulName
        ''' (NULL where the row keeps its pay line's code). parSelect replaces that select list
        ''' (aliases G, K, S, P, O); Nothing keeps it. Line-key parts of 0 or less mean "any".
        ''' </summary>
        Public Shared Function GetPayVisaGBADT(ByVal parSelect As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer,
                ByVal parAcvNo2 As Integer, ByVal parPayYear As Integer, ByVal parPayNo As Integer) As DataTable
            Dim q As New SqlQuery
            q.Eq("G.acmYear", parAcmYear) : q.Eq("G.acmNo", parAcmNo) : q.Eq("G.acmNo1", parAcmNo1)
            q.Eq("G.acpPayYear", parPayYear) : q.Eq("G.acpPayNo", parPayNo)
            q.LineKey("G.", parAcvNo, parAcvNo1, parAcmNo2, parAcvNo2)
            If Trim(parSelect) = "" Then parSelect = "G.*, K.akName AS accKindName, S.orgName AS OrgName, P.plnPlanName AS PlanName, P.plnAliasNo, O.oulOutlayName AS OulName"
            Return q.Fill(SqlQuery.SelectSql(parSelect) &
                " FROM payVisaGBA G" & CodeJoins("G", False) & q.WhereSql &
                " ORDER BY G.acvNo, G.acvNo1, G.acmNo2, G.acvNo2, G.acpPayYear, G.acpPayNo, G.acvSubNo, G.gbaNo")
        End Function
    End Class
End Namespace
