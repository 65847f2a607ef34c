Imports System.Web.UI.WebControls
Imports DB.BaseSql.DAT

''' <summary>
''' The example container of UCPayVisa. The approval and payment keys and the control's settings
''' come from the query string, for example
''' Default.aspx?year=115&amp;month=3&amp;acmNo=1&amp;acmNo1=0&amp;acmNoPrv=1&amp;payYear=115&amp;payNo=1&amp;dep=D01&amp;word=1
''' and also mode, level, prePay, shouldPay and detailNo (the control's strCtrlModFlag,
''' strCtrlUserLevel, default flags and strShowFundAccDetailNo), autoPrePay and autoShouldPay (the
''' GetAutoPrePayFlag answers).
''' </summary>
Partial Public Class PayVisaExample : Inherits System.Web.UI.Page
    ''' <summary>
    ''' UC1 is declared WithEvents, which is what lets the Handles clauses below attach to its
    ''' SetBtnStatusByVisaMoneyLeft and GetAutoPrePayFlag events.
    ''' </summary>
    Protected WithEvents UC1 As UCPayVisa
    Protected WithEvents BtnAdd, BtnEdit, BtnSave, BtnCancel, BtnDelete, BtnImport, BtnSetMoney, BtnFind As Button
    Protected LBMsg, LBVisaMoney, LBBgtDep, LBFind As Label
    Protected TBImportPayNo, TBSetMoney, TBFindDate As TextBox
    ''' <summary>
    ''' The Set Money and Find clicks only raise these flags. The work itself is done in
    ''' Page_PreRenderComplete, after every postback event of the request has run. The flags are not
    ''' kept in view state, so they last for one request only.
    ''' </summary>
    Dim bolSetMoney, bolFind As Boolean

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' These events are reached through the type name, so they are Shared. Page_Unload detaches
        ' them again so that a finished page stays off the shared invocation list.
        AddHandler UCPayVisa.ConvertDateMemoDateToNum, AddressOf DateMemoDateToNum
        AddHandler UCPayVisa.ConvertDateMemoNumToDate, AddressOf DateMemoNumToDate
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Unload
        RemoveHandler UCPayVisa.ConvertDateMemoDateToNum, AddressOf DateMemoDateToNum
        RemoveHandler UCPayVisa.ConvertDateMemoNumToDate, AddressOf DateMemoNumToDate
    End Sub

    ''' <summary>Runs before the control's Load, as the control asks.</summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim q = Request.QueryString
        ' A missing or non-numeric query value gives Val 0.
        UC1.SetDefYear = Val(q("year"))
        UC1.SetDefMonth = Val(q("month"))
        UC1.SetDefAcmNo = Val(q("acmNo"))
        UC1.SetDefAcmNo1 = Val(q("acmNo1"))
        UC1.SetDefAcmNoPrv = Val(q("acmNoPrv"))
        UC1.SetDefPayYear = Val(q("payYear"))
        UC1.SetDefPayNo = Val(q("payNo"))
        ' Appending "" turns a missing key (Nothing) into "".
        UC1.SetBgtDep = q("dep") & ""
        UC1.intCtrlAcmWordNum = q("word") & ""
        UC1.strCtrlModFlag = q("mode") & ""
        ' The level is set only when given; otherwise the control keeps its own value.
        If q("level") IsNot Nothing Then UC1.strCtrlUserLevel = Val(q("level"))
        UC1.strCtrlDefAcvPrePayFlag = q("prePay") & ""
        UC1.strCtrlDefAcvShouldPayFlag = q("shouldPay") & ""
        UC1.strShowFundAccDetailNo = q("detailNo") & ""
        ' The work status saved in Page_PreRenderComplete is handed back here, before the button
        ' handlers run. On the first request it is "".
        UC1.SetWorkStatus = ViewState("WorkStatus") & ""
    End Sub

    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAdd.Click
        ' The status is set before AddData, and Page_PreRenderComplete later stores it for the
        ' next postback.
        UC1.SetWorkStatus = "add"
        UC1.AddData()
    End Sub

    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnEdit.Click
        UC1.SetWorkStatus = "edit"
        UC1.EditData()
    End Sub

    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSave.Click
        Try
            ' A failing save shows its message in LBMsg instead of ending the request.
            UC1.SaveData()
        Catch ex As Exception
            LBMsg.Text = ex.Message
        End Try
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
        UC1.CancelData()
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnDelete.Click
        UC1.DeleteData()
    End Sub

    ''' <summary>Hands the control the lines of another payment of the same approval.</summary>
    Private Sub BtnImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnImport.Click
        Dim q = Request.QueryString
        ' The query's acmNoPrv goes in as the approval number, and the query's year serves as the
        ' pay year. The -1 values for parAcvNo1 and parInspect and the 0 values mean "any". "1"
        ' orders the lines by approval line. An empty import box gives Val 0, which
        ' GetAllPayVisaDT treats as any payment.
        UC1.DataSource = BasePayDT.GetAllPayVisaDT(Val(q("year")), Val(q("acmNoPrv")), 0, Val(q("acmNo1")), -1, Val(q("year")), Val(TBImportPayNo.Text), 0, 0, 0, 0, 0, 0, Nothing, -1, 0, 0,
                                                   Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1")
    End Sub

    Private Sub BtnSetMoney_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSetMoney.Click
        bolSetMoney = True
    End Sub

    Private Sub BtnFind_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnFind.Click
        bolFind = True
    End Sub

    ''' <summary>Each argument is True when its button is to be off.</summary>
    Private Sub UC1_SetBtnStatusByVisaMoneyLeft(ByVal parAddFlag As Boolean, ByVal parEditFlag As Boolean, ByVal parDelFlag As Boolean) Handles UC1.SetBtnStatusByVisaMoneyLeft
        ' The flags say "off", so each is inverted.
        BtnAdd.Enabled = Not parAddFlag
        BtnEdit.Enabled = Not parEditFlag
        BtnDelete.Enabled = Not parDelFlag
    End Sub

    Private Sub UC1_GetAutoPrePayFlag(ByRef parAcpAutoPrePayFlag As String, ByRef parAcpAutoShouldPayFlag As String) Handles UC1.GetAutoPrePayFlag
        ' The arguments are ByRef and are overwritten only when the key is present, so otherwise
        ' the control's own values stand.
        If Request.QueryString("autoPrePay") IsNot Nothing Then parAcpAutoPrePayFlag = Request.QueryString("autoPrePay")
        If Request.QueryString("autoShouldPay") IsNot Nothing Then parAcpAutoShouldPayFlag = Request.QueryString("autoShouldPay")
    End Sub

    ''' <summary>Stored dates "2026/03/05,2026/03/10" are shown as ROC numbers "1150305,1150310".</summary>
    Private Sub DateMemoDateToNum(ByVal parDateMemo As String)
        Dim aryNum As New List(Of String)
        ' RemoveEmptyEntries skips empty pieces such as those from "a,,b" or a trailing comma.
        ' CDate reads each date in the current culture.
        For Each strDate As String In parDateMemo.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim d As Date = CDate(Trim(strDate))
            ' For 2026/03/05: 2026 - 1911 = 115 and "0305" give "1150305".
            aryNum.Add((d.Year - 1911) & Format(d, "MMdd"))
        Next
        ' The handler returns nothing, so the result goes back through strDateMemoNum.
        UC1.strDateMemoNum = String.Join(",", aryNum)
    End Sub

    ''' <summary>ROC numbers "1150305" are stored as dates "2026/03/05".</summary>
    Private Sub DateMemoNumToDate(ByVal parDateMemo As String)
        Dim aryDate As New List(Of String)
        For Each strNum As String In parDateMemo.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            ' A non-numeric piece gives 0.
            Dim intNum As Integer = Val(strNum)
            ' For 1150305: \ 10000 gives 115, so the year is 2026; \ 100 gives 11503, and Mod 100
            ' gives month 3; Mod 100 on the whole number gives day 5. DateSerial rolls over an
            ' out-of-range month or day.
            aryDate.Add(Format(DateSerial(intNum \ 10000 + 1911, intNum \ 100 Mod 100, intNum Mod 100), "yyyy/MM/dd"))
        Next
        ' The result goes back through strDateMemoTxt.
        UC1.strDateMemoTxt = String.Join(",", aryDate)
    End Sub

    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRenderComplete
        ViewState("WorkStatus") = UC1.SetWorkStatus
        ' Removing the commas lets "1,234.5" become 1234.5. Without that, Val would stop at the
        ' first comma.
        If bolSetMoney Then UC1.SetAcvMoney = Val(Replace(TBSetMoney.Text, ",", ""))
        If bolFind Then
            Dim intAcvNo, intAcvSubNo As Integer
            ' Both numbers come back ByRef.
            UC1.GetPayVisaDataNo(TBFindDate.Text, intAcvNo, intAcvSubNo)
            LBFind.Text = intAcvNo & ":" & intAcvSubNo
        End If
        ' With "#,0.##", 1234.5 shows as "1,234.5" and 0 shows as "0".
        LBVisaMoney.Text = Format(UC1.GetAllVisaMoney, "#,0.##")
        LBBgtDep.Text = UC1.GetBgtDep
    End Sub
End Class
