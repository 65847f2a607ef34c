Namespace Global.DB.BasicData.DAT.DAL
    Public Class CodLocalAuditName
        ''' <summary>The inspectors, laCode (0 for none, then 1, 2, …) and laName, in code order.</summary>
        Public Shared Function GetSelectDTForDDL() As DataTable
            Return New SqlQuery().Fill("SELECT laCode, laName FROM codLocalAudit ORDER BY laCode")
        End Function
    End Class
End Namespace
