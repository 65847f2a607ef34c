Imports Xunit

''' <summary>One test a job of the control, through the example page.</summary>
Public Class JobTests
    ''' <summary>
    ''' One Browser per test instance, so no session or field state leaks between tests.
    ''' </summary>
    ReadOnly b As New Browser

    Public Sub New()
        Db.Reset()
    End Sub

    <Fact>
    Public Sub ViewShowsTheStoredSplitReadOnly()
        b.Open(1)
        ' One TBdgAcvMoney per budget row, but only one stored line, under the first row.
        Assert.Equal({"7,000", "5,000"}, b.Names("TBdgAcvMoney").Select(Function(n) b.Values(n)))
        Assert.Equal("3,000", Assert.Single(b.Names("TBdlAcvMoney").Select(Function(n) b.Values(n))))
        Assert.Single(b.Names("DDLdl2bgtSource"))
        Assert.Equal("D01", b.Value("DDLBgtDep"))
        ' In view mode every amount and memo box is disabled while Edit stays enabled.
        For Each strName In {"TBdgAcvMoney", "TBacvDateMemo", "TBdlAcvMoney", "TBdlAcvMemo"}
            Assert.Contains(b.Names(strName)(0), b.Disabled)
        Next
        Assert.DoesNotContain("BtnEdit", b.Disabled)
    End Sub

    <Fact>
    Public Sub AddStartsANewSplitWithTheAmountLeft()
        b.Open(2)
        b.Click("BtnAdd")
        ' Payment 2 starts with no lines, so Add fills the first new line with the 7,000 left on
        ' its row and leaves the other empty.
        Assert.Equal({"7,000", ""}, b.Names("TBdlAcvMoney").Select(Function(n) b.Values(n)))
        Assert.DoesNotContain(b.Names("TBdlAcvMoney")(0), b.Disabled)
        ' Plan and outlay option values join a year and a code with a colon.
        Assert.Contains("115:A01", b.Options(b.Names("DDLdlPlanName")(0)))
        Assert.Contains("115:1101", b.Options(b.Names("DDLdlOulName")(0)))
        Assert.Contains("2", b.Options(b.Names("DDLdlInspect")(0)))
        Assert.Contains("1", b.Options(b.Names("DDLdlAccKind")(0)))
    End Sub

    <Fact>
    Public Sub EditShowsWhatIsLeftPlusThisPayment()
        ' Inspector codes that are not list positions.
        Db.Execute("DELETE FROM codLocalAudit WHERE laCode = 0")
        b.Open(1)
        b.Click("BtnEdit")
        ' Edit adds this payment back to what is left: 7,000 shown in view plus this payment's
        ' 3,000 gives 10,000.
        Assert.Equal("10,000", b.Value("TBdgAcvMoney"))
        Assert.Equal("3,000", b.Value("TBdlAcvMoney"))
        Assert.DoesNotContain(b.Names("TBdlAcvMoney")(0), b.Disabled)
        Assert.Equal("C1", b.Value("DDLdlAcvCostKind"))
        Assert.Equal({"C1", "C2"}, b.Options(b.Names("DDLdlAcvCostKind")(0)))
        ' The stored inspector code is chosen by its value even with the code-0 entry gone.
        Assert.Equal("1", b.Value("DDLdlInspect"))
    End Sub

    <Fact>
    Public Sub SplitAddsALineToItsRow()
        b.Open(1)
        b.Click("BtnEdit")
        ' The second enabled Split button belongs to the second budget row; its new line is
        ' prefilled with that row's 5,000.
        b.Click("BtnSplit", 1)
        Assert.Equal("5,000", b.Value("ctl02$DataList1$ctl00$TBdlAcvMoney"))
        Assert.Equal(2, b.Names("TBdlAcvMoney").Count)
    End Sub

    <Fact>
    Public Sub GBASubRowsAreAddedSavedAndDeleted()
        b.Open(1)
        b.Click("BtnEdit")
        b.Click("BtnSplit", 1)
        b.SetValue("ctl02$DataList1$ctl00$TBdlAcvMoney", "1,000")
        b.Click("ctl02$DataList1$ctl00$BtnGBA")
        b.SetValue("ctl02$DataList1$ctl00$DataList2$ctl00$DDLdl2Plan", "115:A01")
        b.SetValue("ctl02$DataList1$ctl00$DataList2$ctl00$CBdl2PayKind", "on")
        b.Click("BtnSave")
        Dim objRow As DataRow = Db.SubRows(1).Select("acvNo = 2").Single()
        Assert.Equal(Db.Lines(1).Select("acvNo = 2").Single()("acvSubNo"), objRow("acvSubNo"))
        Assert.Equal({"A01", "1"}, {objRow("acvPlanCode"), objRow("acvPrePayFlag")})
        Assert.Equal("115:A01", b.Value("ctl02$DataList1$ctl00$DataList2$ctl00$DDLdl2Plan"))

        b.Click("BtnEdit")
        ' Clicking the GBA button again on the line removes its sub row, and the save then deletes
        ' it from the database.
        b.Click("ctl02$DataList1$ctl00$BtnGBA")
        b.Click("BtnSave")
        Assert.Empty(Db.SubRows(1).Select("acvNo = 2"))
        Assert.Empty(b.Names("ctl02$DataList1$ctl00$DataList2$ctl00$DDLdl2Plan"))
    End Sub

    <Fact>
    Public Sub SaveWritesTheLinesAndReturnsToView()
        b.Open(2)
        b.Click("BtnAdd")
        ' Without an index this sets the first line's amount.
        b.SetValue("TBdlAcvMoney", "2,000")
        b.Click("BtnSave")
        Dim objRow As DataRow = Db.Lines(2).Rows.Cast(Of DataRow).Single()
        ' The first line is numbered 1; 2,000 does not use up the 7,000 left, so acvFinalKind
        ' stays "0", and 7,000 - 2,000 leaves 5,000 on the row.
        Assert.Equal({1D, 2000D, "0"}, {CDec(objRow("acvNo")), CDec(objRow("acvMoney")), objRow("acvFinalKind")})
        Assert.Contains(b.Names("TBdlAcvMoney")(0), b.Disabled)
        Assert.Equal("5,000", b.Value("TBdgAcvMoney"))
    End Sub

    <Fact>
    Public Sub SaveChecksStopTheSaveAndWriteNothing()
        b.Open(2)
        b.Click("BtnAdd")
        b.SetValue("TBdgAdjustMoney", "-1")
        ' Each failed check leaves a message on the page and writes nothing; only after both
        ' values are corrected does the save go through.
        b.Click("BtnSave")
        Assert.Contains("第1筆調整數不得為負數。", b.Html)
        b.SetValue("TBdgAdjustMoney", "0")
        b.SetValue("TBdlAcvMoney", "7,001")
        b.Click("BtnSave")
        Assert.Contains("第1筆預算超出原動支剩餘金額。", b.Html)
        Assert.Empty(Db.Lines(2).Rows)
        b.SetValue("TBdlAcvMoney", "7,000")
        b.Click("BtnSave")
        Assert.DoesNotContain("預算超出", b.Html)
    End Sub

    <Fact>
    Public Sub SaveClosesARowThatIsUsedExactly()
        b.Open(2)
        b.Click("BtnAdd")
        b.SetValue("TBdlAcvMoney", "6,500")
        b.SetValue("TBdgAdjustMoney", "500")
        ' 6,500 + 500 adjustment = 7,000, exactly what is left, so the row is closed (acvFinalKind
        ' "1") and shows 0.
        b.Click("BtnSave")
        Dim objRow As DataRow = Db.Lines(2).Rows(0)
        Assert.Equal({"1", 500D}, {objRow("acvFinalKind"), CDec(objRow("acvAdjustMoney"))})
        Assert.Equal("0", b.Value("TBdgAcvMoney"))
    End Sub

    <Fact>
    Public Sub SaveTakesThePrePayAndShouldPayFlags()
        b.Open(2, "&autoPrePay=1&autoShouldPay=0")
        b.Click("BtnAdd")
        b.Click("BtnSave")
        ' autoPrePay and autoShouldPay in the query set the two flags that Save stores.
        Assert.Equal({"1", "0"}, {Db.Lines(2).Rows(0)("acvPrePayFlag"), Db.Lines(2).Rows(0)("acvShouldPayFlag")})

        Db.Reset()
        b.Open(2, "&shouldPay=1")
        b.Click("BtnAdd")
        ' With shouldPay=1 the box is disabled, yet the saved line still gets acvShouldPayFlag
        ' "1".
        Assert.Contains(b.Names("CBdlShouldPayFlag")(0), b.Disabled)
        b.Click("BtnSave")
        Assert.Equal({"1", "1"}, {Db.Lines(2).Rows(0)("acvPrePayFlag"), Db.Lines(2).Rows(0)("acvShouldPayFlag")})
    End Sub

    <Fact>
    Public Sub AFailedSaveIsRolledBackAndShown()
        b.Open(1)
        b.Click("BtnEdit")
        b.SetValue("TBdlAcvMoney", "1,000")
        b.SetValue("TBdlAcvMemo", New String("x"c, 300))
        ' The 300-character memo makes the save fail; the page shows an alert and the stored 3,000
        ' is unchanged, so the line's new amount was rolled back too.
        b.Click("BtnSave")
        Assert.Contains("alert(", b.Html)
        Assert.Equal(3000D, CDec(Db.Lines(1).Rows(0)("acvMoney")))
    End Sub

    <Fact>
    Public Sub CancelDropsThePostedChanges()
        b.Open(1)
        b.Click("BtnEdit")
        b.SetValue("TBdlAcvMoney", "1,000")
        b.Click("BtnCancel")
        ' Cancel reloads the stored 3,000 and returns the line to read-only.
        Assert.Equal("3,000", b.Value("TBdlAcvMoney"))
        Assert.Contains(b.Names("TBdlAcvMoney")(0), b.Disabled)
    End Sub

    <Fact>
    Public Sub DeleteRemovesThePaymentsLinesAndSubRows()
        b.Open(1)
        b.Click("BtnDelete")
        Assert.Empty(Db.Lines(1).Rows)
        Assert.Empty(Db.SubRows(1).Rows)
        Assert.Empty(b.Names("TBdlAcvMoney"))
    End Sub

    <Fact>
    Public Sub ImportPutsEachLineUnderTheRowItMatches()
        b.Open(1)
        b.Click("BtnEdit")
        ' Payment 1 is saved with 10,000 on the first row and a 1,000 split on the second, then
        ' imported into payment 2.
        b.SetValue("TBdlAcvMoney", "10,000")
        b.Click("BtnSplit", 1)
        b.SetValue("ctl02$DataList1$ctl00$TBdlAcvMoney", "1,000")
        b.Click("BtnSave")
        b.Open(2)
        b.Click("BtnAdd")
        b.SetValue("TBImportPayNo", "1")
        b.Click("BtnImport")
        Assert.Equal("10,000", b.Value("ctl01$DataList1$ctl00$TBdlAcvMoney"))
        Assert.Equal("1,000", b.Value("ctl02$DataList1$ctl00$TBdlAcvMoney"))
        ' Only plan A01 is reported as over its amount; B02 is not.
        Assert.Contains("計畫代碼：A01 超出請示金額。", b.Html)
        Assert.DoesNotContain("計畫代碼：B02", b.Html)
    End Sub

    <Fact>
    Public Sub TotalsAndStateForTheContainer()
        b.Open(1)
        b.Click("BtnEdit")
        b.Click("BtnSplit", 1)
        b.SetValue("ctl02$DataList1$ctl00$TBdlAcvMoney", "1,000")
        b.SetValue("TBSetMoney", "2500")
        b.Click("BtnSetMoney")
        ' BtnSetMoney puts TBSetMoney into the first line, and the total becomes 2,500 + 1,000 =
        ' 3,500.
        Assert.Equal("2500", b.Value("ctl01$DataList1$ctl00$TBdlAcvMoney"))
        Assert.Contains(">3,500</span>", b.Html)
        Assert.Contains(">D01</span>", b.Html)
        b.SetValue("ctl01$DataList1$ctl00$CBdlDel", "on")
        b.Click("BtnFind")
        ' With the first line's delete box checked, Find totals only the other line's 1,000.
        Assert.Contains(">1,000</span>", b.Html)
    End Sub

    <Fact>
    Public Sub ButtonStatesFollowMoneyLeftAndNumberedLines()
        b.Open(1)
        Assert.Empty(b.Names("BtnAdd").Concat(b.Names("BtnEdit")).Concat(b.Names("BtnDelete")).Where(Function(n) b.Disabled.Contains(n)))
        ' Marking every line with an exchange number and cutting the first row to the 3,000
        ' already paid leaves no money and no second row, so Add, Edit and Delete must all be
        ' disabled.
        Db.Execute("UPDATE payVisa SET acvExchNo = 'E1'; UPDATE actVisa SET acvMoney = 3000 WHERE acvNo = 1; DELETE FROM actVisa WHERE acvNo = 2")
        b.Open(1)
        ' Compares the three names in a fixed order, so each one must be disabled.
        Assert.Equal({"BtnAdd", "BtnEdit", "BtnDelete"}, {"BtnAdd", "BtnEdit", "BtnDelete"}.Where(Function(n) b.Disabled.Contains(n)))
    End Sub

    <Fact>
    Public Sub DateMemoIsSavedAndShownAgainAndFound()
        b.Open(1)
        b.Click("BtnEdit")
        Assert.Equal("1150305", b.Value("TBacvDateMemo"))
        b.SetValue("TBacvDateMemo", "1150305,1150310")
        b.Click("BtnSplit", 1)
        ' A split posts the page back, and the typed date memo must survive it.
        Assert.Equal("1150305,1150310", b.Value("TBacvDateMemo"))
        b.Click("BtnSave")
        ' The page's date memo form and the stored form differ; both dates go through the save and
        ' come back in the page's form.
        Assert.Equal("2026/03/05,2026/03/10", Db.Lines(1).Rows(0)("acvDateMemo"))
        Assert.Equal("1150305,1150310", b.Value("TBacvDateMemo"))
        b.SetValue("TBFindDate", "2026/03/10")
        b.Click("BtnFind")
        Assert.Contains(">1:2</span>", b.Html)
    End Sub

    <Fact>
    Public Sub RightsAndSettingsOpenAndShowWhatTheySay()
        ' mode=2 opens the department list with both departments, the stored D01 still chosen.
        b.Open(1, "&mode=2")
        b.Click("BtnEdit")
        Assert.Equal({"D01", "D02"}, b.Options(b.Names("DDLBgtDep")(0)))
        Assert.Equal("D01", b.Value("DDLBgtDep"))
        Assert.Contains("1-1 行政管理", b.Value("TBdgPlanName"))

        Db.Execute("UPDATE payVisa SET acvExchNo = 'E1', FK_DetailNo = 7")
        ' level=3 keeps the line amounts locked even in edit and hides the detail-number column.
        b.Open(1, "&level=3")
        b.Click("BtnEdit")
        Assert.Contains(b.Names("TBdlAcvMoney")(0), b.Disabled)
        Assert.DoesNotContain("支付明細編號", b.Html)
        ' level=2 with detailNo=1 unlocks the amounts and shows the line's FK_DetailNo of 7.
        b.Open(1, "&level=2&detailNo=1")
        b.Click("BtnEdit")
        Assert.DoesNotContain(b.Names("TBdlAcvMoney")(0), b.Disabled)
        Assert.Contains("支付明細編號", b.Html)
        Assert.Matches("LBdlPKDetailNo[^>]*>7<", b.Html)
    End Sub

    <Fact>
    Public Sub ThePageHandsTheBrowserItsTwoFunctions()
        b.Open(1)
        Assert.Contains("function GetAutoAdjMoney(", b.Html)
        Assert.Contains("function fnCallPhraseDialog(", b.Html)
        Assert.Contains("onclick=""GetAutoAdjMoney(this,0);""", b.Html)
        Assert.Contains("ondblclick=""fnCallPhraseDialog(this.id);""", b.Html)
        ' Each line's amount box carries the index of its row in MyParentIndex.
        Assert.Matches("TBdlAcvMoney[^>]*MyParentIndex=""0""", b.Html)
    End Sub
End Class
