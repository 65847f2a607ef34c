Imports System.Data.SqlClient
Imports System.IO
Imports DB.BaseSql.DAT
Imports ToolsFun
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The example's database, reset from example/data.sql before each test.</summary>
Public Class Db
    ''' <summary>
    ''' Walks up from the output folder until one holds example/data.sql; TrimEnd is needed because
    ''' BaseDirectory ends with a separator and GetDirectoryName would otherwise return the same
    ''' folder. All tests share this database, hence the disabled parallelization.
    ''' </summary>
    Public Shared Sub Reset()
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(strDir, "example", "data.sql"))
            strDir = Path.GetDirectoryName(strDir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Execute(File.ReadAllText(Path.Combine(strDir, "example", "data.sql")))
    End Sub

    Public Shared Sub Execute(ByVal parSql As String)
        Using objConn As SqlConnection = MsDbFun.NewConn()
            objConn.Open()
            ' The whole string runs as one batch, so several statements separated by semicolons
            ' can be passed at once.
            Call New SqlCommand(parSql, objConn).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The stored lines of payment parPayNo of the example's approval.</summary>
    Public Shared Function Lines(ByVal parPayNo As Integer) As DataTable
        ' Every line of the payment, with the filters set to their no-filter values.
        Return BasePayDT.GetAllPayVisaDT(115, 1, 0, 0, -1, 115, parPayNo, 0, 0, 0, 0, 0, 0, Nothing, -1, 0, 0,
                                         Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1")
    End Function

    ''' <summary>
    ''' The payVisaGBA sub rows of payment parPayNo.
    ''' </summary>
    Public Shared Function SubRows(ByVal parPayNo As Integer) As DataTable
        Return BasePayDT.GetPayVisaGBADT(Nothing, 115, 1, 0, 0, -1, -1, -1, 115, parPayNo)
    End Function
End Class
