Namespace Global.DB.LSBAct.DAT
    Public Class BasicData
        ''' <summary>
        ''' The outlays: the select clause parSelect (alias A, the outlay table; "SELECT" may be left
        ''' out), by default Code ("codCodeVer" parSep "oulOutlayCode") and Name (code and name).
        ''' Filters, each skipped when 0, Nothing or "": code version parCodeVer, in force on parDate
        ''' ("yyyy/M/d"), code LIKE parOutlayCode, parent parParentCode, level parLevel, name LIKE
        ''' parOutlayName, use flag "1" when parUseOnly. The outlay parKeepVer:parKeepCode (when
        ''' given) is listed whatever the filters. parOrderBy: the ORDER BY list (default: first column).
        ''' </summary>
        Public Shared Function GetOutlayDT(ByVal parSelect As String, ByVal parCodeVer As Integer, ByVal parDate As String,
                ByVal parKeepCode As String, ByVal parKeepVer As Integer, ByVal parOutlayCode As String, ByVal parParentCode As String,
                ByVal parLevel As Integer, ByVal parSep As String, ByVal parUseOnly As Boolean, ByVal parOutlayName As String,
                ByVal parOrderBy As String) As DataTable
            Return OutlayDT(parSelect, parCodeVer, parOutlayCode, parParentCode, parLevel, If(parUseOnly, "1", Nothing), parDate, False,
                            parSep, parOutlayName, parKeepCode, parKeepVer, False, Nothing, Nothing, parOrderBy)
        End Function

        ''' <summary>
        ''' GetOutlayDT's list. parWithStopped keeps outlays stopped before parDate. parByRight keeps
        ''' outlays with a department-plan-outlay right, of department parDepCode and plan LIKE
        ''' parPlanCode where given.
        ''' </summary>
        Friend Shared Function OutlayDT(ByVal parSelect As String, ByVal parCodeVer As Integer, ByVal parOutlayCode As String,
                ByVal parParentCode As String, ByVal parLevel As Integer, ByVal parUseFlag As String, ByVal parDate As String,
                ByVal parWithStopped As Boolean, ByVal parSep As String, ByVal parOutlayName As String, ByVal parKeepCode As String,
                ByVal parKeepVer As Integer, ByVal parByRight As Boolean, ByVal parDepCode As String, ByVal parPlanCode As String,
                ByVal parOrderBy As String) As DataTable
            Dim q As New SqlQuery
            If parCodeVer <> 0 Then q.Eq("A.codCodeVer", parCodeVer)
            If parLevel <> 0 Then q.Eq("A.oulLevel", parLevel)
            q.Eq("A.oulOutlayCode", parOutlayCode, " LIKE ") : q.Eq("A.oulParentCode", parParentCode)
            q.Eq("A.oulUseFlag", parUseFlag) : q.Eq("A.oulOutlayName", parOutlayName, " LIKE ")
            q.InForce("A.oulStartDate", "A.oulStopDate", parDate, parWithStopped)
            If parByRight Then q.Where("EXISTS (SELECT 1 FROM codDepPlanOutlay R WHERE R.codCodeVer = A.codCodeVer AND R.rtOutlayCode = A.oulOutlayCode" &
                                       q.Cond("R.rtDepCode", parDepCode) & q.Cond("R.rtPlanCode", parPlanCode, " LIKE ") & ")")
            Dim strWhere As String = q.WhereSql
            If parKeepCode & "" <> "" Then
                strWhere = " WHERE (" & q.Conds & ") OR (A.codCodeVer = " & q.P("keepVer", parKeepVer) & " AND A.oulOutlayCode = " & q.P("keepCode", parKeepCode) & ")"
            End If
            If Trim(parSelect) = "" Then
                parSelect = "CAST(A.codCodeVer AS varchar(10)) + " & q.P("sep", If(parSep, ":")) & " + A.oulOutlayCode AS Code, A.oulOutlayCode + ' ' + COALESCE(A.oulOutlayName, '') AS Name"
            End If
            Return q.Fill(SqlQuery.SelectSql(parSelect) & " FROM codOutlay A" & strWhere & SqlQuery.OrderSql(parOrderBy))
        End Function
    End Class
End Namespace
