Namespace Global.DB.BasicData.DAT
    Public Class codDepartName
        ''' <summary>
        ''' The departments a user of department parDepCode may choose: that department and those its
        ''' user-department rights name, as depCode, depName.
        ''' </summary>
        Public Shared Function GetUserDepNameDT(ByVal parDepCode As String) As DataTable
            Dim q As New SqlQuery
            Dim strDep As String = q.P("depCode", parDepCode & "")
            Return q.Fill("SELECT D.depCode, D.depName FROM codDepart D WHERE D.depCode = " & strDep &
                          " OR D.depCode IN (SELECT R.udDepCode FROM codUserDep R WHERE R.udUserDep = " & strDep & ") ORDER BY D.depCode")
        End Function
    End Class
End Namespace
