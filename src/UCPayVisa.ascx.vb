' Splits each request row's remaining amount (VisaMoneyLeft) into payment lines, with optional GBA
' rows under each line, and writes them to the database. Each DataGrid2 item is one request row,
' its DataList1 holds that row's payment lines, and each line's DataList2 holds its GBA rows.
' Three DataTables mirror these levels and are linked by the seven-part key in the LBdgAcvNo
' tooltip and the "payYear:payNo:subNo" key in the LBdlNo tooltip. While strWorkStatus is "add" or
' "edit", Page_Load copies posted control values back into the tables, and PreRender binds grid,
' lines and GBA rows in that order and then raises the button-state event. SaveData validates
' totals and inserts through BasePayMDL, inside the caller's transaction when one is given.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports DB.BaseSql.DAT
Imports DB.BasicData.DAT
Imports DB.Prod.DAT
Imports ToolsFun

Partial Public Class UCPayVisa : Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Department code supplied through SetBgtDep. LoadDDLData passes it to GetUserDepNameDT to
    ''' fill DDLBgtDep and, in mode "2", selects it when no other department code is given.
    ''' </summary>
    Dim strCtrlBgtDepNo As String
    ''' <summary>
    ''' Default year. Besides the visa queries it also serves as the pay year in several places: the
    ''' GetAllPayVisaDT and GetPayVisaGBADT arguments, the filter in CheckAllInputData, and the
    ''' acpPayYear that SaveList2Data and AddList2Row stamp on GBA rows.
    ''' </summary>
    Public intCtrlDefYear As Integer
    ''' <summary>
    ''' Default month. Only BindList1Data reads it, passing it with intCtrlDefYear to
    ''' GetBasicDataStopDate for the date used in the plan and outlay lookups.
    ''' </summary>
    Public intCtrlDefMonth As Integer
    ''' <summary>
    ''' Request number used only by UpdateDeleteData to delete this payment's rows. The lookup
    ''' queries take intCtrlAcmNoPrv in that position instead.
    ''' </summary>
    Dim intCtrlAcmNo As Integer
    Dim intCtrlAcmNo1 As Integer
    ''' <summary>
    ''' Request number passed as the second argument to every visa, pay-visa and GBA query, and
    ''' stamped as acmNoPrv on rows built by SaveList1Data, SaveList2Data and AddList2Row.
    ''' UpdateAddData falls back to acmNo when the stored value is 0 or blank.
    ''' </summary>
    Dim intCtrlAcmNoPrv As Integer
    ''' <summary>
    ''' Declared as a String despite its prefix. It is passed unchanged as a filter argument to
    ''' GetAllActVisaDT.
    ''' </summary>
    Public intCtrlAcmWordNum As String
    ''' <summary>
    ''' Payment year. It is stamped as acpPayYear on lines made by DataSource and AddListRow, passed
    ''' to GetAllActVisaDT, and used by UpdateDeleteData for the line delete.
    ''' </summary>
    Dim intCtrlPayYear As Integer
    ''' <summary>
    ''' Payment number of the record on screen. Every line and GBA row gets it as acpPayNo.
    ''' BindList1Data treats a value above zero as an existing payment when a grid row has no lines.
    ''' </summary>
    Dim intCtrlPayNo As Integer
    ''' <summary>
    ''' Working tables for the three nesting levels: objGrid2DT has one row per DataGrid2 item,
    ''' objList1DT has the payment lines shown in each item's DataList1, and objList2DT has the GBA
    ''' rows shown in each line's DataList2. Child rows are matched to their parent by the acmYear
    ''' to acvNo2 key, and GBA rows also by pay number and acvSubNo.
    ''' </summary>
    Dim objGrid2DT, objList1DT, objList2DT As DataTable
    ''' <summary>
    ''' Editing state, set by the host or by SaveData, DeleteData and CancelData. Only "add" and
    ''' "edit" make the line controls editable and make Page_Load read posted values back into the
    ''' tables. Any other value makes PreRender reload from the database.
    ''' </summary>
    Dim strWorkStatus As String
    Dim strCtrlAcpMemo As String
    ''' <summary>
    ''' With the value "2", DDLBgtDep is filled as a selectable list. Together with a user level of
    ''' 2 or less, it also turns on the privileged paths in CheckBtnFun and BindList1Data.
    ''' </summary>
    Public strCtrlModFlag As String
    Public strCtrlAcmKidNum As String
    ''' <summary>
    ''' Declared as an Integer despite its prefix. Levels 2 and below count as privileged: they keep
    ''' lines that carry exchange or transfer numbers editable and, with strCtrlModFlag "2", change
    ''' the button handling. The default of 9 is unprivileged.
    ''' </summary>
    Public strCtrlUserLevel As Integer = 9
    ''' <summary>
    ''' Set while BindList1Data walks the lines, and read by CheckBtnFun. 0 means no line was
    ''' examined. 1 means some line has neither acvExchNo nor acvTranBNo, or an existing payment has
    ''' a grid row with no lines. 2 means every examined line carries one of those numbers.
    ''' </summary>
    Dim intBtnFlag As Integer = 0

    ''' <summary>
    ''' Hand-off fields for the shared date-memo events. The code raises ConvertDateMemoDateToNum
    ''' and then reads strDateMemoNum, or raises ConvertDateMemoNumToDate and then reads
    ''' strDateMemoTxt, so a handler must write the matching field during the raise. Each field is
    ''' cleared right after it is read, so one row's value cannot carry into the next.
    ''' </summary>
    Public strDateMemoNum As String
    Public strDateMemoTxt As String
    ''' <summary>
    ''' Empty means no override. A non-empty value replaces the checkbox choice in AddListRow and
    ''' SaveList1Data, and makes BindList1Data disable CBdlPrePayFlag.
    ''' </summary>
    Public strCtrlDefAcvPrePayFlag As String = "" '自動設定“訂金”選項
    ''' <summary>
    ''' A non-empty value overrides acvShouldPayFlag and, in AddListRow, also acvPrePayFlag. A value
    ''' of "1" also forces acvPrePayFlag to "1" when UpdateAddData inserts.
    ''' </summary>
    Public strCtrlDefAcvShouldPayFlag As String = "" '自動設定“應付帳戶記錄”選項
    ''' <summary>
    ''' Only the value "1" makes the grid's detail-number title label and the per-line
    ''' LBdlPKDetailNo labels visible.
    ''' </summary>
    Public strShowFundAccDetailNo As String = "" '支付明細編號

    ''' <summary>
    ''' Writes the amount only into the first payment line of the first grid row. Nothing happens
    ''' when either list is empty or the box is missing. VB converts the Double to text implicitly,
    ''' so the "#,0.##" formatting the binders use is not applied.
    ''' </summary>
    Public WriteOnly Property SetAcvMoney() As Double
        Set(ByVal value As Double)
            If DataGrid2.Items.Count > 0 Then   ' 判斷若dataGrid下無item則不執行任何動作，否則Items[0]會記錄錯誤
                Dim dl1 As DataList
                dl1 = CType(DataGrid2.Items(0).FindControl("DataList1"), DataList) '取得第二層datalist
                If dl1 IsNot Nothing Then
                    If dl1.Items.Count > 0 Then
                        Dim tb As TextBox
                        tb = CType(dl1.Items(0).FindControl("TBdlAcvMoney"), TextBox)
                        If tb IsNot Nothing Then
                            tb.Text = value
                        End If
                    End If

                End If
            End If
        End Set
    End Property

