Namespace Global.DB.LSBAct.DAT
    ''' <summary>The plans and outlays a department may use (department-plan-outlay rights).</summary>
    Public Class BaseCodeDT
        ''' <summary>
        ''' The plans: see BasicDataDT.GetPlanDT for parSelect, parSep, parShowAlias, parOrderBy and the
        ''' filters (0, Nothing or "": any). parPlanCode is a LIKE pattern; parDate is "yyyy/MM/dd".
        ''' parByRight keeps plans with a right of department parDepCode (any department when empty)
        ''' and of outlay parOutlayCode (when given); parWithStopped keeps plans stopped before parDate.
        ''' </summary>
        Public Shared Function GetDepPlanDT(ByVal parSelect As String, ByVal parCodeVer As Integer, ByVal parDepCode As String,
                ByVal parPlanCode As String, ByVal parDate As String, ByVal parOutlayCode As String, ByVal parSep As String,
                ByVal parWithStopped As Boolean, ByVal parUseFlag As String, ByVal parPlanName As String, ByVal parOrderBy As String,
                ByVal parShowAlias As Boolean, ByVal parByRight As Boolean) As DataTable
            Return Global.DB.BasicData.DAT.BasicDataDT.PlanDT(parSelect, parCodeVer, parPlanCode, Nothing, parUseFlag, parDate,
                parWithStopped, parSep, parShowAlias, parPlanName, Nothing, parByRight, parDepCode, parOutlayCode, parOrderBy)
        End Function

        ''' <summary>
        ''' The outlays: see BasicData.GetOutlayDT for parSelect, parSep, parOrderBy and the filters
        ''' (0, Nothing or "": any). parOutlayCode is a LIKE pattern; parDate is "yyyy/MM/dd".
        ''' parByRight keeps outlays with a right of department parDepCode (any department when empty)
        ''' and of a plan LIKE parPlanCode (when given); parWithStopped keeps outlays stopped before
        ''' parDate.
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelect As String, ByVal parCodeVer As Integer, ByVal parDepCode As String,
                ByVal parPlanCode As String, ByVal parOutlayCode As String, ByVal parDate As String, ByVal parParentCode As String,
                ByVal parSep As String, ByVal parWithStopped As Boolean, ByVal parUseFlag As String, ByVal parOutlayName As String,
                ByVal parOrderBy As String, ByVal parByRight As Boolean) As DataTable
            Return BasicData.OutlayDT(parSelect, parCodeVer, parOutlayCode, parParentCode, 0, parUseFlag, parDate, parWithStopped,
                parSep, parOutlayName, Nothing, 0, parByRight, parDepCode, parPlanCode, parOrderBy)
        End Function
    End Class
End Namespace
