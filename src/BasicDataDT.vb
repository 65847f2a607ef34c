Namespace Global.DB.BasicData.DAT
    ''' <summary>Code lists; value in the first column, text in the second.</summary>
    Public Class BasicDataDT
        ''' <summary>The account kinds (經資門): akCode, akName.</summary>
        Public Shared Function GetAccKindDT() As DataTable
            Return New SqlQuery().Fill("SELECT akCode, akName FROM codAccKind ORDER BY akCode")
        End Function

        ''' <summary>The cost kinds (預算科目): ckCode, ckName.</summary>
        Public Shared Function GetCostKindDT() As DataTable
            Return New SqlQuery().Fill("SELECT ckCode, ckName FROM codCostKind ORDER BY ckCode")
        End Function

        ''' <summary>
        ''' The budget sources: Code (orgCode) and Name (orgName, or code, parSep and name when
        ''' parShowCode), or the select list parSelect (alias S). Filters, each skipped when Nothing or
        ''' "": in force at some time in ROC year parYear, in force on parDate, code parCode, name LIKE
        ''' parName, use flag parUseFlag. parOrderBy: the ORDER BY list (default: first column).
        ''' </summary>
        Public Shared Function GetBgtSourceDT(ByVal parSelect As String, ByVal parYear As String, ByVal parCode As String,
                ByVal parName As String, ByVal parUseFlag As String, ByVal parDate As String, ByVal parSep As String,
                ByVal parShowCode As Boolean, ByVal parOrderBy As String) As DataTable
            Dim q As New SqlQuery
            q.Eq("S.orgCode", parCode) : q.Eq("S.orgName", parName, " LIKE ") : q.Eq("S.orgUseFlag", parUseFlag)
            If parYear & "" <> "" Then
                Dim intYear As Integer = CInt(parYear) + 1911
                q.Where("(S.orgStartDate IS NULL OR S.orgStartDate < " & q.P("nextYear", New DateTime(intYear + 1, 1, 1)) & ")")
                q.Where("(S.orgStopDate IS NULL OR S.orgStopDate >= " & q.P("year", New DateTime(intYear, 1, 1)) & ")")
            End If
            q.InForce("S.orgStartDate", "S.orgStopDate", parDate)
            If Trim(parSelect) = "" Then parSelect = "S.orgCode AS Code, " & If(parShowCode, "S.orgCode + " & q.P("sep", If(parSep, " ")) & " + S.orgName", "S.orgName") & " AS Name"
            Return q.Fill(SqlQuery.SelectSql(parSelect) & " FROM codBgtSource S" & q.WhereSql & SqlQuery.OrderSql(parOrderBy))
        End Function

        ''' <summary>
        ''' The plans: Code ("codCodeVer" parSep "codPlanCode", or the code alone when parSep is
        ''' Nothing) and Name (code, or plnAliasNo when parShowAlias, then name), or the select list
        ''' parSelect (alias P). Filters, each skipped when 0, Nothing or "": code version parCodeVer,
        ''' code LIKE parPlanCode, business parBizCode, use flag parUseFlag, in force on parDate, name
        ''' LIKE parPlanName, alias parAliasNo, a right of department parDepCode.
        ''' parOrderBy: the ORDER BY list (default: first column).
        ''' </summary>
        Public Shared Function GetPlanDT(ByVal parSelect As String, ByVal parCodeVer As Integer, ByVal parPlanCode As String,
                ByVal parBizCode As String, ByVal parUseFlag As String, ByVal parDate As String, ByVal parSep As String,
                ByVal parShowAlias As Boolean, ByVal parPlanName As String, ByVal parAliasNo As String, ByVal parDepCode As String,
                ByVal parOrderBy As String) As DataTable
            Return PlanDT(parSelect, parCodeVer, parPlanCode, parBizCode, parUseFlag, parDate, False, parSep, parShowAlias,
                          parPlanName, parAliasNo, parDepCode & "" <> "", parDepCode, Nothing, parOrderBy)
        End Function

        ''' <summary>
        ''' GetPlanDT's list. parWithStopped keeps plans stopped before parDate. parByRight keeps plans
        ''' with a department-plan-outlay right, of department parDepCode and outlay parOutlayCode
        ''' where given.
        ''' </summary>
        Friend Shared Function PlanDT(ByVal parSelect As String, ByVal parCodeVer As Integer, ByVal parPlanCode As String,
                ByVal parBizCode As String, ByVal parUseFlag As String, ByVal parDate As String, ByVal parWithStopped As Boolean,
                ByVal parSep As String, ByVal parShowAlias As Boolean, ByVal parPlanName As String, ByVal parAliasNo As String,
                ByVal parByRight As Boolean, ByVal parDepCode As String, ByVal parOutlayCode As String, ByVal parOrderBy As String) As DataTable
            Dim q As New SqlQuery
            If parCodeVer <> 0 Then q.Eq("P.codCodeVer", parCodeVer)
            q.Eq("P.codPlanCode", parPlanCode, " LIKE ") : q.Eq("P.plnBizCode", parBizCode) : q.Eq("P.plnUseFlag", parUseFlag)
            q.Eq("P.plnPlanName", parPlanName, " LIKE ") : q.Eq("P.plnAliasNo", parAliasNo)
            q.InForce("P.plnStartDate", "P.plnStopDate", parDate, parWithStopped)
            If parByRight Then q.Where("EXISTS (SELECT 1 FROM codDepPlanOutlay R WHERE R.codCodeVer = P.codCodeVer AND R.rtPlanCode = P.codPlanCode" &
                                       q.Cond("R.rtDepCode", parDepCode) & q.Cond("R.rtOutlayCode", parOutlayCode) & ")")
            If Trim(parSelect) = "" Then
                parSelect = If(parSep Is Nothing, "P.codPlanCode", "CAST(P.codCodeVer AS varchar(10)) + " & q.P("sep", parSep) & " + P.codPlanCode") &
                    " AS Code, " & If(parShowAlias, "COALESCE(P.plnAliasNo, P.codPlanCode)", "P.codPlanCode") & " + ' ' + COALESCE(P.plnPlanName, '') AS Name"
            End If
            Return q.Fill(SqlQuery.SelectSql(parSelect) & " FROM codPlan P" & q.WhereSql & SqlQuery.OrderSql(parOrderBy))
        End Function
    End Class
End Namespace