#Region "Property"
    Public Property SetWorkStatus() As String
        Get
            Return strWorkStatus
        End Get
        Set(ByVal Value As String)
            strWorkStatus = Value
        End Set
    End Property

    Public WriteOnly Property SetDefYear() As Integer
        Set(ByVal Value As Integer)
            intCtrlDefYear = Value
        End Set
    End Property

    Public WriteOnly Property SetDefMonth() As Integer
        Set(ByVal Value As Integer)
            intCtrlDefMonth = Value
        End Set
    End Property

    Public WriteOnly Property SetDefAcmNo() As Integer
        Set(ByVal Value As Integer)
            intCtrlAcmNo = Value
        End Set
    End Property
    Public WriteOnly Property SetDefAcmNo1() As Integer
        Set(ByVal Value As Integer)
            intCtrlAcmNo1 = Value
        End Set
    End Property

    Public WriteOnly Property SetDefAcmNoPrv() As Integer
        Set(ByVal Value As Integer)
            intCtrlAcmNoPrv = Value
        End Set
    End Property

    Public WriteOnly Property SetDefPayNo() As Integer
        Set(ByVal Value As Integer)
            intCtrlPayNo = Value
        End Set
    End Property

    Public WriteOnly Property SetDefPayYear() As Integer
        Set(ByVal Value As Integer)
            intCtrlPayYear = Value
        End Set
    End Property

    Public WriteOnly Property SetBgtDep() As String
        Set(ByVal Value As String)
            strCtrlBgtDepNo = Value
        End Set
    End Property
    ''' <summary>
    ''' Declared without a type, so it returns Object. The value is the TBdgBgtDepName tooltip of
    ''' the first grid row, which BindGrid2Data fills with acvBgtDepCode. With no grid rows it
    ''' returns an empty string.
    ''' </summary>
    Public ReadOnly Property GetBgtDep()
        Get
            Dim strBgtDepNo As String = ""
            If DataGrid2.Items.Count > 0 Then
                Dim dg2tb1 As TextBox
                dg2tb1 = CType(DataGrid2.Items(0).FindControl("TBdgBgtDepName"), TextBox)
                If dg2tb1 IsNot Nothing Then
                    strBgtDepNo = dg2tb1.ToolTip
                End If
            End If
            Return strBgtDepNo
        End Get
    End Property
    ''' <summary>
    ''' Sums the amounts now typed into the line boxes through GetSumVisaMoney, not the values held
    ''' in objList1DT.
    ''' </summary>
    Public ReadOnly Property GetAllVisaMoney() As Double
        Get
            Return GetSumVisaMoney()

        End Get
    End Property


    ''' <summary>
    ''' The getter returns the live objList1DT. The setter replaces the lines with rows from an
    ''' outside table: each objGrid2DT row takes the incoming rows whose plan and outlay codes match
    ''' it. The incoming table is changed in place: the matched rows are stamped with keys and
    ''' deleted, and its RowFilter is left set.
    ''' </summary>
    Public Property DataSource() As DataTable
        Get
            Return objList1DT
        End Get
        Set(ByVal value As DataTable)
            ' Clearing first makes the imported rows fully replace any lines already held.
            ' objGrid2DT must already be filled, because it drives the matching.
            objList1DT.Clear()
            Dim dt As DataTable = value '請示單資料來源
            ' j keeps counting across all grid rows, so acvSubNo is unique for the whole import.
            ' Example: two rows match the first grid row and one matches the second. The first two
            ' get 1 and 2, in reverse view order, and the third gets 3.
            Dim j As Integer = 0 '序號Index
            Dim sum As Double = 0
            Dim str As String = ""
            For Each dr As DataRow In objGrid2DT.Rows
                dt.DefaultView.RowFilter = " acvPlanCode = '" & dr.Item("acvPlanCode") & "' And acvOutlayCode='" & dr.Item("acvOutlayCode") & "'"
                sum = 0
                If dt.DefaultView.Count > 0 Then
                    ' Walks the view backwards because the Delete below takes the row out of the
                    ' filtered view, and a forward walk would skip rows as indexes shift. Deleting
                    ' also stops a row from being claimed again by a later grid row with the same
                    ' plan and outlay codes.
                    For i As Integer = dt.DefaultView.Count - 1 To 0 Step -1
                        j += 1
                        ' Every imported row gets the key of the grid row it matched.
                        dt.DefaultView(i)("acmYear") = dr("acmYear")
                        dt.DefaultView(i)("acmNo") = dr("acmNo")
                        dt.DefaultView(i)("acvNo") = dr("acvNo")
                        dt.DefaultView(i)("acmNo1") = dr("acmNo1")
                        dt.DefaultView(i)("acvNo1") = dr("acvNo1")
                        dt.DefaultView(i)("acmNo2") = dr("acmNo2")
                        dt.DefaultView(i)("acvNo2") = dr("acvNo2")
                        dt.DefaultView(i)("acpPayYear") = intCtrlPayYear
                        dt.DefaultView(i)("acpPayNo") = intCtrlPayNo
                        dt.DefaultView(i)("acvSubNo") = j
                        ' Val turns a blank or non-numeric amount into 0, so such a row adds
                        ' nothing to the total.
                        sum += Val(dt.DefaultView(i)("acvMoney") & "")
                        ' ImportRow copies the row into objList1DT with the key values just
                        ' stamped on it. The copy stays, even though the source row is deleted
                        ' next.
                        objList1DT.ImportRow(dt.DefaultView(i).Row)
                        dt.DefaultView(i).Delete()
                    Next
                End If
                ' The check is done per grid row, comparing the sum of imported amounts with that
                ' row's VisaMoneyLeft. Example: 600 and 500 imported against 1,000 left gives
                ' 1,100 and adds a message. The rows are imported anyway, and all messages are
                ' shown together after the loop.
                If sum > dr.Item("VisaMoneyLeft") Then
                    str &= "計畫代碼：" & dr.Item("acvPlanCode") & " 超出請示金額。" & vbCrLf
                End If
            Next
            If str <> "" Then WebMsgFun.Show(str)
        End Set
    End Property

#End Region

#Region "WebForm Method"


    ''' <summary>
    ''' Fields are not kept across requests, so on each new instance the three tables start as
    ''' Nothing and are filled by queries with fixed arguments. In add and edit, the Save calls
    ''' below clear their rows at once and refill them from the posted controls, so event handlers
    ''' see the user's edits. In other states PreRender replaces them from the database.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' 若為第一次執行程式，要產生objGrid2DT objList1DT objList2DT
        If objGrid2DT Is Nothing Then objGrid2DT = ProdDT.GetAllActVisaDT(1, 1, 0, 1, -1, 0, 0, 0, 1, 1, 0, 0, "1", -1, 0, 0,
                                                                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "3", Nothing, Nothing)
        If objList1DT Is Nothing Then objList1DT = BasePayDT.GetAllPayVisaDT(1, 1, 0, 1, -1, 1, 1, 0, 0, 0, 0, 0, 0, Nothing, -1, 0, 0,
                                                                             Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1")
        If objList2DT Is Nothing Then objList2DT = BasePayDT.GetPayVisaGBADT(Nothing, 1, 1, 0, 1, -1, -1, -1, 1, 1)

        ' strWorkStatus must already be set through SetWorkStatus before Load, because the field
        ' starts empty on each request.
        If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
            SaveGrid2Data()
            SaveList1Data()
            SaveList2Data()
        End If

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        ' Outside add and edit, the tables are reloaded from the database with the control's key
        ' fields, which drops anything built during the request. In add and edit, the tables built
        ' from posted values are rendered as they are.
        If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
            objGrid2DT = ProdDT.GetAllActVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, 0, intCtrlAcmNo1, -1, 0, 0, 0, intCtrlPayYear, intCtrlPayNo, 0, 0, intCtrlAcmWordNum, -1, 0, 0,
                                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "3", Nothing, Nothing)
            objList1DT = BasePayDT.GetAllPayVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, 0, intCtrlAcmNo1, -1, intCtrlDefYear, intCtrlPayNo, 0, 0, 0, 0, 0, 0, Nothing, -1, 0, 0,
                                                   Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1")
            objList2DT = BasePayDT.GetPayVisaGBADT(Nothing, intCtrlDefYear, intCtrlAcmNoPrv, 0, intCtrlAcmNo1, -1, -1, -1, intCtrlDefYear, intCtrlPayNo)

        End If

        ' The order matters. The grid is bound first because LoadList1Data finds each item's
        ' DataList1 and reads the LBdgAcvNo key that BindGrid2Data writes. The GBA lists sit
        ' inside DataList1 items and read the LBdlNo key that BindList1Data writes.
        LoadGrid2Data()
        BindGrid2Data()

        LoadList1Data()
        BindList1Data()

        LoadList2Data()
        BindList2Data()

        ' Runs last because it reads the formatted TBdgAcvMoney texts and the intBtnFlag value
        ' that BindList1Data leaves.
        CheckBtnFun()
    End Sub

    ''' <summary>
    ''' The host receives the negation of the three flags CheckBtnFun works out, in the order add,
    ''' edit, delete.
    ''' </summary>
    Event SetBtnStatusByVisaMoneyLeft(ByVal parAddFlag As Boolean, ByVal parEditFlag As Boolean, ByVal parDelFlag As Boolean)

    ''' <summary>
    ''' The first flag is set as soon as any grid row shows a payment amount other than "0" or
    ''' blank. So the add argument is True only when every row reads "0" or blank, or there are no
    ''' rows. Example: rows showing "0" and "1,200" make parAddFlag False.
    ''' </summary>
    Private Sub CheckBtnFun()

        Dim dg2tb4 As TextBox
        Dim i As Integer
        Dim bolTmp1, bolTmp2, bolTmp3 As Boolean
        bolTmp1 = False
        bolTmp2 = False
        bolTmp3 = False

        ' Privileged users in mode "2" get all three flags set, so all three arguments are False
        ' whatever the amounts or intBtnFlag.
        If strCtrlModFlag = "2" AndAlso strCtrlUserLevel <= 2 Then
            bolTmp1 = True
            bolTmp2 = True
            bolTmp3 = True
        Else
            For i = 0 To DataGrid2.Items.Count - 1
                dg2tb4 = CType(DataGrid2.Items(i).FindControl("TBdgAcvMoney"), TextBox)

                If dg2tb4.Text = "0" Or dg2tb4.Text = "" Then
                    bolTmp1 = False
                Else
                    bolTmp1 = True
                    Exit For
                End If

            Next

            ' With intBtnFlag 0 or 2 (no lines, or every line numbered), the edit flag is set only
            ' in mode "2" and the delete flag never is: parDelFlag is True, and parEditFlag is
            ' True outside mode "2". With intBtnFlag 1, both are set, so edit and delete receive
            ' False.
            If intBtnFlag = 2 OrElse intBtnFlag = 0 Then
                If strCtrlModFlag = "2" Then
                    bolTmp2 = True
                Else
                    bolTmp2 = False
                End If
                bolTmp3 = False
            Else
                bolTmp2 = True
                bolTmp3 = True
            End If

        End If
        RaiseEvent SetBtnStatusByVisaMoneyLeft(IIf(bolTmp1, False, True), IIf(bolTmp2, False, True), IIf(bolTmp3, False, True))
    End Sub
    ''' <summary>
    ''' PageLoad, ClickDate時, 載入第二層主檔選單內容
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDDLData(Optional ByVal parDepCode As String = Nothing)

        ' A local that shadows the objList1DT field, so filling the department list leaves the
        ' payment lines untouched.
        Dim objList1DT As DataTable
        Dim ddl1 As DropDownList

        '載入第一層: 部門
        If strCtrlModFlag = "2" Then
            '第一層可下拉式選單
            ddl1 = CType(Me.FindControl("DDLBgtDep"), DropDownList)
            If ddl1 IsNot Nothing Then
                objList1DT = DB.BasicData.DAT.codDepartName.GetUserDepNameDT(strCtrlBgtDepNo)
                ToolsFun.WebDDListFun.SetItems(ddl1, objList1DT)
                ' With no department code given, the control's own department is used.
                ' ToolsFun.WebDDListFun.FindIdx supplies the index selected for it.
                If (parDepCode & "") = "" Then
                    parDepCode = strCtrlBgtDepNo
                End If
                ddl1.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(ddl1.Items, parDepCode)
            End If
        Else
            '第一層不可選單
            ddl1 = CType(Me.FindControl("DDLBgtDep"), DropDownList)
            ' Outside mode "2" the list is filled but nothing is selected here. BindGrid2Data
            ' calls this only in add and edit; otherwise it puts a single fixed item into
            ' DDLBgtDep instead.
            If ddl1 IsNot Nothing Then
                objList1DT = DB.BasicData.DAT.codDepartName.GetUserDepNameDT(strCtrlBgtDepNo)
                ToolsFun.WebDDListFun.SetItems(ddl1, objList1DT)
            End If
        End If

    End Sub


#End Region

#Region "Grid2 Function"
    ''' <summary>
    ''' 新增時拆分請示單主檔欄模組
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddData()
        TxtClear()
        BtnAddStatus()

        ' Reloads the grid and line tables from the database for the current keys. objList2DT is
        ' not reloaded here.
        objGrid2DT = ProdDT.GetAllActVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, 0, intCtrlAcmNo1, -1, 0, 0, 0, intCtrlPayYear, intCtrlPayNo, 0, 0, intCtrlAcmWordNum, -1, 0, 0,
                                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "3", Nothing, Nothing)
        objList1DT = BasePayDT.GetAllPayVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, 0, intCtrlAcmNo1, -1, intCtrlDefYear, intCtrlPayNo, 0, 0, 0, 0, 0, 0, Nothing, -1, 0, 0,
                                               Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1")

        ' AddListRow reads DataGrid2 as last rendered, not the freshly queried objGrid2DT. It adds
        ' one line, with the memo copied, to every grid row whose shown amount is positive. Only
        ' the first such row's line is prefilled with the uncovered amount, because the prefill
        ' flag is not reset between rows.
        AddListRow(1, -1, True)
    End Sub
    ''' <summary>
    ''' 修改時拆分請示單主檔欄模組
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EditData()

        ' EditData does not change strWorkStatus. The reloaded lines become editable at PreRender
        ' only when the host has set the status to "edit".
        BtnAddStatus()
        objGrid2DT = ProdDT.GetAllActVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, 0, intCtrlAcmNo1, -1, 0, 0, 0, intCtrlPayYear, intCtrlPayNo, 0, 0, intCtrlAcmWordNum, -1, 0, 0,
                                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "3", Nothing, Nothing)
        objList1DT = BasePayDT.GetAllPayVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, 0, intCtrlAcmNo1, -1, intCtrlDefYear, intCtrlPayNo, 0, 0, 0, 0, 0, 0, Nothing, -1, 0, 0,
                                               Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "1")
        objList2DT = BasePayDT.GetPayVisaGBADT(Nothing, intCtrlDefYear, intCtrlAcmNoPrv, 0, intCtrlAcmNo1, -1, -1, -1, intCtrlDefYear, intCtrlPayNo)

    End Sub

    ''' <summary>
    ''' 刪除時拆分請示單主檔欄模組
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing,
                           Optional ByVal parTrans As SqlTransaction = Nothing)

        ' Only parTrans is passed on; parSqlCm is not used, and the "Y" or "N" result is dropped.
        ' Without a transaction, a failure is shown as a message and the status is still cleared.
        UpdateDeleteData(, parTrans)
        strWorkStatus = ""
    End Sub
    ''' <summary>
    ''' get Prepay/shouldpay Flag 
    ''' </summary>
    ''' <param name="parAcpAutoPrePayFlag">自動設定“訂金”選項</param>
    ''' <param name="parAcpAutoShouldPayFlag">自動設定“應付帳戶記錄”選項</param>
    ''' <remarks></remarks>
    Event GetAutoPrePayFlag(ByRef parAcpAutoPrePayFlag As String, ByRef parAcpAutoShouldPayFlag As String)

    ''' <summary>
    ''' 儲存時Grid2的處理流程
    ''' </summary>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <remarks></remarks>
    Public Sub SaveData(Optional ByVal parSqlCm As SqlCommand = Nothing,
                        Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim strChk As String
        Dim strAcpAutoPrePayFlag As String = Nothing
        Dim strAcpAutoShouldPayFlag As String = Nothing
        ' The host's handler may fill both ByRef flags. When it leaves them Nothing, SaveList1Data
        ' falls back to the control's default flags and then to the checkboxes.
        RaiseEvent GetAutoPrePayFlag(strAcpAutoPrePayFlag, strAcpAutoShouldPayFlag)
        ' Posted values are copied into the tables before validation, so CheckAllInputData and the
        ' inserts work on what the user sees.
        SaveGrid2Data()
        SaveList1Data(strAcpAutoPrePayFlag, strAcpAutoShouldPayFlag)
        SaveList2Data()

        ' The result is "OK" or newline-joined messages. On failure an exception is thrown before
        ' anything is written, and strWorkStatus stays as it was.
        strChk = CheckAllInputData(parTrans)
        If strChk = "OK" Then
            If strWorkStatus = "add" Then
                ' UpdateAddData returns "N" only when it owned its transaction and rolled back;
                ' with parTrans, any failure arrives as an exception. Only on "Y" does the status
                ' become "save", which makes the next PreRender reload from the database.
                If UpdateAddData(parTrans) = "Y" Then
                    BtnSaveStatus()
                    strWorkStatus = "save"
                End If
            ElseIf strWorkStatus = "edit" Then
                If UpdateEditData(parTrans) = "Y" Then
                    BtnSaveStatus()
                    strWorkStatus = "save"
                End If
            End If
        Else
            Throw New Exception(strChk)
        End If
    End Sub

    ''' <summary>
    ''' 取消時Grid2的處理流程
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CancelData()
        ' The effect comes from the "cancel" status: the next PreRender reloads all three tables
        ' from the database, which drops unsaved edits.
        BtnSaveStatus()
        strWorkStatus = "cancel"
    End Sub

    ''' <summary>
    ''' 新增時，第二層與第三層欄位的處理流程
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BtnAddStatus()

    End Sub

    ''' <summary>
    ''' 儲存時，第二層與第三層欄位的處理流程
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BtnSaveStatus()

    End Sub

    ''' <summary>
    ''' 刪除時，第二層與第三層欄位的處理流程
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TxtClear()

    End Sub

    ''' <summary>
    ''' 載入拆分Gird 1與Gird 2資料
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadGrid2Data()

        ' Binding recreates the grid items and their nested lists. BindGrid2Data must run
        ' afterwards to fill their controls.
        DataGrid2.DataSource = objGrid2DT
        DataGrid2.DataBind()

    End Sub

    ''' <summary>
    ''' Grid 2資料繫結程式模組
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BindGrid2Data()
        Dim i As Integer

        ' Inspector codes and names, used to show each grid row's inspector name from the code
        ' stored on the row.
        Dim tmpInspectDT As DataTable = DB.BasicData.DAT.DAL.CodLocalAuditName.GetSelectDTForDDL()

        With DataGrid2

            ' Rows are matched to grid items by index. This holds because the grid has just been
            ' bound from objGrid2DT.
            If .Items.Count > 0 AndAlso objGrid2DT.Rows.Count > 0 Then
                For i = 0 To .Items.Count - 1
                    '建立黃色底線說明
                    Dim dg2lb1 As Label
                    dg2lb1 = CType(.Items(i).FindControl("LBdgAcvNo"), Label)
                    If dg2lb1 IsNot Nothing Then
                        ' Builds the seven-part key that every other method splits on ":" to find
                        ' this row's lines and GBA rows. The last four parts go through Val, so
                        ' blanks become 0. Example: acmYear 100, acmNo 5, acvNo 2 and empty
                        ' sub-numbers give "100:5:2:0:0:0:0".
                        Dim strToolTip As String =
       objGrid2DT.Rows(i).Item("acmYear") & ":" & objGrid2DT.Rows(i).Item("acmNo") & ":" &
       objGrid2DT.Rows(i).Item("acvNo") & ":" & Val(objGrid2DT.Rows(i).Item("acmNo1") & "") & ":" &
       Val(objGrid2DT.Rows(i).Item("acvNo1") & "") & ":" & Val(objGrid2DT.Rows(i).Item("acmNo2") & "") & ":" &
       Val(objGrid2DT.Rows(i).Item("acvNo2") & "")
                        CType(.Items(i).FindControl("LBdgAcvNo"), Label).ToolTip = strToolTip
                    End If

                    Dim dg2tb1 As TextBox

                    '預算年度
                    dg2tb1 = CType(.Items(i).FindControl("TBdgBgtYear"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        dg2tb1.Text = Val(objGrid2DT.Rows(i).Item("acvBgtYear") & "")
                        dg2tb1.Enabled = False
                    End If


                    '預算月份
                    dg2tb1 = CType(.Items(i).FindControl("TBdgBgtMonth"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        dg2tb1.Text = Val(objGrid2DT.Rows(i).Item("acvBgtMonth") & "")
                        dg2tb1.Enabled = False
                    End If

                    '收支科目
                    dg2tb1 = CType(.Items(i).FindControl("TBdgAccKindName"), TextBox)
                    ' The text holds the name and the ToolTip holds the code. SaveGrid2Data and
                    ' BindList1Data read both back, so every grid box must keep this pairing.
                    If dg2tb1 IsNot Nothing Then
                        dg2tb1.Text = objGrid2DT.Rows(i).Item("AccKindName") & ""
                        dg2tb1.ToolTip = objGrid2DT.Rows(i).Item("acvAccKind") & ""
                        dg2tb1.Enabled = False
                    End If

                    '預算來源
                    dg2tb1 = CType(.Items(i).FindControl("TBdgBgtSourName"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        dg2tb1.Text = objGrid2DT.Rows(i).Item("orgName") & ""
                        dg2tb1.ToolTip = objGrid2DT.Rows(i).Item("acvBgtSourceCode") & ""
                        dg2tb1.Enabled = False
                    End If


                    '業務單位別
                    dg2tb1 = CType(.Items(i).FindControl("TBdgBgtDepName"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        If (objGrid2DT.Rows(i).Item("acvBgtDepCode") & "") = "" Then
                            dg2tb1.Text = ""
                            dg2tb1.ToolTip = ""
                            dg2tb1.Enabled = False
                        Else
                            dg2tb1.Text = objGrid2DT.Rows(i).Item("acvBgtDepName") & ""
                            dg2tb1.ToolTip = objGrid2DT.Rows(i).Item("acvBgtDepCode")
                            dg2tb1.Enabled = False
                        End If

                    End If

                    '用途別母代碼
                    dg2tb1 = CType(.Items(i).FindControl("TBdgBizName"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        If (objGrid2DT.Rows(i).Item("BizName") & "") = "" Then
                            dg2tb1.Text = ""
                            dg2tb1.ToolTip = ""
                            dg2tb1.Enabled = False
                        Else
                            dg2tb1.Text = objGrid2DT.Rows(i).Item("BizName") & ""
                            ' The tooltip format is "outlayYear:code", which SaveGrid2Data splits
                            ' on ":". A row without a business name gets an empty tooltip.
                            dg2tb1.ToolTip = objGrid2DT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(i).Item("acvBizCode") & ""
                            dg2tb1.Enabled = False
                        End If
                    End If

                    '報支計畫代碼
                    dg2tb1 = CType(.Items(i).FindControl("TBdgPlanName"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        ' The display style is read from the ShowCodeStyle app setting and cached
                        ' in session on first use. "1" shows plnAliasNo before the name; any other
                        ' value shows the plan code. SaveGrid2Data drops the first word of this
                        ' text to recover PlanName, so either style gives the name.
                        If HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then HttpContext.Current.Session("_ShowCodeStyle") = If(ConfigurationSettings.AppSettings("ShowCodeStyle"), "")
                        If HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                            dg2tb1.Text = (objGrid2DT.Rows(i).Item("plnAliasNo") & " ") & (objGrid2DT.Rows(i).Item("PlanName") & "")
                        Else
                            dg2tb1.Text = objGrid2DT.Rows(i).Item("acvPlanCode") & " " & objGrid2DT.Rows(i).Item("PlanName") & ""
                        End If
                        dg2tb1.ToolTip = objGrid2DT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(i).Item("acvPlanCode") & ""

                        dg2tb1.Enabled = False
                    End If


                    dg2tb1 = CType(.Items(i).FindControl("TBdgOulName"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        ' An empty outlay code leaves text and tooltip blank. BindList1Data reads
                        ' that as no outlay and empties the line's outlay list.
                        If (objGrid2DT.Rows(i).Item("acvOutlayCode") & "") <> "" Then
                            dg2tb1.Text = (objGrid2DT.Rows(i).Item("acvOutlayCode") & " ") & objGrid2DT.Rows(i).Item("OulName") & ""
                            dg2tb1.ToolTip = objGrid2DT.Rows(i).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(i).Item("acvOutlayCode") & ""

                        Else
                            dg2tb1.Text = ""
                            dg2tb1.ToolTip = ""
                        End If
                        dg2tb1.Enabled = False

                    End If

                    '本次付款金額
                    dg2tb1 = CType(.Items(i).FindControl("TBdgAcvMoney"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        ' In edit, the amount this payment already holds is added back, because
                        ' UpdateEditData replaces those lines. Example: VisaMoneyLeft 300 and
                        ' TotalPayThisTime 700 show "1,000". After a postback, objGrid2DT comes
                        ' from SaveGrid2Data, whose rows carry the shown total in VisaMoneyLeft
                        ' and no TotalPayThisTime, so the amount is not added twice.
                        If strWorkStatus = "edit" Then
                            dg2tb1.Text = Format((Val(objGrid2DT.Rows(i).Item("VisaMoneyLeft") & "") _
                                              + Val(objGrid2DT.Rows(i).Item("TotalPayThisTime") & "")), "#,0.##")
                        Else
                            ' "#,0.##" gives thousands separators and up to two decimals, for
                            ' example 1234.5 shows as "1,234.5". Readers strip the commas before
                            ' Val, because Val stops at the first comma.
                            dg2tb1.Text = Format(Val(objGrid2DT.Rows(i).Item("VisaMoneyLeft") & ""), "#,0.##")    '剩餘拆分金額

                        End If

                        dg2tb1.Enabled = False
                    End If

                    ' The converted memo arrives in strDateMemoNum during the raise. The memo box
                    ' is the one grid field left editable in add and edit.
                    RaiseEvent ConvertDateMemoDateToNum(objGrid2DT.Rows(i).Item("acvDateMemo") & "")
                    dg2tb1 = CType(.Items(i).FindControl("TBacvDateMemo"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        dg2tb1.Text = strDateMemoNum
                        strDateMemoNum = ""
                        If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
                            dg2tb1.Enabled = True
                        Else
                            dg2tb1.Enabled = False
                        End If
                    End If


                    '備註
                    dg2tb1 = CType(.Items(i).FindControl("TBdgAcvMemo"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        dg2tb1.Text = objGrid2DT.Rows(i).Item("acvMemo") & ""
                        dg2tb1.Enabled = False
                        dg2tb1.ToolTip = objGrid2DT.Rows(i).Item("acvMemo") & ""
                    End If

                    '預算科目(Cost)
                    dg2tb1 = CType(.Items(i).FindControl("TBdgAcvCostKind"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        dg2tb1.Text = objGrid2DT.Rows(i).Item("CostKindName") & ""
                        dg2tb1.Enabled = False
                        dg2tb1.ToolTip = objGrid2DT.Rows(i).Item("acvCostKind") & ""
                    End If

                    '是否為訂金
                    Dim dg2cb1 As CheckBox
                    dg2cb1 = CType(.Items(i).FindControl("CBdgPrePayFlag"), CheckBox)
                    If dg2cb1 IsNot Nothing Then
                        dg2cb1.Checked = IIf((objGrid2DT.Rows(i).Item("acvPrePayFlag") & "") = "1", True, False)
                        dg2cb1.Enabled = False
                    End If

                    '驗收人員
                    dg2tb1 = CType(.Items(i).FindControl("TBdgInspectName"), TextBox)
                    If dg2tb1 IsNot Nothing Then
                        Dim inspect = objGrid2DT.Rows(i).Item("inspect")
                        Dim dg2tb2 As HiddenField = CType(.Items(i).FindControl("TBdgInspect"), HiddenField)
                        ' A null inspector is shown as code "0". The hidden field carries the code
                        ' to SaveGrid2Data, and the name is looked up by that code.
                        dg2tb2.Value = IIf(IsDBNull(inspect) OrElse inspect Is Nothing, "0", inspect.ToString)
                        dg2tb1.Text = (From dr As DataRow In tmpInspectDT Where dr("laCode").ToString.Equals(dg2tb2.Value)).First()("laName").ToString()
                        dg2tb1.Enabled = False
                    End If

                    ' The department list is shared by the whole control, so it is set once, from
                    ' the last grid row. When viewing, it gets a single fixed item; when editing,
                    ' it gets the full list selected on that row's acmBgtUnitNo.
                    If i = .Items.Count - 1 Then
                        If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
                            Dim dg2ddl1 As DropDownList
                            dg2ddl1 = CType(Me.FindControl("DDLBgtDep"), DropDownList)  '業務科室
                            If dg2ddl1 IsNot Nothing Then
                                dg2ddl1.Items.Clear()
                                Dim objListItem1 As New ListItem

                                objListItem1.Text = objGrid2DT.Rows(i).Item("BgtDepName") & ""
                                objListItem1.Value = objGrid2DT.Rows(i).Item("acmBgtUnitNo") & ""
                                dg2ddl1.Items.Add(objListItem1)

                            End If

                        Else
                            LoadDDLData(objGrid2DT.Rows(i).Item("acmBgtUnitNo") & "")
                        End If

                    End If

                Next
                ' The first row of the grid's child table is where the detail-number column title
                ' is looked up. Only strShowFundAccDetailNo "1" shows it; the per-line labels are
                ' handled in BindList1Data.
                Dim lbl As Label = CType(.Controls(0).Controls(0).FindControl("LBPKDetailNoTitle"), Label)
                If lbl IsNot Nothing Then
                    If strShowFundAccDetailNo = "1" Then
                        lbl.Visible = True
                    Else
                        lbl.Visible = False
                    End If

                End If
            End If

        End With
    End Sub

    ''' <summary>
    ''' Grid 2資料存檔程式模組
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveGrid2Data()

        Dim objDR As DataRow

        Dim strToolTip() As String
        Dim strCtrlName() As String

        ' Rebuilds objGrid2DT wholly from the rendered grid. Columns not carried in any control,
        ' such as TotalPayThisTime, are left empty on the new rows.
        objGrid2DT.Clear()

        With DataGrid2
            For i As Integer = 0 To .Items.Count - 1
                objDR = objGrid2DT.NewRow

                '代入請示號
                Dim dg2lb1 As Label
                dg2lb1 = CType(.Items(i).FindControl("LBdgAcvNo"), Label)
                If dg2lb1 IsNot Nothing Then
                    ' Splits the key written by BindGrid2Data. All seven parts must be present,
                    ' because each is indexed directly.
                    strToolTip = dg2lb1.ToolTip.Split(":")

                    objDR.Item("acmYear") = strToolTip(0)
                    objDR.Item("acmNo") = strToolTip(1)
                    objDR.Item("acvNo") = strToolTip(2)
                    objDR.Item("acmNo1") = strToolTip(3)
                    objDR.Item("acvNo1") = strToolTip(4)
                    objDR.Item("acmNo2") = strToolTip(5)
                    objDR.Item("acvNo2") = strToolTip(6)
                End If

                Dim cCtrl As TextBox

                '預算年度
                cCtrl = CType(.Items(i).FindControl("TBdgBgtYear"), TextBox)
                If cCtrl IsNot Nothing Then
                    objDR.Item("acvBgtYear") = cCtrl.Text
                End If

                '預算月份
                cCtrl = CType(.Items(i).FindControl("TBdgBgtMonth"), TextBox)
                If cCtrl IsNot Nothing Then
                    objDR.Item("acvBgtMonth") = cCtrl.Text
                End If

                '收支科目
                cCtrl = CType(.Items(i).FindControl("TBdgAccKindName"), TextBox)
                If cCtrl IsNot Nothing Then
                    objDR.Item("acvAccKind") = cCtrl.ToolTip
                    objDR.Item("AccKindName") = cCtrl.Text
                End If

                '預算來源
                cCtrl = CType(.Items(i).FindControl("TBdgBgtSourName"), TextBox)
                If cCtrl IsNot Nothing Then
                    objDR.Item("acvBgtSourceCode") = cCtrl.ToolTip
                    objDR.Item("orgName") = cCtrl.Text
                End If

                '業務辦理機關
                cCtrl = CType(.Items(i).FindControl("TBdgBgtDepName"), TextBox)
                If cCtrl IsNot Nothing Then
                    objDR.Item("acvBgtDepName") = cCtrl.Text
                    objDR.Item("acvBgtDepCode") = cCtrl.ToolTip
                End If

                '業務單位別(母用途別)
                cCtrl = CType(.Items(i).FindControl("TBdgBizName"), TextBox)
                If cCtrl IsNot Nothing Then
                    ' IndexOf > 0 needs a colon after at least one character; a tooltip without
                    ' one is taken as a bare code. The business, plan and outlay fields each write
                    ' acvOutlayYear in turn, so the outlay tooltip's year wins when present.
                    If cCtrl.ToolTip.IndexOf(":") > 0 Then
                        objDR.Item("acvOutlayYear") = cCtrl.ToolTip.Split(":")(0)
                        objDR.Item("acvBizCode") = cCtrl.ToolTip.Split(":")(1)
                    Else
                        objDR.Item("acvBizCode") = cCtrl.ToolTip
                    End If

                    objDR.Item("BizName") = cCtrl.Text
                End If

                '計畫代碼 
                cCtrl = CType(.Items(i).FindControl("TBdgPlanName"), TextBox)
                If cCtrl IsNot Nothing Then
                    If cCtrl.ToolTip.IndexOf(":") > 0 Then
                        objDR.Item("acvOutlayYear") = cCtrl.ToolTip.Split(":")(0)
                        objDR.Item("acvPlanCode") = cCtrl.ToolTip.Split(":")(1)
                    Else
                        objDR.Item("acvPlanCode") = cCtrl.ToolTip
                    End If

                    ' Recovers the name by dropping the first word and one space. Example: "P01
                    ' Road works" gives "Road works". Text with no space is kept whole.
                    strCtrlName = Trim(cCtrl.Text).Split(" ")

                    If UBound(strCtrlName) > 0 Then
                        objDR.Item("PlanName") = Mid(Trim(cCtrl.Text), Trim(strCtrlName(0)).Length + 2, Trim(cCtrl.Text).Length)
                    Else
                        objDR.Item("PlanName") = Trim(cCtrl.Text)
                    End If
                End If

                cCtrl = CType(.Items(i).FindControl("TBdgOulName"), TextBox)
                If cCtrl IsNot Nothing Then
                    If cCtrl.ToolTip.IndexOf(":") > 0 Then
                        objDR.Item("acvOutlayYear") = cCtrl.ToolTip.Split(":")(0)
                        objDR.Item("acvOutlayCode") = cCtrl.ToolTip.Split(":")(1)
                    Else
                        objDR.Item("acvOutlayCode") = cCtrl.ToolTip
                    End If

                    strCtrlName = Trim(cCtrl.Text).Split(" ")
                    If UBound(strCtrlName) > 0 Then
                        objDR.Item("OulName") = Mid(Trim(cCtrl.Text), Trim(strCtrlName(0)).Length + 2, Trim(cCtrl.Text).Length)
                    Else
                        objDR.Item("OulName") = Trim(cCtrl.Text)
                    End If
                End If

                '金額
                cCtrl = CType(.Items(i).FindControl("TBdgAcvMoney"), TextBox)
                If cCtrl IsNot Nothing Then
                    ' The shown total is stored as VisaMoneyLeft; in edit that total already
                    ' includes this payment's own amount. Commas are removed first because Val
                    ' stops at one.
                    objDR.Item("VisaMoneyLeft") = Val(Replace(cCtrl.Text, ",", ""))
                End If

                '備註
                cCtrl = CType(.Items(i).FindControl("TBdgAcvMemo"), TextBox)
                If cCtrl IsNot Nothing Then
                    objDR.Item("acvMemo") = cCtrl.Text
                End If

                '成本科目(Cost)
                cCtrl = CType(.Items(i).FindControl("TBdgAcvCostKind"), TextBox)
                If cCtrl IsNot Nothing Then
                    objDR.Item("acvCostKind") = cCtrl.ToolTip
                    objDR.Item("CostKindName") = cCtrl.Text
                End If

                '是否為訂金
                Dim cb As CheckBox
                cb = CType(.Items(i).FindControl("CBdgPrePayFlag"), CheckBox)
                If cCtrl IsNot Nothing Then
                    objDR.Item("acvPrePayFlag") = IIf(cb.Checked, "1", "0")
                End If

                '驗收人員
                Dim dg2tb2 As HiddenField
                dg2tb2 = CType(.Items(i).FindControl("TBdgInspect"), HiddenField)
                If dg2tb2 IsNot Nothing Then
                    objDR.Item("inspect") = dg2tb2.Value
                End If

                '日期備註
                cCtrl = CType(.Items(i).FindControl("TBacvDateMemo"), TextBox)
                If cCtrl IsNot Nothing Then
                    ' The handler returns the stored form of the memo in strDateMemoTxt.
                    RaiseEvent ConvertDateMemoNumToDate(cCtrl.Text)
                    objDR.Item("acvDateMemo") = strDateMemoTxt
                    strDateMemoTxt = ""
                End If

                '業務科室
                Dim dg2ddl1 As DropDownList
                ' The same DDLBgtDep selection is written onto every grid row.
                dg2ddl1 = CType(Me.FindControl("DDLBgtDep"), DropDownList)
                If dg2ddl1 IsNot Nothing Then
                    objDR.Item("BgtDepName") = dg2ddl1.SelectedItem.Text
                    objDR.Item("acmBgtUnitNo") = dg2ddl1.SelectedValue
                End If


                objGrid2DT.Rows.Add(objDR)
            Next
        End With

    End Sub

    ''' <summary>
    ''' 拆分Grid 1與Gird 2資料列綁定程式模組
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        ' Adds a client-side click handler to the close checkbox, which passes the checkbox and
        ' its item index to the page's GetAutoAdjMoney script. Items without CBdgClose are
        ' skipped.
        Dim cb As CheckBox
        cb = CType(e.Item.FindControl("CBdgClose"), CheckBox)
        If cb IsNot Nothing Then  '當Item內有CBdgClose時才執行動作
            cb.Attributes.Add("onclick", "GetAutoAdjMoney(this," & e.Item.ItemIndex() & ");")

        End If

    End Sub

    Protected Sub DataGrid2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid2.SelectedIndexChanged


    End Sub
#End Region

#Region "List1 Function"

    ''' <summary>
    ''' List 1資料繫結模組-清單使用
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadList1Data()
        Dim strCtrlName() As String

        With DataGrid2
            For i As Integer = 0 To .Items.Count - 1


                Dim dg2lb1 As Label
                dg2lb1 = CType(.Items(i).FindControl("LBdgAcvNo"), Label)

                If dg2lb1 IsNot Nothing Then

                    strCtrlName = (dg2lb1.ToolTip).Split(":")
                    ' Filters objList1DT to this grid row's key and binds DataList1 to the view.
                    ' Any sort that AddListRow left on the view still applies. BindList1Data later
                    ' applies the same filter, so line i of the list is row i of the view.
                    objList1DT.DefaultView.RowFilter = _
                        " acmYear =" & strCtrlName(0) & " And acmNo=" & strCtrlName(1) & _
                        " And acvNo=" & strCtrlName(2) & " And acmNo1=" & strCtrlName(3) & _
                        " And acvNo1=" & strCtrlName(4) & " And acmNo2=" & strCtrlName(5) & " And acvNo2=" & strCtrlName(6)



                    CType(.Items(i).FindControl("DataList1"), DataList).DataSource = objList1DT.DefaultView
                    CType(.Items(i).FindControl("DataList1"), DataList).DataBind()
                End If
            Next

        End With

    End Sub

    ''' <summary>廠商新增List 1的列的程式模組</summary>
    ''' <param name="parQty">增加的筆數</param>
    ''' <remarks></remarks>
    Private Sub AddListRow(Optional ByVal parQty As Integer = 1, Optional ByVal parIndex As Integer = -1, Optional ByVal parCopyFlag As Boolean = False, Optional ByVal parAddZeroData As Boolean = False)
        Dim objDR As DataRow
        Dim strToolTip() As String
        Dim cb As CheckBox
        Dim i, j As Integer
        Dim acmYear As Integer      '請示單號
        Dim acmNo As Integer        '流水編號
        Dim acvNo As Integer
        Dim acmNo1 As Integer
        Dim acvNo1 As Integer
        Dim acmNo2 As Integer
        Dim acvNo2 As Integer
        Dim bolTmp1 As Boolean = False
        Dim strTmp1 As String = ""

        With DataGrid2

            ' A parIndex above -1 sends the loop straight to that grid row, and the Exit For at
            ' the end stops after it. Otherwise every grid row is visited.
            For i = 0 To .Items.Count - 1
                If parIndex > -1 Then
                    i = parIndex
                End If

                Dim dg2lb1 As Label
                Dim dg2tb4 As TextBox
                dg2lb1 = CType(.Items(i).FindControl("LBdgAcvNo"), Label)
                dg2tb4 = CType(.Items(i).FindControl("TBdgAcvMoney"), TextBox)

                ' A grid row gets lines only when its shown amount is positive, unless
                ' parAddZeroData forces it, as BtnSplit_Click does. Val reads "1,200" as 1, which
                ' still passes the positive test.
                If Val(dg2tb4.Text) > 0 OrElse parAddZeroData Then
                    If dg2lb1 IsNot Nothing Then
                        strToolTip = dg2lb1.ToolTip.Split(":")

                        acmYear = strToolTip(0)
                        acmNo = strToolTip(1)
                        acvNo = strToolTip(2)
                        acmNo1 = strToolTip(3)
                        acvNo1 = strToolTip(4)
                        acmNo2 = strToolTip(5)
                        acvNo2 = strToolTip(6)
                        ' Filter for this grid row's existing lines. It is used below to work out
                        ' how much of the row is already covered.
                        strTmp1 = " acmYear=" & acmYear & " And acmNo=" & acmNo & " And acvNo=" & acvNo & " And acmNo1=" & acmNo1 & " And acvNo1=" & acvNo1 & " And acmNo2=" & acmNo2 & " And acvNo2=" & acvNo2

                        For j = 1 To parQty
                            objDR = objList1DT.NewRow

                            objDR.Item("acmYear") = strToolTip(0)
                            objDR.Item("acmNo") = strToolTip(1)
                            objDR.Item("acvNo") = strToolTip(2)
                            objDR.Item("acmNo1") = strToolTip(3)
                            objDR.Item("acvNo1") = strToolTip(4)
                            objDR.Item("acmNo2") = strToolTip(5)
                            objDR.Item("acvNo2") = strToolTip(6)
                            objDR.Item("acpPayYear") = intCtrlPayYear
                            objDR.Item("acpPayNo") = intCtrlPayNo
                            ' The next sub-number is the largest acvSubNo in the whole table plus
                            ' one, not per grid row. Example: existing numbers 1, 2 and 5 give 6;
                            ' an empty table gives 1. The view is then sorted ascending again, the
                            ' order the lists are bound in.
                            objList1DT.DefaultView.Sort = " acvSubNo Desc "
                            If objList1DT.DefaultView.Count > 0 Then
                                objDR.Item("acvSubNo") = objList1DT.DefaultView(0)("acvSubNo") + 1
                            Else
                                objDR.Item("acvSubNo") = 1
                            End If
                            objList1DT.DefaultView.Sort = " acvSubNo Asc "

                            If parCopyFlag AndAlso j = 1 Then

                                ' Only the first line added in this call is prefilled, with the
                                ' grid amount minus the lines already held. Example: 1,000 shown
                                ' and 300 existing gives 700. Compute returns DBNull when nothing
                                ' matches, and Val of the resulting empty string is 0. Later lines
                                ' get a DBNull amount.
                                If bolTmp1 = False AndAlso Val(Replace(dg2tb4.Text, ",", "")) > 0 Then
                                    bolTmp1 = True
                                    objDR.Item("acvMoney") = Val(Replace(dg2tb4.Text, ",", "")) - Val(objList1DT.Compute("Sum(acvMoney)", strTmp1) & "")
                                Else
                                    objDR.Item("acvMoney") = DBNull.Value
                                End If
                                ' With parCopyFlag, the grid row's memo is copied onto the first
                                ' new line for that row.
                                objDR.Item("acvMemo") = CType(.Items(i).FindControl("TBdgAcvMemo"), TextBox).Text
                            Else
                                If bolTmp1 = False AndAlso Val(Replace(dg2tb4.Text, ",", "")) > 0 Then
                                    bolTmp1 = True
                                    objDR.Item("acvMoney") = Val(Replace(dg2tb4.Text, ",", "")) - Val(objList1DT.Compute("Sum(acvMoney)", strTmp1) & "")
                                Else
                                    objDR.Item("acvMoney") = DBNull.Value
                                End If

                            End If
                            ' VB treats Nothing as "" when it is compared with a String, so this
                            ' tests for a non-empty default.
                            If strCtrlDefAcvPrePayFlag <> Nothing Then
                                objDR.Item("acvPrePayFlag") = strCtrlDefAcvPrePayFlag  '從basedatadt決定是否自動設定“訂金”選項
                            Else
                                objDR.Item("acvPrePayFlag") = IIf(CType(.Items(i).FindControl("CBdgPrePayFlag"), CheckBox).Checked, "1", "0")
                            End If

                            If strCtrlDefAcvShouldPayFlag <> Nothing Then

                                objDR.Item("acvPrePayFlag") = strCtrlDefAcvShouldPayFlag  '自動設定應付帳戶記錄時，訂金選項一併依此設定
                                objDR.Item("acvShouldPayFlag") = strCtrlDefAcvShouldPayFlag  '從basedatadt決定是否自動設定“應付帳戶記錄”選項
                            Else
                                cb = CType(.Items(i).FindControl("CBdgShouldPayFlag"), CheckBox)
                                If cb IsNot Nothing Then
                                    objDR.Item("acvShouldPayFlag") = IIf(cb.Checked, "1", "0")
                                End If
                            End If
                            objList1DT.Rows.Add(objDR)
                        Next
                    End If
                End If

                If parIndex > -1 Then
                    Exit For
                End If
            Next

        End With

    End Sub

    ''' <summary>
    ''' List 1資料繫結模組-表單使用
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BindList1Data()
        With DataGrid2

            Dim strCtrlName() As String
            Dim i, j As Integer
            Dim dg2tb1, tb1 As TextBox
            Dim dl1 As DataList = Nothing
            Dim dg2ddl1, ddl1 As DropDownList
            Dim dg2cb1, cb1 As CheckBox
            Dim dg2img As Image
            Dim lbl1 As Label
            Dim objListItem As ListItem

            Dim strNowDateStart As String
            ' Cut-off date passed to the plan and outlay lookups while editing.
            strNowDateStart = BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

            Dim bolTmp1 As Boolean
            Dim dbTmp1 As Double = 0
            Dim dbTmp2 As Double = 0


            strCtrlName = Nothing

            ' bolTmp1 decides, line by line, whether controls are enabled and whether drop-downs
            ' get full lists or one fixed item.
            If strWorkStatus <> "edit" And strWorkStatus <> "add" Then
                bolTmp1 = False
            Else
                bolTmp1 = True
            End If

            Dim tmpPlanDT, tmpOutlayDT, tmpCostDT As DataTable
            Dim tmpInspectDT As DataTable = Nothing

            ' The inspector and cost lookup tables are fetched once per call, and only when the
            ' grid has rows.
            If .Items.Count > 0 Then
                tmpInspectDT = DB.BasicData.DAT.DAL.CodLocalAuditName.GetSelectDTForDDL()
                tmpCostDT = BasicDataDT.GetCostKindDT()
            End If

            For j = 0 To .Items.Count - 1
                dg2tb1 = CType(.Items(j).FindControl("TBdgAcvMoney"), TextBox)
                If dg2tb1 IsNot Nothing Then
                    ' dbTmp2 is the grid row's shown amount, and dbTmp1 becomes the running sum of
                    ' its lines from objList1DT. Together they decide BtnSplit below.
                    dbTmp2 = Val(Replace(dg2tb1.Text, ",", ""))
                End If

                dbTmp1 = 0

                Dim strBgtDepNo As String = ""
                Dim strBgtDepName1 As String = ""


                Dim dg2lb1 As Label
                dg2lb1 = CType(.Items(j).FindControl("LBdgAcvNo"), Label)

                If dg2lb1 IsNot Nothing Then
                    strCtrlName = (dg2lb1.ToolTip).Split(":")
                    ' Same key filter that LoadList1Data bound the list with, so DataList1 item i
                    ' matches DefaultView(i).
                    objList1DT.DefaultView.RowFilter = " acmYear =" & strCtrlName(0) & " And acmNo=" & strCtrlName(1) &
                        " And acvNo=" & strCtrlName(2) & " And acmNo1=" & strCtrlName(3) &
                        " And acvNo1= " & strCtrlName(4) & " And acmNo2=" & strCtrlName(5) & " And acvNo2= " & strCtrlName(6)

                    dl1 = CType(.Items(j).FindControl("DataList1"), DataList)
                End If

                tb1 = CType(.Items(j).FindControl("TBdgBgtDepName"), TextBox)
                If tb1 IsNot Nothing Then
                    strBgtDepNo = tb1.ToolTip
                    strBgtDepName1 = tb1.Text
                Else
                    strBgtDepNo = ""
                    strBgtDepName1 = ""
                End If

                If Not dl1 Is Nothing Then
                    ' An existing payment, meaning intCtrlPayNo above zero, with a grid row that
                    ' has no lines sets intBtnFlag to 1.
                    If intCtrlPayNo > 0 And dl1.Items.Count = 0 Then
                        intBtnFlag = 1
                    End If
                    For i = 0 To dl1.Items.Count - 1
                        With objList1DT
                            '將收入、支出科目、用途別代碼selected
                            '計畫、用途別、經資門、業務單位別就直接selected值
                            If bolTmp1 Then

                                ' Plan and outlay lists are looked up only while editing is open.
                                ' When bolTmp1 is False the drop-downs get one fixed item instead,
                                ' so tmpPlanDT and tmpOutlayDT are not read.
                                Dim intPlnComYear2 As Integer = 0
                                Dim strPlnCode As String = ""
                                If CType(DataGrid2.Items(j).FindControl("TBdgPlanName"), TextBox) IsNot Nothing Then
                                    If CType(DataGrid2.Items(j).FindControl("TBdgPlanName"), TextBox).ToolTip <> "" Then
                                        strCtrlName = CType(DataGrid2.Items(j).FindControl("TBdgPlanName"), TextBox).ToolTip.Split(":")
                                        If UBound(strCtrlName) = 1 Then
                                            intPlnComYear2 = Val(strCtrlName(0))
                                            strPlnCode = strCtrlName(1)
                                        End If
                                    End If
                                End If
                                ' The plan lookup uses the year and code from the grid row's plan
                                ' tooltip, with "%" appended to the code. Both are reset before
                                ' the outlay lookup reuses the variables with the outlay tooltip.
                                tmpPlanDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intPlnComYear2, strBgtDepNo, strPlnCode & "%", strNowDateStart,
                                                                              Nothing, ":", False, "1", Nothing, Nothing, False, True)

                                intPlnComYear2 = 0
                                strPlnCode = ""

                                If CType(DataGrid2.Items(j).FindControl("TBdgOulName"), TextBox) IsNot Nothing Then
                                    If CType(DataGrid2.Items(j).FindControl("TBdgOulName"), TextBox).ToolTip <> "" Then
                                        strCtrlName = CType(DataGrid2.Items(j).FindControl("TBdgOulName"), TextBox).ToolTip.Split(":")
                                        If UBound(strCtrlName) = 1 Then
                                            intPlnComYear2 = Val(strCtrlName(0))
                                            strPlnCode = strCtrlName(1)
                                        End If
                                    End If
                                End If

                                tmpOutlayDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                                                                                     intPlnComYear2, strBgtDepNo, Nothing, strPlnCode & "%", strNowDateStart,
                                                                                     Nothing, ":", False, "1", Nothing, Nothing, True)
                            End If

                            ' A line with an exchange number or a transfer batch number is locked
                            ' for users above level 2. Because strCtrlUserLevel is an Integer, its
                            ' text is never empty, so only the level test counts. bolTmp1 is not
                            ' reset per line, so after a locked line every later line and grid row
                            ' in this call is read-only too.
                            If objList1DT.DefaultView(i)("acvExchNo") & "" <> "" OrElse objList1DT.DefaultView(i)("acvTranBNo") & "" <> "" Then
                                If CStr(strCtrlUserLevel) & "" = "" OrElse strCtrlUserLevel > 2 Then
                                    bolTmp1 = False
                                End If

                                If intBtnFlag < 1 Then intBtnFlag = 2
                            Else
                                intBtnFlag = 1
                            End If

                            dg2img = CType(dl1.Items(i).FindControl("IMdlacvExchNo"), Image)
                            If dg2img IsNot Nothing Then
                                ' The image is shown only when there is an exchange number. Its
                                ' tooltip is a label followed by that number.
                                dg2img.ToolTip = IIf(Trim(objList1DT.DefaultView(i)("acvExchNo") & "") <> "", "傳票號碼：", "") & Trim(objList1DT.DefaultView(i)("acvExchNo") & "")
                                If Trim(dg2img.ToolTip) = "" Then
                                    dg2img.Visible = False
                                Else
                                    dg2img.Visible = True
                                End If
                            End If
                            ' Lines tied to a detail record show its number; "0" and blank mean no
                            ' detail record. The label is visible only when strShowFundAccDetailNo
                            ' is "1".
                            If objList1DT.DefaultView(i)("FK_DetailNo").ToString <> "0" AndAlso objList1DT.DefaultView(i)("FK_DetailNo").ToString <> "" Then
                                Dim LBdlPKDetailNo As Label = MyWebTools.ObjCtrlTool.FindCtrl(dl1.Items(i), "LBdlPKDetailNo")
                                MyWebTools.ObjCtrlTool.SetCtrlVal(LBdlPKDetailNo, objList1DT.DefaultView(i)("FK_DetailNo").ToString)
                                If strShowFundAccDetailNo = "1" Then
                                    MyWebTools.ObjCtrlTool.SetCtrlVisible(LBdlPKDetailNo, True)
                                Else
                                    MyWebTools.ObjCtrlTool.SetCtrlVisible(LBdlPKDetailNo, False)
                                End If
                            End If

                            '整頁編號
                            lbl1 = CType(dl1.Items(i).FindControl("LBdlNo"), Label)
                            If lbl1 IsNot Nothing Then
                                With objList1DT.DefaultView
                                    ' The LBdlNo tooltip "payYear:payNo:subNo" is the line key.
                                    ' SaveList1Data, the GBA methods and CheckAllInputData split
                                    ' it on ":".
                                    lbl1.ToolTip = .Item(i).Item("acpPayYear") & ":" & _
                                                   .Item(i).Item("acpPayNo") & ":" & _
                                                   .Item(i).Item("acvSubNo")
                                End With
                            End If

                            '收支科目
                            dg2ddl1 = CType(dl1.Items(i).FindControl("DDLdlAccKind"), DropDownList)

                            If dg2ddl1 IsNot Nothing Then
                                dg2ddl1.Enabled = bolTmp1
                                If bolTmp1 Then
                                    Dim tmpAccKindDT As DataTable = BasicDataDT.GetAccKindDT()
                                    ToolsFun.WebDDListFun.SetItems(dg2ddl1, tmpAccKindDT)

                                    ' A line with no kind of its own selects the grid row's kind,
                                    ' taken from the TBdgAccKindName tooltip.
                                    If objList1DT.DefaultView(i)("acvAccKind") & "" = "" Then
                                        dg2tb1 = CType(DataGrid2.Items(j).FindControl("TBdgAccKindName"), TextBox)
                                        If dg2tb1 IsNot Nothing Then
                                            dg2ddl1.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(dg2ddl1.Items, dg2tb1.ToolTip)
                                        End If
                                    Else
                                        dg2ddl1.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(dg2ddl1.Items, objList1DT.DefaultView(i)("acvAccKind") & "")

                                    End If

                                Else

                                    objListItem = New ListItem
                                    objListItem.Text = objList1DT.DefaultView(i)("AccKindName") & ""
                                    objListItem.Value = objList1DT.DefaultView(i)("acvAccKind") & ""
                                    dg2ddl1.Items.Clear()
                                    dg2ddl1.Items.Add(objListItem)
                                End If

                            End If

                            '預算來源
                            dg2ddl1 = CType(dl1.Items(i).FindControl("DDLdlBgtSour"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then
                                dg2ddl1.Enabled = bolTmp1
                                dg2tb1 = CType(DataGrid2.Items(j).FindControl("TBdgBgtSourName"), TextBox)

                                ' The budget source always gets one item copied from the grid row,
                                ' so a line cannot differ from its row here.
                                objListItem = New ListItem
                                objListItem.Text = dg2tb1.Text
                                objListItem.Value = dg2tb1.ToolTip
                                dg2ddl1.Items.Clear()
                                dg2ddl1.Items.Add(objListItem)
                            End If

                            '業務辦理機關
                            dg2ddl1 = CType(dl1.Items(i).FindControl("DDLdlBgtDepName"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then
                                ' Filled only when the control is visible. It gets the grid row's
                                ' department as its single item.
                                If dg2ddl1.Visible Then
                                    objListItem = New ListItem
                                    objListItem.Value = strBgtDepNo
                                    objListItem.Text = strBgtDepName1
                                    dg2ddl1.Items.Clear()
                                    dg2ddl1.Items.Add(objListItem)
                                    dg2ddl1.Enabled = bolTmp1
                                End If
                            End If


                            '業務單位別
                            dg2ddl1 = CType(dl1.Items(i).FindControl("DDLdlBizName"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then
                                dg2ddl1.Enabled = bolTmp1
                                dg2tb1 = CType(DataGrid2.Items(j).FindControl("TBdgBizName"), TextBox)

                                objListItem = New ListItem
                                objListItem.Text = dg2tb1.Text
                                objListItem.Value = dg2tb1.ToolTip
                                dg2ddl1.Items.Clear()
                                dg2ddl1.Items.Add(objListItem)

                            End If

                            '計畫
                            dg2ddl1 = CType(dl1.Items(i).FindControl("DDLdlPlanName"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then
                                dg2ddl1.Enabled = bolTmp1
                                If bolTmp1 Then
                                    Dim strPlanCode As String = ""
                                    ' While editing, the full plan list is loaded. The line's own
                                    ' "year:code" plan, or the grid row's plan when the line has
                                    ' none, is passed to SetItem after the selection is cleared.
                                    ToolsFun.WebDDListFun.SetItems(dg2ddl1, tmpPlanDT)
                                    If objList1DT.DefaultView(i)("acvPlanCode") & "" = "" Then
                                        strPlanCode = CType(DataGrid2.Items(j).FindControl("TBdgPlanName"), TextBox).ToolTip
                                    Else
                                        strPlanCode = objList1DT.DefaultView(i)("acvOutlayYear") & ":" & objList1DT.DefaultView(i)("acvPlanCode") & ""
                                    End If
                                    dg2ddl1.SelectedIndex = -1
                                    ToolsFun.WebDDListFun.SetItem(dg2ddl1.Items, strPlanCode)

                                Else

                                    objListItem = New ListItem
                                    If HttpContext.Current.Session("_ShowCodeStyle") Is Nothing Then HttpContext.Current.Session("_ShowCodeStyle") = If(ConfigurationSettings.AppSettings("ShowCodeStyle"), "")
                                    If HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                                        objListItem.Text = objList1DT.DefaultView(i)("plnAliasNo") & " " & objList1DT.DefaultView(i)("PlanName") & ""
                                    Else
                                        objListItem.Text = objList1DT.DefaultView(i)("acvPlanCode") & " " & objList1DT.DefaultView(i)("PlanName") & ""
                                    End If

                                    objListItem.Value = objList1DT.DefaultView(i)("acvOutlayYear") & ":" & objList1DT.DefaultView(i)("acvPlanCode") & ""
                                    dg2ddl1.Items.Clear()
                                    dg2ddl1.Items.Add(objListItem)
                                End If
                            End If

                            '用途別
                            dg2ddl1 = CType(dl1.Items(i).FindControl("DDLdlOulName"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then
                                dg2ddl1.Enabled = bolTmp1

                                If bolTmp1 Then
                                    Dim intOutlayComYear As Integer = 0
                                    Dim strOutlayCode As String = ""

                                    If CType(DataGrid2.Items(j).FindControl("TBdgOulName"), TextBox) IsNot Nothing Then
                                        If CType(DataGrid2.Items(j).FindControl("TBdgOulName"), TextBox).ToolTip <> "" Then
                                            strCtrlName = CType(DataGrid2.Items(j).FindControl("TBdgOulName"), TextBox).ToolTip.Split(":")
                                            If UBound(strCtrlName) = 1 Then
                                                intOutlayComYear = Val(strCtrlName(0))
                                                strOutlayCode = strCtrlName(1)
                                            End If
                                        End If
                                    End If
                                    Dim strOutlayCodeN As String = ""
                                    ' When the grid row has no outlay code the list is emptied, so
                                    ' the line can carry no outlay. SaveList1Data then leaves the
                                    ' outlay fields unset.
                                    If strOutlayCode <> "" Then
                                        ToolsFun.WebDDListFun.SetItems(dg2ddl1, tmpOutlayDT)
                                        If objList1DT.DefaultView(i)("acvOutlayCode") & "" <> "" Then
                                            strOutlayCodeN = objList1DT.DefaultView(i)("acvOutlayYear") & ":" & objList1DT.DefaultView(i)("acvOutlayCode") & ""
                                        Else
                                            strOutlayCodeN = intOutlayComYear & ":" & strOutlayCode
                                        End If

                                        dg2ddl1.SelectedIndex = -1
                                        ToolsFun.WebDDListFun.SetItem(dg2ddl1.Items, strOutlayCodeN)

                                    Else
                                        dg2ddl1.Items.Clear()
                                    End If

                                Else
                                    objListItem = New ListItem
                                    Dim strTmp As String = ""
                                    ' In read-only mode the value is "year:code" only when the
                                    ' line has an outlay code; otherwise it is empty.
                                    If objList1DT.DefaultView(i)("acvOutlayCode") & "" <> "" Then
                                        strTmp = objList1DT.DefaultView(i)("acvOutlayYear") & ":" & objList1DT.DefaultView(i)("acvOutlayCode") & ""
                                    End If
                                    objListItem.Text = objList1DT.DefaultView(i)("acvOutlayCode") & " " & objList1DT.DefaultView(i)("OulName") & ""
                                    objListItem.Value = strTmp
                                    dg2ddl1.Items.Clear()
                                    dg2ddl1.Items.Add(objListItem)
                                    dg2ddl1.ToolTip = objList1DT.DefaultView(i)("acvOutlayCode") & " " & objList1DT.DefaultView(i)("OulName") & ""
                                End If
                            End If

                            '驗收人員
                            ddl1 = CType(dl1.Items(i).FindControl("DDLdlInspect"), DropDownList)
                            If ddl1 IsNot Nothing Then
                                ddl1.Enabled = bolTmp1
                                Dim inspect = objList1DT.DefaultView(i)("inspect")

                                If bolTmp1 Then

                                    ' While editing, a line with no stored inspector selects the
                                    ' first list item.
                                    ToolsFun.WebDDListFun.SetItems(ddl1, tmpInspectDT)
                                    If inspect Is Nothing OrElse IsDBNull(inspect) Then
                                        ddl1.SelectedIndex = 0
                                    Else
                                        ddl1.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(ddl1.Items, inspect.ToString)
                                    End If
                                Else

                                    objListItem = New ListItem
                                    objListItem.Value = IIf(inspect Is Nothing OrElse IsDBNull(inspect), "0", inspect.ToString)

                                    ' In read-only mode the single item's name is looked up by
                                    ' code; a null inspector is looked up as "0".
                                    objListItem.Text = (From dr As DataRow In tmpInspectDT Where dr("laCode") = objListItem.Value).First()("laName").ToString()
                                    ddl1.Items.Add(objListItem)
                                End If
                            End If

                            '本次付款
                            dg2tb1 = CType(dl1.Items(i).FindControl("TBdlAcvMoney"), TextBox)
                            If dg2tb1 IsNot Nothing Then

                                ' Sums the stored amounts from the table, not the texts in the
                                ' boxes.
                                dbTmp1 += Val(objList1DT.DefaultView(i)("acvMoney") & "")

                                If bolTmp1 Then
                                    If i = dl1.Items.Count - 1 Then
                                        If strCtrlUserLevel <= 2 AndAlso strCtrlModFlag = "2" Then
                                            CType(DataGrid2.Items(j).FindControl("BtnSplit"), Button).Enabled = False
                                        Else
                                            If dbTmp2 = dbTmp1 Then
                                                CType(DataGrid2.Items(j).FindControl("BtnSplit"), Button).Enabled = False
                                            Else
                                                CType(DataGrid2.Items(j).FindControl("BtnSplit"), Button).Enabled = True
                                            End If
                                        End If
                                    End If
                                Else
                                    CType(DataGrid2.Items(j).FindControl("BtnSplit"), Button).Enabled = False
                                End If

                                ' In add, a blank amount stays blank instead of showing "0", so
                                ' untouched lines remain empty. Other states format even a missing
                                ' amount as "0".
                                If strWorkStatus = "add" Then
                                    If objList1DT.DefaultView(i)("acvMoney") & "" <> "" Then
                                        dg2tb1.Text = Format(Val(objList1DT.DefaultView(i)("acvMoney") & ""), "#,0.##")

                                    End If

                                Else
                                    dg2tb1.Text = Format(Val(objList1DT.DefaultView(i)("acvMoney") & ""), "#,0.##")
                                End If

                                dg2tb1.Enabled = bolTmp1
                            End If

                            '本次付款備註
                            dg2tb1 = CType(dl1.Items(i).FindControl("TBdlAcvMemo"), TextBox)
                            If dg2tb1 IsNot Nothing Then

                                dg2tb1.Text = objList1DT.DefaultView(i)("acvMemo") & ""
                                dg2tb1.Enabled = bolTmp1
                                dg2tb1.ToolTip = objList1DT.DefaultView(i)("acvMemo") & ""
                            End If


                            '預算科目(Cost)
                            dg2ddl1 = CType(dl1.Items(i).FindControl("DDLdlAcvCostKind"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then

                                dg2ddl1.Enabled = bolTmp1

                                Dim strCost As String
                                Dim strCostName As String

                                strCost = objList1DT.DefaultView(i)("acvCostKind") & ""
                                strCostName = objList1DT.DefaultView(i)("CostKindName") & ""

                                ' The code falls back to the grid row's cost-kind tooltip. The
                                ' name still comes from the line, so it may be empty.
                                If strCost = "" Then
                                    dg2tb1 = CType(DataGrid2.Items(j).FindControl("TBdgAcvCostKind"), TextBox)
                                    If dg2tb1 IsNot Nothing Then
                                        strCost = dg2tb1.ToolTip
                                    End If
                                End If

                                If bolTmp1 Then
                                    ToolsFun.WebDDListFun.SetItems(dg2ddl1, tmpCostDT)
                                    dg2ddl1.SelectedIndex = -1
                                    ToolsFun.WebDDListFun.SetItem(dg2ddl1.Items, strCost, strCostName)


                                Else

                                    objListItem = New ListItem
                                    objListItem.Text = strCostName
                                    objListItem.Value = strCost

                                    dg2ddl1.Items.Clear()
                                    dg2ddl1.Items.Add(objListItem)
                                End If


                            End If

                            '是否為訂金
                            cb1 = CType(dl1.Items(i).FindControl("CBdlPrePayFlag"), CheckBox)
                            If cb1 IsNot Nothing Then

                                ' A non-empty default flag locks the checkbox, because
                                ' SaveList1Data writes the default over the box anyway.
                                If strCtrlDefAcvPrePayFlag & "" = "" Then
                                    cb1.Enabled = bolTmp1
                                Else

                                    cb1.Enabled = False
                                End If

                                cb1.Checked = IIf((objList1DT.DefaultView(i)("acvPrePayFlag") & "") = "1", True, False)
                            End If

                            '應支付
                            cb1 = CType(dl1.Items(i).FindControl("CBdlShouldPayFlag"), CheckBox)
                            If cb1 IsNot Nothing Then

                                If strCtrlDefAcvShouldPayFlag & "" = "" Then
                                    cb1.Enabled = bolTmp1

                                Else
                                    cb1.Enabled = False
                                End If
                                cb1.Checked = IIf((objList1DT.DefaultView(i)("acvShouldPayFlag") & "") = "1", True, False)
                            End If

                            cb1 = CType(dl1.Items(i).FindControl("CBdlDel"), CheckBox)
                            If cb1 IsNot Nothing Then
                                cb1.Enabled = bolTmp1

                            End If

                            ' Exchange, transfer and user labels show the stored values.
                            ' SaveList1Data reads them back, so they carry these values across
                            ' postbacks.
                            lbl1 = CType(dl1.Items(i).FindControl("LBdlExchNo"), Label)
                            If lbl1 IsNot Nothing Then

                                lbl1.Text = objList1DT.DefaultView(i)("acvExchNo") & ""
                            End If

                            lbl1 = CType(dl1.Items(i).FindControl("LBdlTranID"), Label)
                            If lbl1 IsNot Nothing Then

                                lbl1.Text = objList1DT.DefaultView(i)("acvTranID") & ""
                            End If

                            lbl1 = CType(dl1.Items(i).FindControl("LBdlTranBNo"), Label)
                            If lbl1 IsNot Nothing Then


                                lbl1.Text = objList1DT.DefaultView(i)("acvTranBNo") & ""
                            End If

                            lbl1 = CType(dl1.Items(i).FindControl("LBdlTranDTime"), Label)
                            If lbl1 IsNot Nothing Then

                                If objList1DT.DefaultView(i)("acvTranDTime") & "" <> "" Then
                                    ' Times are shown as "yyyy/MM/dd HH:mm:ss". SaveList1Data
                                    ' parses the same text back into a DateTime.
                                    lbl1.Text = Format(CDate(objList1DT.DefaultView(i)("acvTranDTime") & ""), "yyyy/MM/dd HH:mm:ss")

                                End If

                            End If
                            lbl1 = CType(dl1.Items(i).FindControl("LBdlTranUser"), Label)
                            If lbl1 IsNot Nothing Then

                                lbl1.Text = objList1DT.DefaultView(i)("acvTranUser") & ""
                            End If

                            ' Hidden visa and detail numbers round-trip through these labels.
                            ' SaveList1Data reads them back with GetCtrlVal.
                            MyWebTools.ObjCtrlTool.SetCtrlVal(dl1.Items(i), "LBdlVisaNo", objList1DT.DefaultView(i)("FK_VisaNo").ToString)
                            MyWebTools.ObjCtrlTool.SetCtrlVal(dl1.Items(i), "LBdlDetailNo", objList1DT.DefaultView(i)("FK_DetailNo").ToString)
                            ' The GBA button carries EditFlag in its tooltip and is enabled only
                            ' when the line is editable.
                            Dim btnGBA As Button = CType(dl1.Items(i).FindControl("BtnGBA"), Button)
                            If btnGBA IsNot Nothing Then
                                btnGBA.ToolTip = objList1DT.DefaultView(i)("EditFlag") & ""
                                btnGBA.Enabled = bolTmp1
                            End If

                            ' The grid-level adjustment and close box are written once per line,
                            ' so the last line's values stay shown. SaveList1Data stores them only
                            ' on the last line, which keeps the round trip consistent. The close
                            ' box tooltip holds the earlier final date.
                            dg2tb1 = CType(DataGrid2.Items(j).FindControl("TBdgAdjustMoney"), TextBox)
                            If dg2tb1 IsNot Nothing Then
                                dg2tb1.Text = Format(Val(objList1DT.DefaultView(i)("acvAdjustMoney") & ""), "#,0")
                                dg2tb1.Enabled = bolTmp1
                            End If

                            dg2cb1 = CType(DataGrid2.Items(j).FindControl("CBdgClose"), CheckBox)
                            If dg2cb1 IsNot Nothing Then
                                dg2cb1.Checked = IIf((objList1DT.DefaultView(i)("acvFinalKind") & "") = "1", True, False)
                                dg2cb1.ToolTip = objList1DT.DefaultView(i)("acvFinalDate") & ""
                                dg2cb1.Enabled = bolTmp1
                            End If

                        End With
                    Next
                End If

                ' A grid row with no lines can be split only while editing.
                If dl1.Items.Count = 0 Then
                    If CType(.Items(j).FindControl("BtnSplit"), Button) IsNot Nothing Then
                        CType(.Items(j).FindControl("BtnSplit"), Button).Enabled = bolTmp1
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' List 1資料存檔程式模組
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveList1Data(Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcvShouldPayFlag As String = Nothing)
        ' Rebuilds objList1DT from the lists, so lines ticked for deletion are simply left out of
        ' the table.
        objList1DT.Clear()

        Dim i, j As Integer
        Dim objDR As DataRow
        Dim dg2tb1 As TextBox
        Dim dg2ddl1, ddl1 As DropDownList
        Dim dg2cb1, cb1 As CheckBox
        Dim lbl1 As Label
        Dim dl1 As DataList
        Dim strCtrlName() As String = Nothing

        With DataGrid2

            For i = 0 To .Items.Count - 1
                lbl1 = CType(.Items(i).FindControl("LBdgAcvNo"), Label)
                If lbl1 IsNot Nothing Then
                    strCtrlName = lbl1.ToolTip.Split(":")
                End If

                dl1 = CType(.Items(i).FindControl("DataList1"), DataList)

                If Not dl1 Is Nothing Then
                    For j = 0 To dl1.Items.Count - 1

                        '刪除打勾就不加入objList1DT
                        dg2tb1 = CType(dl1.Items(j).FindControl("TBdlAcvMoney"), TextBox)
                        cb1 = CType(dl1.Items(j).FindControl("CBdlDel"), CheckBox)
                        ' A line is kept when its amount is blank, or when its CBdlDel box exists
                        ' and is unchecked. A ticked box drops the line.
                        If Trim(dg2tb1.Text) = "" OrElse (cb1 IsNot Nothing AndAlso cb1.Checked = False) Then
                            objDR = objList1DT.NewRow

                            objDR.Item("acmYear") = strCtrlName(0)
                            objDR.Item("acmNo") = strCtrlName(1)
                            objDR.Item("acvNo") = strCtrlName(2)
                            objDR.Item("acmNo1") = strCtrlName(3)
                            objDR.Item("acvNo1") = strCtrlName(4)
                            objDR.Item("acmNo2") = strCtrlName(5)
                            objDR.Item("acvNo2") = strCtrlName(6)
                            objDR.Item("acmNoPrv") = intCtrlAcmNoPrv

                            ' acpPayYear and acvSubNo come from the LBdlNo tooltip written at bind
                            ' time, while acpPayNo always takes intCtrlPayNo.
                            lbl1 = CType(dl1.Items(j).FindControl("LBdlNo"), Label)
                            If lbl1 IsNot Nothing Then
                                With objList1DT.DefaultView
                                    objDR.Item("acpPayYear") = Val(lbl1.ToolTip.Split(":")(0))
                                    objDR.Item("acpPayNo") = intCtrlPayNo
                                    objDR.Item("acvSubNo") = Val(lbl1.ToolTip.Split(":")(2))
                                End With
                            End If

                            '收支科目
                            dg2ddl1 = CType(dl1.Items(j).FindControl("DDLdlAccKind"), DropDownList)
                            ' Each field prefers the line's selection. When the list yields an
                            ' empty value, it falls back to the grid row's tooltip and text.
                            If dg2ddl1 IsNot Nothing AndAlso dg2ddl1.SelectedValue <> "" Then
                                objDR.Item("acvAccKind") = dg2ddl1.SelectedValue
                                objDR.Item("AccKindName") = dg2ddl1.SelectedItem.Text
                            Else
                                dg2tb1 = CType(.Items(i).FindControl("TBdgAccKindName"), TextBox)
                                If dg2tb1 IsNot Nothing Then
                                    objDR.Item("acvAccKind") = dg2tb1.ToolTip
                                    objDR.Item("AccKindName") = dg2tb1.Text
                                End If
                            End If

                            '預算來源
                            dg2ddl1 = CType(dl1.Items(j).FindControl("DDLdlBgtSour"), DropDownList)
                            If dg2ddl1 IsNot Nothing AndAlso dg2ddl1.SelectedValue <> "" Then
                                objDR.Item("acvBgtSourceCode") = dg2ddl1.SelectedValue
                                objDR.Item("orgName") = dg2ddl1.SelectedItem.Text
                            Else
                                dg2tb1 = CType(.Items(i).FindControl("TBdgBgtSourName"), TextBox)
                                If dg2tb1 IsNot Nothing Then
                                    objDR.Item("acvBgtSourceCode") = dg2tb1.ToolTip
                                    objDR.Item("orgName") = dg2tb1.Text
                                End If
                            End If

                            '業務單位別
                            dg2ddl1 = CType(dl1.Items(j).FindControl("DDLdlBizName"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then
                                If dg2ddl1.SelectedValue <> "" Then

                                    If dg2ddl1.SelectedValue.IndexOf(":") > 0 Then
                                        objDR.Item("acvOutlayYear") = dg2ddl1.SelectedValue.Split(":")(0)
                                        objDR.Item("acvBizCode") = dg2ddl1.SelectedValue.Split(":")(1)
                                    Else
                                        objDR.Item("acvBizCode") = dg2ddl1.SelectedValue
                                    End If

                                    objDR.Item("BizName") = dg2ddl1.SelectedItem.Text
                                Else
                                    dg2tb1 = CType(.Items(i).FindControl("TBdgBizName"), TextBox)
                                    If dg2tb1 IsNot Nothing Then
                                        If dg2tb1.ToolTip.IndexOf(":") > 0 Then
                                            objDR.Item("acvOutlayYear") = dg2tb1.ToolTip.Split(":")(0)
                                            objDR.Item("acvBizCode") = dg2tb1.ToolTip.Split(":")(1)
                                        Else
                                            objDR.Item("acvBizCode") = dg2tb1.ToolTip
                                        End If
                                        objDR.Item("BizName") = dg2tb1.Text
                                    End If
                                End If
                            End If

                            '業務辦理機關
                            dg2ddl1 = CType(dl1.Items(j).FindControl("DDLdlBgtDepName"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then

                                objDR.Item("acvBgtDepCode") = dg2ddl1.SelectedValue

                            End If


                            '計畫
                            dg2ddl1 = CType(dl1.Items(j).FindControl("DDLdlPlanName"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then

                                ' The plan value must be "year:code". The year written here is
                                ' replaced by the outlay selection below when one is chosen.
                                objDR.Item("acvOutlayYear") = dg2ddl1.SelectedValue.Split(":")(0)
                                objDR.Item("acvPlanCode") = dg2ddl1.SelectedValue.Split(":")(1)
                                objDR.Item("PlanName") = dg2ddl1.SelectedItem.Text
                            End If

                            '用途別
                            dg2ddl1 = CType(dl1.Items(j).FindControl("DDLdlOulName"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then
                                If dg2ddl1.SelectedValue <> "" Then
                                    objDR.Item("acvOutlayYear") = dg2ddl1.SelectedValue.Split(":")(0)
                                    objDR.Item("acvOutlayCode") = dg2ddl1.SelectedValue.Split(":")(1)
                                    objDR.Item("OulName") = dg2ddl1.SelectedItem.Text
                                End If
                            End If

                            '本次付款
                            dg2tb1 = CType(dl1.Items(j).FindControl("TBdlAcvMoney"), TextBox)
                            If dg2tb1 IsNot Nothing Then

                                ' An empty box is stored as DBNull, so UpdateAddData skips the
                                ' line unless it has a positive adjustment.
                                If dg2tb1.Text = "" Then
                                    objDR.Item("acvMoney") = DBNull.Value
                                Else
                                    objDR.Item("acvMoney") = Val(Replace(dg2tb1.Text, ",", ""))
                                End If
                            End If

                            '本次付款備註
                            dg2tb1 = CType(dl1.Items(j).FindControl("TBdlAcvMemo"), TextBox)
                            If dg2tb1 IsNot Nothing Then
                                objDR.Item("acvMemo") = dg2tb1.Text
                            End If
                            ' The grid row's date memo goes with each of its lines.
                            objDR.Item("acvDateMemo") = CType(.Items(i).FindControl("TBacvDateMemo"), TextBox).Text

                            '預算科目Cost
                            dg2ddl1 = CType(dl1.Items(j).FindControl("DDLdlAcvCostKind"), DropDownList)
                            If dg2ddl1 IsNot Nothing Then

                                objDR.Item("acvCostKind") = dg2ddl1.SelectedValue
                                objDR.Item("CostKindName") = dg2ddl1.SelectedItem.Text
                            End If

                            '是否為訂金
                            cb1 = CType(dl1.Items(j).FindControl("CBdlPrePayFlag"), CheckBox)
                            If cb1 IsNot Nothing Then

                                ' Precedence is the host's flag from GetAutoPrePayFlag, then
                                ' strCtrlDefAcvPrePayFlag, then the checkbox. Val stores "1" as
                                ' the number 1.
                                If parAcvPrePayFlag <> Nothing Then '自動設定“訂金”選項
                                    objDR.Item("acvPrePayFlag") = Val(parAcvPrePayFlag & "")
                                Else
                                    If strCtrlDefAcvPrePayFlag <> "" Then  '自動設定“訂金”選項
                                        objDR.Item("acvPrePayFlag") = Val(strCtrlDefAcvPrePayFlag & "")
                                    Else
                                        objDR.Item("acvPrePayFlag") = IIf(cb1.Checked, "1", "0")
                                    End If
                                End If
                            End If

                            '應支付
                            cb1 = CType(dl1.Items(j).FindControl("CBdlShouldPayFlag"), CheckBox)
                            If cb1 IsNot Nothing Then

                                If parAcvShouldPayFlag <> Nothing Then  '自動設定“應付帳戶記錄”選項

                                    objDR.Item("acvShouldPayFlag") = Val(parAcvShouldPayFlag & "")
                                Else
                                    If strCtrlDefAcvShouldPayFlag <> "" Then
                                        objDR.Item("acvShouldPayFlag") = Val(strCtrlDefAcvShouldPayFlag & "")

                                    Else

                                        objDR.Item("acvShouldPayFlag") = IIf(cb1.Checked, "1", "0")
                                    End If

                                End If
                            Else
                                ' Without a should-pay checkbox, the default is still applied when
                                ' it is set; otherwise the column stays unset.
                                If strCtrlDefAcvShouldPayFlag <> Nothing Then
                                    objDR.Item("acvShouldPayFlag") = Val(strCtrlDefAcvShouldPayFlag & "")

                                End If
                            End If

                            '驗收人員
                            ddl1 = CType(dl1.Items(j).FindControl("DDLdlInspect"), DropDownList)
                            If ddl1 IsNot Nothing Then

                                objDR.Item("inspect") = ddl1.SelectedValue

                            End If

                            lbl1 = CType(dl1.Items(j).FindControl("LBdlTranID"), Label)
                            If lbl1 IsNot Nothing Then
                                ' A label with no value may hold "&nbsp;". Both that and blank
                                ' text are stored as DBNull.
                                If Trim(Replace(lbl1.Text, "&nbsp;", "")) = "" Then
                                    objDR.Item("acvTranID") = DBNull.Value
                                Else
                                    objDR.Item("acvTranID") = Trim(Replace(lbl1.Text, "&nbsp;", ""))
                                End If

                            End If

                            lbl1 = CType(dl1.Items(j).FindControl("LBdlTranBNo"), Label)
                            If lbl1 IsNot Nothing Then
                                If Trim(Replace(lbl1.Text, "&nbsp;", "")) = "" Then
                                    objDR.Item("acvTranBNo") = DBNull.Value
                                Else
                                    objDR.Item("acvTranBNo") = Trim(Replace(lbl1.Text, "&nbsp;", ""))
                                End If

                            End If

                            lbl1 = CType(dl1.Items(j).FindControl("LBdlTranDTime"), Label)
                            If lbl1 IsNot Nothing Then
                                If Trim(Replace(lbl1.Text, "&nbsp;", "")) = "" Then
                                    objDR.Item("acvTranDTime") = DBNull.Value
                                Else
                                    ' The shown text goes through CDate and Format and is then
                                    ' assigned back as a DateTime.
                                    Dim tmpAcvTranDTime As DateTime = Format(CDate(Trim(Replace(lbl1.Text, "&nbsp;", ""))), "yyyy/MM/dd HH:mm:ss")
                                    objDR.Item("acvTranDTime") = tmpAcvTranDTime

                                End If

                            End If

                            lbl1 = CType(dl1.Items(j).FindControl("LBdlTranUser"), Label)
                            If lbl1 IsNot Nothing Then
                                If Trim(Replace(lbl1.Text, "&nbsp;", "")) = "" Then
                                    objDR.Item("acvTranUser") = DBNull.Value
                                Else
                                    objDR.Item("acvTranUser") = Trim(Replace(lbl1.Text, "&nbsp;", ""))
                                End If
                            End If

                            lbl1 = CType(dl1.Items(j).FindControl("LBdlExchNo"), Label)
                            If lbl1 IsNot Nothing Then
                                If Trim(Replace(lbl1.Text, "&nbsp;", "")) = "" Then
                                    objDR.Item("acvExchNo") = DBNull.Value
                                Else
                                    objDR.Item("acvExchNo") = Trim(Replace(lbl1.Text, "&nbsp;", ""))
                                End If
                            End If

                            ' Val turns a missing or blank value into 0, which BindList1Data
                            ' treats as having no detail link.
                            objDR.Item("FK_VisaNo") = Val((MyWebTools.ObjCtrlTool.GetCtrlVal(dl1.Items(j), "LBdlVisaNo")).ToString)
                            objDR.Item("FK_DetailNo") = Val((MyWebTools.ObjCtrlTool.GetCtrlVal(dl1.Items(j), "LBdlDetailNo")).ToString)

                            ' Grid-level adjustment and close state are stored only on the row's
                            ' last line. A ticked close box keeps the earlier final date from its
                            ' tooltip, or takes the current time when there is none. An unticked
                            ' box clears the date.
                            If j = dl1.Items.Count - 1 Then
                                dg2tb1 = CType(.Items(i).FindControl("TBdgAdjustMoney"), TextBox)
                                If dg2tb1 IsNot Nothing Then
                                    objDR.Item("acvAdjustMoney") = Val(Replace(dg2tb1.Text, ",", ""))
                                End If

                                dg2cb1 = CType(.Items(i).FindControl("CBdgClose"), CheckBox)
                                If dg2cb1 IsNot Nothing Then
                                    If dg2cb1.Checked Then
                                        objDR.Item("acvFinalKind") = "1"
                                        objDR.Item("acvFinalDate") = IIf(dg2cb1.ToolTip = "", DateTime.Now, dg2cb1.ToolTip)
                                    Else
                                        objDR.Item("acvFinalKind") = "0"
                                        objDR.Item("acvFinalDate") = DBNull.Value
                                    End If
                                End If
                            End If
                            objList1DT.Rows.Add(objDR)
                        End If

                    Next
                End If
            Next
        End With

    End Sub

    Public Sub DataList1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        Dim tb As TextBox
        tb = CType(e.Item.FindControl("TBdlAcvMemo"), TextBox)
        If tb IsNot Nothing Then
            ' Double-clicking the memo box calls the page's fnCallPhraseDialog script with the
            ' box's client id.
            tb.Attributes.Add("ondblclick", "fnCallPhraseDialog(this.id);")
        End If

    End Sub

    ''' <summary>
    ''' List 1資料列綁定程式模組
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub DataList1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)

        Dim tb As TextBox

        tb = CType(e.Item.FindControl("TBdlAcvMoney"), TextBox)
        If tb IsNot Nothing Then
            ' MyParentIndex records the grid item index, so client script can find the parent row
            ' of the amount, number, plan and outlay controls. sender is the DataList1, whose
            ' NamingContainer is its DataGridItem.
            tb.Attributes.Add("MyParentIndex", CStr(CType(sender.NamingContainer, DataGridItem).ItemIndex()))
        End If

        Dim lb As Label
        lb = CType(e.Item.FindControl("LBdlNo"), Label)
        If lb IsNot Nothing Then
            lb.Attributes.Add("MyParentIndex", CStr(CType(sender.NamingContainer, DataGridItem).ItemIndex()))
        End If

        Dim ddl As DropDownList
        ddl = CType(e.Item.FindControl("DDLdlPlanName"), DropDownList)
        If ddl IsNot Nothing Then
            ddl.Attributes.Add("MyParentIndex", CStr(CType(sender.NamingContainer, DataGridItem).ItemIndex()))
        End If

        ddl = CType(e.Item.FindControl("DDLdlOulName"), DropDownList)
        If ddl IsNot Nothing Then
            ddl.Attributes.Add("MyParentIndex", CStr(CType(sender.NamingContainer, DataGridItem).ItemIndex()))
        End If

        Dim btnGBA As Button = CType(e.Item.FindControl("BtnGBA"), Button)
        If btnGBA IsNot Nothing Then
            ' CssClass holds "gridIndex:lineIndex", for example "2:0" for the first line of the
            ' third grid row. BtnGBA_Click parses it to find the clicked line.
            btnGBA.CssClass = CStr(CType(sender.NamingContainer, DataGridItem).ItemIndex()) & ":" & e.Item.ItemIndex()
        End If

    End Sub

    ''' <summary>
    ''' 新增List 1的Row列
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub BtnSplit_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The split button's CssClass is read as the grid-row index. parAddZeroData gives that row
        ' a new line even when its amount is zero; the line is prefilled with the uncovered amount
        ' only when the row's amount is positive.
        AddListRow(1, sender.cssclass, , True)

    End Sub
    Public Sub BtnGBA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Copies posted values into all three tables first, so the add or delete below works on
        ' current input and PreRender renders it.
        SaveGrid2Data()
        SaveList1Data()
        SaveList2Data()

        Dim dl1, dl2 As DataList
        Dim i, j As Integer
        ' With an empty CssClass, both indexes stay 0, which means the first line of the first
        ' grid row.
        If sender.CssClass <> "" Then
            i = sender.CssClass.Split(":")(0)
            j = sender.CssClass.Split(":")(1)
        End If


        dl1 = CType(DataGrid2.Items(i).FindControl("DataList1"), DataList)
        dl2 = CType(dl1.Items(j).FindControl("DataList2"), DataList)
        ' Button text "GBA" means the line has no GBA row yet; one is added only when DataList2 is
        ' empty. Any other text deletes the first GBA row matching the line's key, pay number and
        ' sub-number. BindList2Data resets the text at PreRender from the rebound list.
        If sender.text = "GBA" Then
            If dl2 Is Nothing OrElse dl2.Items.Count = 0 Then
                AddList2Row(i, j)
            End If
            sender.text = "刪除"
        Else
            Dim dg2lb3 As Label
            dg2lb3 = CType(DataGrid2.Items(i).FindControl("LBdgAcvNo"), Label)
            Dim strCtrlName() As String
            strCtrlName = (dg2lb3.ToolTip).Split(":")
            Dim strFilter As String = _
                             " acmYear = " & strCtrlName(0) & " And  acmNo =" & strCtrlName(1) & _
                         " And  acvNo =" & strCtrlName(2) & " And  acmNo1 =" & strCtrlName(3) & _
                         " And  acvNo1 =" & strCtrlName(4) & " And  acmNo2 =" & strCtrlName(5) & _
                         " And  acvNo2 =" & strCtrlName(6) & " And  acpPayNo = " & intCtrlPayNo & _
                         " And acvSubNo =  " & CType(dl1.Items(j).FindControl("LBdlNo"), Label).ToolTip.Split(":")(2)

            objList2DT.DefaultView.RowFilter = strFilter


            If objList2DT.DefaultView.Count > 0 Then objList2DT.DefaultView(0).Delete()
            sender.text = "GBA"

        End If

    End Sub

    Private Function GetSumVisaMoney() As Double
        Dim dg2tb1 As TextBox
        Dim dl1 As DataList
        Dim SumNum As Double = 0 '總金額
        Dim cb As CheckBox
        With DataGrid2
            For i As Integer = 0 To .Items.Count - 1

                dl1 = CType(.Items(i).FindControl("DataList1"), DataList)
                If dl1 IsNot Nothing Then
                    For j As Integer = 0 To dl1.Items.Count - 1

                        '刪除打勾就不加入合計
                        dg2tb1 = CType(dl1.Items(j).FindControl("TBdlAcvMoney"), TextBox)

                        cb = CType(dl1.Items(j).FindControl("CBdlDel"), CheckBox)
                        ' Uses the same keep rule as SaveList1Data; And binds tighter than OrElse,
                        ' so this reads blank, or box present and unchecked. A blank amount adds
                        ' 0.
                        If Trim(dg2tb1.Text) = "" OrElse cb IsNot Nothing AndAlso cb.Checked = False Then

                            dg2tb1 = CType(dl1.Items(j).FindControl("TBdlAcvMoney"), TextBox)
                            If dg2tb1 IsNot Nothing Then
                                SumNum += Val(Replace(dg2tb1.Text, ",", ""))
                            End If
                        End If
                    Next

                End If
            Next
            Return SumNum
        End With

    End Function
#End Region

#Region "List2 Function"

    ''' <summary>
    ''' List 2資料繫結程式模組
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadList2Data()

        Dim dg2lb3 As Label
        Dim dl1 As DataList
        Dim lbl1 As Label
        Dim strCtrlName() As String
        Dim strCtrlNum() As String
        Dim i, j As Integer

        With DataGrid2
            For j = 0 To .Items.Count - 1
                dg2lb3 = CType(.Items(j).FindControl("LBdgAcvNo"), Label)
                If dg2lb3 IsNot Nothing Then
                    strCtrlName = (dg2lb3.ToolTip).Split(":")
                    dl1 = CType(.Items(j).FindControl("DataList1"), DataList)
                    If dl1 IsNot Nothing Then
                        For i = 0 To dl1.Items.Count - 1
                            lbl1 = CType(dl1.Items(i).FindControl("LBdlNo"), Label)
                            If lbl1 IsNot Nothing Then
                                strCtrlNum = lbl1.ToolTip.Split(":")

                                ' Filters GBA rows by the grid key and the line's
                                ' "payYear:payNo:subNo" tooltip, then binds that line's DataList2.
                                ' BindList2Data filters again and reads DefaultView(j) by list
                                ' index, so both filters must select the same rows in the same
                                ' order.
                                objList2DT.DefaultView.RowFilter = " acmYear =" & strCtrlName(0) & " And acmNo=" & strCtrlName(1) &
                                         " And acvNo=" & strCtrlName(2) & " And acmNo1=" & strCtrlName(3) &
                                         " And acvNo1=" & strCtrlName(4) & " And acmNo2=" & strCtrlName(5) & " And acvNo2= " & strCtrlName(6) &
                                         " And acpPayYear=" & strCtrlNum(0) & " And acpPayNo =" & strCtrlNum(1) & " And acvSubNo=" & strCtrlNum(2)


                                Dim dlv3 As DataList
                                dlv3 = CType(dl1.Items(i).FindControl("DataList2"), DataList)
                                dlv3.DataSource = objList2DT.DefaultView
                                dlv3.DataBind()
                            End If
                        Next

                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' List 2資料繫結程式模組
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BindList2Data(Optional ByVal parGridIndex As Integer = -1)
        With DataGrid2

            Dim i, j, k As Integer
            Dim ddl2 As DropDownList
            Dim cb2 As CheckBox
            Dim objListItem As ListItem
            Dim bolTmp1 As Boolean = False
            Dim lbl As Label
            Dim strCtrlName() As String
            Dim strCtrlNm() As String
            Dim tmpDT As DataTable
            ' Date passed to the outlay lookup. The year part is intCtrlDefYear plus 1911, and
            ' month and day are not padded.
            Dim strNowDate As String = (intCtrlDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day

            Dim dl1 As DataList
            Dim dl2 As DataList

            ' The GBA controls are editable only in add and edit.
            If strWorkStatus = "add" OrElse strWorkStatus = "edit" Then
                bolTmp1 = True
            Else
                bolTmp1 = False
            End If

            For k = 0 To .Items.Count - 1
                dl1 = CType(DataGrid2.Items(k).FindControl("DataList1"), DataList)
                If dl1 IsNot Nothing Then
                    lbl = CType(DataGrid2.Items(k).FindControl("LBdgAcvNo"), Label)
                    strCtrlName = (lbl.ToolTip).Split(":")

                    For i = 0 To dl1.Items.Count - 1

                        lbl = CType(dl1.Items(i).FindControl("LBdlNo"), Label)
                        If lbl IsNot Nothing Then
                            strCtrlNm = (lbl.ToolTip).Split(":")


                            Dim strFilter As String = " acmYear = " & strCtrlName(0) & " And  acmNo =" & strCtrlName(1) & _
                                " And  acvNo =" & strCtrlName(2) & " And  acmNo1 =" & strCtrlName(3) & _
                                " And  acvNo1 =" & strCtrlName(4) & " And  acmNo2 =" & strCtrlName(5) & _
                                " And  acvNo2 =" & strCtrlName(6) & " And  acpPayYear =" & strCtrlNm(0) & _
                                " And  acpPayNo = " & intCtrlPayNo & " And  acvSubNo =" & strCtrlNm(2)

                            objList2DT.DefaultView.RowFilter = strFilter
                            dl2 = CType(dl1.Items(i).FindControl("DataList2"), DataList)
                            If dl2 IsNot Nothing Then
                                If dl2.Items.Count > 0 Then
                                    For j = 0 To dl2.Items.Count - 1
                                        ddl2 = CType(dl2.Items(j).FindControl("DDLdl2Kind"), DropDownList)
                                        If ddl2 IsNot Nothing Then
                                            If bolTmp1 Then
                                                tmpDT = BasicDataDT.GetAccKindDT()
                                                ' While editing, the list gets a leading item whose
                                                ' text says the GBA row follows the payment line's
                                                ' kind. The stored kind is then selected by FindIdx.
                                                ToolsFun.WebDDListFun.SetItems(ddl2, tmpDT, "同上述報支經資門")
                                                ddl2.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(ddl2.Items, objList2DT.DefaultView(j).Item("acvAccKind") & "")

                                            Else
                                                ' In read-only mode the list shows one item. When no
                                                ' name is stored, that item shows the same
                                                ' follow-the-line text.
                                                objListItem = New ListItem
                                                objListItem.Value = objList2DT.DefaultView(j)("acvAccKind") & ""
                                                objListItem.Text = IIf(objList2DT.DefaultView(j)("accKindName") & "" = "", "同上述報支經資門", objList2DT.DefaultView(j)("accKindName") & "")
                                                ddl2.Items.Clear()
                                                ddl2.Items.Add(objListItem)
                                            End If
                                            ddl2.Enabled = bolTmp1
                                        End If

                                        ddl2 = CType(dl2.Items(j).FindControl("DDLdl2bgtSource"), DropDownList)
                                        If ddl2 IsNot Nothing Then
                                            If bolTmp1 Then
                                                tmpDT = BasicDataDT.GetBgtSourceDT(Nothing, CStr(intCtrlDefYear), Nothing, Nothing, 1, Nothing, ":", Nothing, Nothing)
                                                ToolsFun.WebDDListFun.SetItems(ddl2, tmpDT, "同上述報支預算來源")
                                                ddl2.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(ddl2.Items, objList2DT.DefaultView(j)("acvBgtSourceCode") & "")

                                            Else
                                                objListItem = New ListItem
                                                objListItem.Value = objList2DT.DefaultView(j)("acvBgtSourceCode") & ""
                                                objListItem.Text = IIf(objList2DT.DefaultView(j)("OrgName") & "" = "", "同上述報支預算來源", objList2DT.DefaultView(j)("OrgName") & "")
                                                ddl2.Items.Clear()
                                                ddl2.Items.Add(objListItem)
                                            End If
                                            ddl2.Enabled = bolTmp1
                                        End If

                                        ddl2 = CType(dl2.Items(j).FindControl("DDLdl2Plan"), DropDownList)
                                        If ddl2 IsNot Nothing Then
                                            If bolTmp1 Then
                                                tmpDT = BasicDataDT.GetPlanDT("", intCtrlDefYear, Nothing, Nothing, "1", Nothing, ":", False, Nothing, Nothing, Nothing, "codPlanCode")
                                                ToolsFun.WebDDListFun.SetItems(ddl2, tmpDT, "同上述報支計畫")
                                                ddl2.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(ddl2.Items, objList2DT.DefaultView(j)("acvOutlayYear") & ":" & objList2DT.DefaultView(j)("acvPlanCode") & "")

                                            Else
                                                objListItem = New ListItem
                                                ' In read-only mode the plan value is "year:code"
                                                ' only when PlanName is present; otherwise it is
                                                ' empty.
                                                objListItem.Value = IIf(objList2DT.DefaultView(j)("PlanName") & "" = "", "", objList2DT.DefaultView(j)("acvOutlayYear") & ":" & objList2DT.DefaultView(j)("acvPlanCode") & "")

                                                objListItem.Text = IIf(objList2DT.DefaultView(j)("PlanName") & "" = "", "同上述報支計畫", objList2DT.DefaultView(j)("acvPlanCode") & " " & objList2DT.DefaultView(j)("PlanName"))
                                                ddl2.Items.Clear()
                                                ddl2.Items.Add(objListItem)
                                            End If
                                            ddl2.Enabled = bolTmp1
                                        End If

                                        ddl2 = CType(dl2.Items(j).FindControl("DDLdl2Oul"), DropDownList)
                                        If ddl2 IsNot Nothing Then
                                            Dim intOutlayComYear As Integer = 0
                                            Dim strOutlayCode1 As String = ""



                                            ' Reads the current outlay selection before the list
                                            ' is refilled, and passes its year and code to
                                            ' GetOutlayDT. A selection not in "year:code" form
                                            ' leaves year 0 and an empty code.
                                            Dim ddl1 As DropDownList = CType(dl2.Items(j).FindControl("DDLdl2Oul"), DropDownList)
                                            If ddl1 IsNot Nothing Then
                                                If ddl1.SelectedValue <> "" Then
                                                    Dim strCtrlName1 = ddl1.SelectedValue.Split(":")
                                                    If UBound(strCtrlName1) = 1 Then
                                                        intOutlayComYear = Val(strCtrlName1(0))
                                                        strOutlayCode1 = strCtrlName1(1)
                                                    End If
                                                End If
                                            End If


                                            If bolTmp1 Then

                                                tmpDT = DB.LSBAct.DAT.BasicData.GetOutlayDT(" Select DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                                                                                            intCtrlDefYear, strNowDate, strOutlayCode1, intOutlayComYear, Nothing, Nothing, 0, ":", True, Nothing, Nothing)
                                                ToolsFun.WebDDListFun.SetItems(ddl2, tmpDT, "同上述報支用途別", Nothing, False, False)
                                                ddl2 = CType(dl2.Items(j).FindControl("DDLdl2Oul"), DropDownList)

                                                ddl2.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(ddl2.Items, objList2DT.DefaultView(j)("acvOutlayYear") & ":" & objList2DT.DefaultView(j)("acvOutlayCode"))

                                            Else
                                                objListItem = New ListItem
                                                objListItem.Value = IIf(objList2DT.DefaultView(j)("OulName") & "" = "", "", objList2DT.DefaultView(j)("acvOutlayYear") & ":" & objList2DT.DefaultView(j)("acvOutlayCode") & "")

                                                objListItem.Text = IIf(objList2DT.DefaultView(j)("OulName") & "" = "", "同上述報支用途別", (objList2DT.DefaultView(j)("acvOutlayCode") & " ") & objList2DT.DefaultView(j)("OulName"))
                                                ddl2.Items.Clear()
                                                ddl2.Items.Add(objListItem)
                                            End If
                                            ddl2.Enabled = bolTmp1

                                        End If

                                        cb2 = CType(dl2.Items(j).FindControl("CBdl2PayKind"), CheckBox)
                                        If cb2 IsNot Nothing Then
                                            cb2.Checked = IIf((objList2DT.DefaultView(j)("acvPrePayFlag") & "") = "1", True, False)
                                            cb2.Enabled = bolTmp1
                                        End If

                                    Next

                                    ' The button text tells BtnGBA_Click what to do next: "刪除"
                                    ' (delete) when the line has GBA rows, and "GBA" when it has
                                    ' none.
                                    CType(dl1.Items(i).FindControl("BtnGBA"), Button).Text = "刪除"
                                Else
                                    CType(dl1.Items(i).FindControl("BtnGBA"), Button).Text = "GBA"
                                End If
                            End If
                        End If
                    Next
                End If
            Next

        End With
    End Sub

    ''' <summary>
    ''' List 2資料存檔程式模組
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveList2Data()

        Dim dl1, dl2 As DataList
        Dim lbl1 As Label
        Dim objDR As DataRow
        Dim strCtrlName() As String
        Dim i, j, a As Integer

        ' Rebuilds objList2DT from the nested lists. A GBA row is kept only if its plan or outlay
        ' selection is non-empty.
        objList2DT.Clear()
        With DataGrid2
            For i = 0 To .Items.Count - 1
                If CType(.Items(i).FindControl("DataList1"), DataList) IsNot Nothing Then

                    dl1 = CType(.Items(i).FindControl("DataList1"), DataList)
                    lbl1 = CType(.Items(i).FindControl("LBdgAcvNo"), Label)

                    strCtrlName = (lbl1.ToolTip).Split(":")

                    For j = 0 To dl1.Items.Count - 1
                        If CType(dl1.Items(j).FindControl("DataList2"), DataList) IsNot Nothing Then
                            dl2 = CType(dl1.Items(j).FindControl("DataList2"), DataList)
                            For a = 0 To dl2.Items.Count - 1

                                If Not CType(dl2.Items(a).FindControl("DDLdl2Plan"), DropDownList).SelectedValue = "" OrElse
                                    Not CType(dl2.Items(a).FindControl("DDLdl2Oul"), DropDownList).SelectedValue = "" Then

                                    With objList2DT

                                        objDR = .NewRow
                                        objDR.Item("acmYear") = strCtrlName(0)
                                        objDR.Item("acmNo") = strCtrlName(1)
                                        objDR.Item("acmNoPrv") = intCtrlAcmNoPrv
                                        objDR.Item("acvNo") = strCtrlName(2)
                                        objDR.Item("acmNo1") = strCtrlName(3)
                                        objDR.Item("acvNo1") = strCtrlName(4)
                                        objDR.Item("acmNo2") = strCtrlName(5)
                                        objDR.Item("acvNo2") = strCtrlName(6)
                                        ' acpPayYear takes intCtrlDefYear, as AddList2Row does and
                                        ' as the GBA queries expect.
                                        objDR.Item("acpPayYear") = intCtrlDefYear
                                        objDR.Item("acpPayNo") = intCtrlPayNo


                                        ' The sub-number is taken from the line's LBdlNo tooltip,
                                        ' as in AddList2Row.
                                        objDR.Item("acvSubNo") = CType(dl1.Items(j).FindControl("LBdlNo"), Label).ToolTip.Split(":")(2)

                                        If CType(dl2.Items(a).FindControl("DDLdl2Plan"), DropDownList) IsNot Nothing Then
                                            If Not CType(dl2.Items(a).FindControl("DDLdl2Plan"), DropDownList).SelectedValue = "" Then

                                                '與上述報支計畫相同時不另存，沿用原預設值
                                                If CType(dl2.Items(a).FindControl("DDLdl2Plan"), DropDownList).SelectedValue <> CType(DataGrid2.Items(i).FindControl("TBdgPlanName"), TextBox).ToolTip Then
                                                    objDR.Item("acvOutlayYear") = CType(dl2.Items(a).FindControl("DDLdl2Plan"), DropDownList).SelectedValue.Split(":")(0)
                                                    objDR.Item("acvPlanCode") = CType(dl2.Items(a).FindControl("DDLdl2Plan"), DropDownList).SelectedValue.Split(":")(1)
                                                Else
                                                    objDR.Item("acvOutlayYear") = DBNull.Value
                                                    objDR.Item("acvPlanCode") = DBNull.Value
                                                End If
                                            Else
                                                objDR.Item("acvOutlayYear") = DBNull.Value
                                                objDR.Item("acvPlanCode") = DBNull.Value
                                            End If
                                        End If

                                        If CType(dl2.Items(a).FindControl("DDLdl2Oul"), DropDownList) IsNot Nothing Then
                                            If Not CType(dl2.Items(a).FindControl("DDLdl2Oul"), DropDownList).SelectedValue = "" Then

                                                ' The outlay selection's year replaces any plan year
                                                ' written above.
                                                objDR.Item("acvOutlayYear") = CType(dl2.Items(a).FindControl("DDLdl2Oul"), DropDownList).SelectedValue.Split(":")(0)
                                                objDR.Item("acvOutlayCode") = CType(dl2.Items(a).FindControl("DDLdl2Oul"), DropDownList).SelectedValue.Split(":")(1)
                                            End If
                                        End If

                                        If CType(dl2.Items(a).FindControl("DDLdl2Kind"), DropDownList) IsNot Nothing Then
                                            If Not CType(dl2.Items(a).FindControl("DDLdl2Kind"), DropDownList).SelectedValue = "" Then
                                                objDR.Item("acvAccKind") = CType(dl2.Items(a).FindControl("DDLdl2Kind"), DropDownList).SelectedValue
                                            End If
                                        End If

                                        If CType(dl2.Items(a).FindControl("DDLdl2bgtSource"), DropDownList) IsNot Nothing Then
                                            If Not CType(dl2.Items(a).FindControl("DDLdl2bgtSource"), DropDownList).SelectedValue = "" Then
                                                objDR.Item("acvBgtSourceCode") = CType(dl2.Items(a).FindControl("DDLdl2bgtSource"), DropDownList).SelectedValue
                                            End If
                                        End If


                                        If CType(dl2.Items(a).FindControl("CBdl2PayKind"), CheckBox) IsNot Nothing Then
                                            ' The checkbox becomes the row's acvPrePayFlag as "1"
                                            ' or "0".
                                            objDR.Item("acvPrePayFlag") = If(CType(dl2.Items(a).FindControl("CBdl2PayKind"), CheckBox).Checked, "1", "0")
                                        End If
                                        .Rows.Add(objDR)
                                    End With
                                End If

                            Next

                        End If

                    Next
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' 新增List 2的Row列
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddList2Row(Optional ByVal parGridIndex As Integer = -1, Optional ByVal parListIndex As Integer = -1,
                               Optional ByVal parQty As Integer = 1, Optional ByVal parCopyFlag As Boolean = False)
        Dim objDR As DataRow
        Dim dg2lb3 As Label
        Dim strCtrlName() As String
        Dim dl1 As DataList
        Dim i, j, x As Integer

        With DataGrid2
            ' Same index-redirect pattern as AddListRow: parGridIndex and parListIndex pick one
            ' grid row and one line, and each Exit For stops after it. New rows carry only keys,
            ' and the user chooses the other fields.
            For i = 0 To .Items.Count - 1
                If parGridIndex > -1 Then
                    i = parGridIndex
                End If
                If CType(.Items(i).FindControl("DataList1"), DataList) IsNot Nothing Then
                    dl1 = CType(.Items(i).FindControl("DataList1"), DataList)
                    dg2lb3 = CType(.Items(i).FindControl("LBdgAcvNo"), Label)
                    strCtrlName = (dg2lb3.ToolTip).Split(":")
                    For j = 0 To dl1.Items.Count - 1
                        If parListIndex > -1 Then
                            j = parListIndex
                        End If
                        If CType(dl1.Items(j).FindControl("DataList2"), DataList) IsNot Nothing Then
                            For x = 1 To parQty

                                objDR = objList2DT.NewRow

                                objDR.Item("acmYear") = strCtrlName(0)
                                objDR.Item("acmNo") = strCtrlName(1)
                                objDR.Item("acmNoPrv") = intCtrlAcmNoPrv
                                objDR.Item("acvNo") = strCtrlName(2)
                                objDR.Item("acmNo1") = strCtrlName(3)
                                objDR.Item("acvNo1") = strCtrlName(4)
                                objDR.Item("acmNo2") = strCtrlName(5)
                                objDR.Item("acvNo2") = strCtrlName(6)
                                objDR.Item("acpPayYear") = intCtrlDefYear
                                objDR.Item("acpPayNo") = intCtrlPayNo
                                ' The line's sub-number comes from its LBdlNo tooltip, which ties
                                ' the GBA row to that line.
                                objDR.Item("acvSubNo") = CType(dl1.Items(j).FindControl("LBdlNo"), Label).ToolTip.Split(":")(2)
                                objList2DT.Rows.Add(objDR)
                            Next
                        End If
                        If parListIndex > -1 Then
                            Exit For
                        End If
                    Next
                End If
                If parGridIndex > -1 Then
                    Exit For
                End If
            Next

        End With

    End Sub
#End Region

#Region "Convert DateMemo to Num"
    ''' <summary>
    ''' Shared events: handlers attach to the class, not to one control, and are raised from every
    ''' instance. Callers read strDateMemoTxt (number to date) or strDateMemoNum (date to number)
    ''' right after raising.
    ''' </summary>
    Public Shared Event ConvertDateMemoNumToDate(ByVal parDateMemo As String)

    Public Shared Event ConvertDateMemoDateToNum(ByVal parDateMemo As String)

#End Region

#Region "Update Date"
    ''' <summary>
    ''' 檢查所有輸入條件，主要是拆分全年度不得為負數
    ''' </summary>
    ''' <returns>成功:"OK"，失敗顯示錯誤訊息</returns>
    ''' <remarks></remarks>
    Private Function CheckAllInputData(Optional ByVal parTrans As SqlTransaction = Nothing) As Object

        ' The function returns Object holding "OK", or messages joined by newlines and numbered by
        ' grid row.
        Dim strReturn As String
        Dim dl1 As DataList
        Dim dbTmp2, dbTmp4 As Double
        Dim tmpK, i As Integer

        strReturn = ""

        With DataGrid2

            ' A connection is opened only when no transaction is given, and closed at the end.
            ' With parTrans, the caller's connection is borrowed and left open.
            Dim bolConnOpened As Boolean = False
            Dim objConn As SqlConnection
            If parTrans Is Nothing Then
                objConn = MsDbFun.NewConn()
                objConn.Open()
                bolConnOpened = True
            Else
                objConn = parTrans.Connection
            End If

            Dim lblCtrl As Label
            Dim aryTmp1() As String
            Dim aryTmp2() As String
            Dim objlbl As Label = Nothing

            For tmpK = 0 To .Items.Count - 1

                lblCtrl = CType(DataGrid2.Items(tmpK).FindControl("LBdgAcvNo"), Label)
                aryTmp1 = (lblCtrl.ToolTip).Split(":")

                dl1 = CType(.Items(tmpK).FindControl("DataList1"), DataList)
                dbTmp4 = Val(Replace(CType(.Items(tmpK).FindControl("TBdgAcvMoney"), TextBox).Text, ",", ""))
                dbTmp2 = 0

                With dl1
                    For i = 0 To dl1.Items.Count - 1
                        ' objlbl keeps the last line's LBdlNo, so that the last line can be marked
                        ' final on an exact match.
                        If i = dl1.Items.Count - 1 Then
                            objlbl = CType(dl1.Items(i).FindControl("LBdlNo"), Label)
                        End If

                        ' Sums the typed line amounts straight from the boxes, so lines ticked for
                        ' deletion are counted here too.
                        dbTmp2 += Val(Replace(CType(dl1.Items(i).FindControl("TBdlAcvMoney"), TextBox).Text, ",", ""))

                    Next
                End With
                '資料調整數
                Dim dbtmp10 As Double
                dbtmp10 = 0
                Dim txtbox1 As TextBox = CType(.Items(tmpK).FindControl("TBdgAdjustMoney"), TextBox)
                If txtbox1 IsNot Nothing Then
                    dbtmp10 = Val(Replace(txtbox1.Text, ",", ""))
                End If

                ' A negative adjustment adds an error message but is still counted in the total
                ' below.
                If dbtmp10 < 0 Then
                    If strReturn <> "" Then strReturn &= vbCrLf
                    strReturn &= "第" & (tmpK + 1) & "筆調整數不得為負數。"
                End If
                dbTmp2 += dbtmp10


                If dbTmp2 > dbTmp4 Then
                    If strReturn <> "" Then strReturn &= vbCrLf
                    strReturn &= "第" & (tmpK + 1) & "筆預算超出原動支剩餘金額。"
                End If
                ' An exact match closes the row. SaveList1Data has already read CBdgClose, so
                ' ticking it here does not reach the table. The update of the last line in
                ' objList1DT is what carries acvFinalKind "1" and the time into UpdateAddData.
                If dbTmp2 = dbTmp4 Then

                    CType(.Items(tmpK).FindControl("CBdgClose"), CheckBox).Checked = True
                    Dim strFilter As String

                    ' The filter uses intCtrlDefYear as the pay year and adds the last line's
                    ' sub-number when one is known.
                    strFilter = " acmYear=" & aryTmp1(0) & " And acmNo=" & aryTmp1(1) & " And acvNo= " & aryTmp1(2) &
                                        " And acmNo1=" & aryTmp1(3) & " And acvNo1=" & aryTmp1(4) &
                                        " And acmNo2=" & aryTmp1(5) & " And acvNo2=" & aryTmp1(6) &
                                        " And acpPayYear=" & intCtrlDefYear & " And acpPayNo=" & intCtrlPayNo
                    If objlbl IsNot Nothing Then
                        aryTmp2 = objlbl.ToolTip.Split(":")
                        strFilter &= " And acvSubNo=" & aryTmp2(2)
                    End If
                    objList1DT.DefaultView.RowFilter = strFilter
                    If objList1DT.DefaultView.Count > 0 Then
                        objList1DT.DefaultView(0).Item("acvFinalKind") = "1"
                        objList1DT.DefaultView(0).Item("acvFinalDate") = Format(Now, "yyyy/MM/dd HH:mm:ss")
                    End If

                End If
            Next

            If bolConnOpened Then MsDbFun.CloseConn(objConn)
        End With
        If strReturn & "" = "" Then strReturn = "OK"
        CheckAllInputData = strReturn

    End Function


    ''' <summary>
    ''' 將資料新增至payVisa與PayVisaGBA
    ''' </summary>
    ''' <param name="parTrans"></param>
    ''' <remarks></remarks>
    Private Function UpdateAddData(Optional ByVal parTrans As SqlTransaction = Nothing) As String

        Dim objConn As SqlConnection
        Dim objTrans As SqlTransaction

        ' Owns a connection and transaction only when none is passed, and then commits, rolls back
        ' and disposes them itself. With parTrans it neither commits nor closes, and failures go
        ' to the caller.
        If parTrans Is Nothing Then
            '開啟連線
            objConn = MsDbFun.NewConn()
            objConn.Open()
            '開啟transaction
            objTrans = objConn.BeginTransaction()
        Else
            objTrans = parTrans
            objConn = parTrans.Connection
        End If

        Dim sqlCm As SqlCommand = objConn.CreateCommand

        sqlCm.CommandType = CommandType.Text
        sqlCm.Connection = objConn
        sqlCm.Transaction = objTrans

        Try

            Dim i As Integer

            With objList1DT
                For i = 0 To .Rows.Count - 1

                    ' Lines left blank (DBNull from SaveList1Data) are inserted only when they
                    ' carry a positive adjustment.
                    If (.Rows(i).Item("acvMoney") IsNot DBNull.Value) OrElse (Val(.Rows(i).Item("acvAdjustMoney") & "")) > 0 Then  '本次付款金額可為零 或 本次付款金額為零，調整數大於零

                        ' The handler converts the line's memo into strDateMemoTxt. That value is
                        ' passed to the insert and cleared afterwards.
                        RaiseEvent ConvertDateMemoNumToDate(objList1DT.Rows(i).Item("acvDateMemo") & "")

                        If strCtrlDefAcvShouldPayFlag & "" = "1" Then
                            objList1DT.Rows(i).Item("acvPrePayFlag") = "1"
                        End If

                        ' acmNoPrv falls back to acmNo when it is 0 or blank. The other fields
                        ' pass through & "" or Val, so DBNull becomes an empty string or 0.
                        BasePayMDL.InsertActPayVisaData(objList1DT.Rows(i).Item("acmYear"), objList1DT.Rows(i).Item("acmNo"),
                                                        objList1DT.Rows(i).Item("acpPayYear"), objList1DT.Rows(i).Item("acpPayNo"),
                                                        .Rows(i).Item("acvNo"), .Rows(i).Item("acmNo1"),
                                                        .Rows(i).Item("acvNo1"), .Rows(i).Item("acmNo2"),
                                                        .Rows(i).Item("acvNo2"), .Rows(i).Item("acvSubNo"),
                                                        IIf(Val(.Rows(i).Item("acmNoPrv") & "") = 0, .Rows(i).Item("acmNo"), .Rows(i).Item("acmNoPrv")),
                                                        .Rows(i).Item("acvPlanCode") & "", Val(.Rows(i).Item("acvOutlayYear") & ""), .Rows(i).Item("acvOutlayCode") & "",
                                                        .Rows(i).Item("acvBgtSourceCode") & "", .Rows(i).Item("acvAccKind") & "", .Rows(i).Item("acvBizCode") & "",
                                                        .Rows(i).Item("acvPrePayFlag") & "", Val(.Rows(i).Item("acvVisaMoney") & ""), Val(.Rows(i).Item("acvMoney") & ""),
                                                        strDateMemoTxt, .Rows(i).Item("acvMemo") & "", .Rows(i).Item("acvFinalKind") & "",
                                                        .Rows(i).Item("acvFinalDate") & "", Val(.Rows(i).Item("acvAdjustMoney") & ""),
                                                        .Rows(i).Item("acvTranID") & "",
                                                        .Rows(i).Item("acvTranBNo") & "", .Rows(i).Item("acvTranDTime") & "", .Rows(i).Item("acvTranUser") & "", .Rows(i).Item("acvExchNo") & "",
                                                        Val(.Rows(i).Item("acvPassMoney") & ""), Val(.Rows(i).Item("acvPassAdjustMoney") & ""), .Rows(i).Item("inspect") & "",
                                                        sqlCm, objTrans, Nothing, Nothing,
                                                        .Rows(i).Item("acvCostKind") & "", .Rows(i).Item("acvBgtDepCode") & "", Nothing, Nothing,
                                                        .Rows(i).Item("FK_VisaNo") & "", .Rows(i).Item("FK_DetailNo") & "", .Rows(i).Item("acvShouldPayFlag") & "")

                        strDateMemoTxt = ""
                    End If
                Next

            End With

            ' GBA rows are inserted after all lines, on the same transaction.
            With objList2DT
                For i = 0 To .Rows.Count - 1
                    BasePayMDL.InsertPayVisaGBA(objList2DT.Rows(i).Item("acmYear"), objList2DT.Rows(i).Item("acmNo"),
                                               objList2DT.Rows(i).Item("acpPayYear"), objList2DT.Rows(i).Item("acpPayNo"),
                                               .Rows(i).Item("acvNo"), .Rows(i).Item("acmNo1"),
                                               .Rows(i).Item("acvNo1"), .Rows(i).Item("acmNo2"),
                                               .Rows(i).Item("acvNo2"), .Rows(i).Item("acvSubNo"),
                                               .Rows(i).Item("acvPlanCode") & "",
                                               Val(.Rows(i).Item("acvOutlayYear") & ""), .Rows(i).Item("acvOutlayCode") & "",
                                               .Rows(i).Item("acvBgtSourceCode") & "",
                                               .Rows(i).Item("acvAccKind") & "", .Rows(i).Item("acvPrePayFlag") & "",
                                               .Rows(i).Item("acmNoPrv"),
                                               Nothing, objTrans, Nothing)
                Next

            End With

            If parTrans Is Nothing Then
                objTrans.Commit()
            End If
            ' "Y" is returned after every insert has succeeded. The Catch replaces it with "N"
            ' only when the transaction was owned here.
            UpdateAddData = "Y"

        Catch ex As Exception
            If parTrans Is Nothing Then
                objTrans.Rollback()
                WebMsgFun.Show(ex.Message)
                UpdateAddData = "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                sqlCm.Dispose()
                objConn.Close()
                objConn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' 刪除payVisa與PayVisaGBA的資料
    ''' </summary>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <remarks></remarks>
    Private Function UpdateDeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing,
                                      Optional ByVal parTrans As SqlTransaction = Nothing) As String

        Dim objConn As SqlConnection
        Dim objTrans As SqlTransaction

        If parTrans Is Nothing Then
            '開啟連線
            objConn = MsDbFun.NewConn()
            objConn.Open()
            '開啟transaction
            objTrans = objConn.BeginTransaction()
        Else
            objTrans = parTrans
            objConn = parTrans.Connection
        End If

        Dim sqlCm As SqlCommand = objConn.CreateCommand

        sqlCm.CommandType = CommandType.Text
        sqlCm.Connection = objConn
        sqlCm.Transaction = objTrans

        Try


            ' Deletes this payment's line rows and GBA rows by the control's key fields. The GBA
            ' delete passes intCtrlDefYear as the pay year, matching what SaveList2Data stamps.
            BasePayMDL.DeleteActPayVisaData(intCtrlDefYear, intCtrlAcmNo, intCtrlPayYear, intCtrlPayNo, intCtrlAcmNo1, 0, 0, sqlCm, objTrans, Nothing)

            BasePayMDL.DeletePayVisaGBA(intCtrlDefYear, intCtrlAcmNo, intCtrlDefYear, intCtrlPayNo, intCtrlAcmNo1, 0, 0, -1, -1, -1, Nothing, objTrans, Nothing)

            If parTrans Is Nothing Then
                objTrans.Commit()
            End If
            UpdateDeleteData = "Y"

        Catch ex As Exception
            If parTrans Is Nothing Then
                objTrans.Rollback()
                WebMsgFun.Show(ex.Message)
                UpdateDeleteData = "N"
                ' Exit Function still runs the Finally block, so owned resources are disposed.
                Exit Function
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                sqlCm.Dispose()
                objConn.Close()
                objConn.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' 將修改的資料儲存至payVisa與PayVisaGBA
    ''' </summary>
    ''' <param name="parTrans"></param>
    ''' <remarks></remarks>
    Private Function UpdateEditData(Optional ByVal parTrans As SqlTransaction = Nothing) As String

        '開啟連線
        Dim objConn As SqlConnection
        Dim objTrans As SqlTransaction

        If parTrans Is Nothing Then
            '開啟連線
            objConn = MsDbFun.NewConn()
            objConn.Open()
            '開啟transaction
            objTrans = objConn.BeginTransaction()
        Else
            objTrans = parTrans
            objConn = parTrans.Connection
        End If

        Dim sqlCm As SqlCommand = objConn.CreateCommand

        sqlCm.CommandType = CommandType.Text
        sqlCm.Connection = objConn
        sqlCm.Transaction = objTrans

        Try

            ' An edit is a delete followed by a re-insert in one transaction. Both calls get
            ' objTrans, so neither commits, and a failure in either rethrows here to be rolled
            ' back, or rethrown when the caller owns the transaction. Their "Y" or "N" results are
            ' not checked.
            UpdateDeleteData(, objTrans)
            UpdateAddData(objTrans)

            If parTrans Is Nothing Then
                objTrans.Commit()
            End If
            UpdateEditData = "Y"

        Catch ex As Exception
            If parTrans Is Nothing Then
                objTrans.Rollback()
                WebMsgFun.Show(ex.Message)
                UpdateEditData = "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                sqlCm.Dispose()
                objConn.Close()
                objConn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' acvDateMemo holds a comma-separated list. parAcvNo gets the 1-based position of the last grid
    ''' row listing parDateMemo and parAcvSubNo the date's position in that row's list; both stay
    ''' unchanged when none does. The function returns no value of its own.
    ''' </summary>
    Function GetPayVisaDataNo(ByVal parDateMemo As String, ByRef parAcvNo As Integer, ByRef parAcvSubNo As Integer)
        Dim i, j As Integer
        Dim aryVisaDate() As String
        With objGrid2DT
            For i = 0 To .Rows.Count - 1
                ' Example: if the second row's memo is "a, b" and parDateMemo is "b", parAcvNo
                ' becomes 2 and parAcvSubNo becomes 2. A match in a later row would replace both.
                aryVisaDate = Trim(.Rows(i).Item("acvDateMemo") & "").Split(",")
                For j = 0 To UBound(aryVisaDate)
                    If Trim(aryVisaDate(j)) = Trim(parDateMemo) Then
                        parAcvNo = i + 1
                        parAcvSubNo = j + 1

                    End If

                Next

            Next

        End With
    End Function
#End Region

End Class
