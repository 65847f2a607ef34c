Imports System.Data.SqlClient
Imports DB.BaseSql.DAT
Imports DB.Prod.DAT
Imports ToolsFun
Imports Xunit

''' <summary>The rules of the data classes that the jobs rest on.</summary>
Public Class DataTests
    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test starts from the reset data plus
    ''' these two payment-2 lines.
    ''' </summary>
    Public Sub New()
        Db.Reset()
        ' A second payment: 1,000 and an adjustment of 500 under the first line, 800 under the second.
        Db.Execute("INSERT INTO payVisa (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvMoney, acvAdjustMoney, inspect)" &
                   " VALUES (115, 1, 0, 1, 0, 0, 0, 115, 2, 1, 'A01', 1000, 500, 1), (115, 1, 0, 2, 0, 0, 0, 115, 2, 2, 'B02', 800, 0, 2)")
    End Sub

    ''' <summary>
    ''' The grid query for one payment of the example's approval; every other argument is fixed.
    ''' </summary>
    Private Shared Function Grid(ByVal parPayNo As Integer) As DataTable
        Return ProdDT.GetAllActVisaDT(115, 1, 0, 0, -1, 0, 0, 0, 115, parPayNo, 0, 0, "1", -1, 0, 0,
                                      Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "3", Nothing, Nothing)
    End Function

    <Fact>
    Public Sub MoneyLeftCountsEveryPaymentAndTotalPayThisTimeOnlyThisOne()
        Dim objDT As DataTable = Grid(2)
        Assert.Equal({5500D, 4200D}, objDT.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("VisaMoneyLeft"))))
        ' TotalPayThisTime is this payment's money plus adjustment: 1,000 + 500 = 1,500 on the
        ' first line, 800 + 0 = 800 on the second.
        Assert.Equal({1500D, 800D}, objDT.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TotalPayThisTime"))))
        Assert.Equal("2026/03/05", Grid(1).Rows(0)("acvDateMemo"))
        ' The payment-2 lines are inserted without a date memo, so the column comes back as
        ' DBNull.
        Assert.Equal(DBNull.Value, objDT.Rows(0)("acvDateMemo"))
    End Sub

    <Fact>
    Public Sub NoFilterValuesTakeEveryLineAndOthersFilter()
        Assert.Equal(2, Db.Lines(2).Rows.Count)
        Assert.Equal(2, BasePayDT.GetAllPayVisaDT(115, 1, 2, 0, -1, 115, 2, 0, 0, 0, 0, 0, 0, Nothing, -1, 0, 0,
                                                  Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1").Rows(0)("acvNo"))
        Assert.Single(BasePayDT.GetAllPayVisaDT(115, 1, 0, 0, -1, 115, 2, 0, 0, 0, 0, 0, 0, Nothing, 1, 0, 0,
                                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1").Rows)
        Assert.Single(BasePayDT.GetAllPayVisaDT(115, 1, 0, 0, -1, 115, 2, 0, 0, 0, 0, 0, 0, Nothing, -1, 0, 0,
                                                "B02", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1").Rows)
        ' Payment 3 has no lines after the reset.
        Assert.Empty(Db.Lines(3).Rows)
    End Sub

    <Fact>
    Public Sub AnInsertIsRolledBackWithItsTransaction()
        Using objConn As SqlConnection = MsDbFun.NewConn()
            objConn.Open()
            Dim objTrans As SqlTransaction = objConn.BeginTransaction()
            BasePayMDL.InsertPayVisaGBA(115, 1, 115, 2, 2, 0, 0, 0, 0, 2, "B02", 115, "2201", "02", "2", "0", 1, Nothing, objTrans, Nothing)
            ' The count query passes objTrans, since SqlClient rejects a command on a connection
            ' with a pending transaction unless it carries that transaction.
            Assert.Equal(1, New SqlDataAdapter(New SqlCommand("SELECT * FROM payVisaGBA WHERE acpPayNo = 2", objConn, objTrans)).Fill(New DataTable))
            objTrans.Rollback()
        End Using
        ' Read on a new connection after the rollback; an empty result shows the insert ran inside
        ' the passed transaction.
        Assert.Empty(Db.SubRows(2).Rows)
    End Sub
End Class
