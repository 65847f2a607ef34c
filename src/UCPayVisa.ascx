<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="UCPayVisa.ascx.vb" Inherits="UI.Act.UC.UCPayVisa" %>
<script type="text/javascript">
    // Ticking a grid row's close box fills its adjustment with the amount not yet split: the
    // row's amount less its lines (the TBdlAcvMoney boxes whose MyParentIndex is the row index).
    function GetAutoAdjMoney(cb, rowIndex) {
        var adj = document.getElementById(cb.id.replace('CBdgClose', 'TBdgAdjustMoney'));
        if (!cb.checked) { adj.value = '0'; return; }
        var num = function (s) { return parseFloat(String(s).replace(/,/g, '')) || 0; };
        var left = num(document.getElementById(cb.id.replace('CBdgClose', 'TBdgAcvMoney')).value);
        var boxes = document.getElementsByTagName('input');
        for (var i = 0; i < boxes.length; i++) {
            if (boxes[i].getAttribute('MyParentIndex') == String(rowIndex) && boxes[i].id.indexOf('TBdlAcvMoney') >= 0) left -= num(boxes[i].value);
        }
        adj.value = Math.round(left * 100) / 100;
    }
    // The phrase dialog: the phrase typed is added to the memo box.
    function fnCallPhraseDialog(id) {
        var box = document.getElementById(id);
        var phrase = window.prompt('請輸入片語', '');
        if (phrase) box.value += phrase;
    }
</script>
<input type="hidden" id="savescrollpos" runat="server" />
業務科室 <asp:DropDownList ID="DDLBgtDep" runat="server" />
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False">
    <Columns>
        <asp:TemplateColumn HeaderText="請示項次/預算年月">
            <ItemTemplate>
                <asp:Label ID="LBdgAcvNo" runat="server" Text='<%# Eval("acvNo") %>' />
                <asp:TextBox ID="TBdgBgtYear" runat="server" Columns="3" />/<asp:TextBox ID="TBdgBgtMonth" runat="server" Columns="2" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="收支科目/預算來源/業務辦理機關/業務單位別">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAccKindName" runat="server" /><asp:TextBox ID="TBdgBgtSourName" runat="server" />
                <asp:TextBox ID="TBdgBgtDepName" runat="server" /><asp:TextBox ID="TBdgBizName" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="報支計畫/用途別">
            <ItemTemplate>
                <asp:TextBox ID="TBdgPlanName" runat="server" /><asp:TextBox ID="TBdgOulName" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="剩餘拆分金額/日期備註/備註/預算科目">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAcvMoney" runat="server" Columns="10" /><asp:TextBox ID="TBacvDateMemo" runat="server" />
                <asp:TextBox ID="TBdgAcvMemo" runat="server" /><asp:TextBox ID="TBdgAcvCostKind" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="訂金/應付帳戶/驗收人員/調整數/結案">
            <ItemTemplate>
                <asp:CheckBox ID="CBdgPrePayFlag" runat="server" Text="訂金" /><asp:CheckBox ID="CBdgShouldPayFlag" runat="server" Text="應付帳戶" />
                <asp:TextBox ID="TBdgInspectName" runat="server" Columns="8" /><asp:HiddenField ID="TBdgInspect" runat="server" />
                <asp:TextBox ID="TBdgAdjustMoney" runat="server" Columns="8" /><asp:CheckBox ID="CBdgClose" runat="server" Text="結案" />
                <asp:Button ID="BtnSplit" runat="server" Text="拆分" OnClick="BtnSplit_Click" CssClass='<%# Container.ItemIndex %>' />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn>
            <HeaderTemplate>本次付款 <asp:Label ID="LBPKDetailNoTitle" runat="server" Text="支付明細編號" /></HeaderTemplate>
            <ItemTemplate>
                <asp:DataList ID="DataList1" runat="server" OnItemCreated="DataList1_ItemCreated" OnItemDataBound="DataList1_ItemDataBound">
                    <ItemTemplate>
                        <asp:Label ID="LBdlNo" runat="server" Text='<%# Eval("acvSubNo") %>' />
                        <asp:Image ID="IMdlacvExchNo" runat="server" AlternateText="傳票" />
                        <asp:Label ID="LBdlPKDetailNo" runat="server" Visible="False" />
                        <asp:DropDownList ID="DDLdlAccKind" runat="server" /><asp:DropDownList ID="DDLdlBgtSour" runat="server" />
                        <asp:DropDownList ID="DDLdlBgtDepName" runat="server" /><asp:DropDownList ID="DDLdlBizName" runat="server" />
                        <asp:DropDownList ID="DDLdlPlanName" runat="server" /><asp:DropDownList ID="DDLdlOulName" runat="server" />
                        <asp:DropDownList ID="DDLdlInspect" runat="server" />
                        本次付款金額 <asp:TextBox ID="TBdlAcvMoney" runat="server" Columns="10" />
                        備註 <asp:TextBox ID="TBdlAcvMemo" runat="server" />
                        <asp:DropDownList ID="DDLdlAcvCostKind" runat="server" />
                        <asp:CheckBox ID="CBdlPrePayFlag" runat="server" Text="訂金" /><asp:CheckBox ID="CBdlShouldPayFlag" runat="server" Text="應付帳戶" />
                        <asp:CheckBox ID="CBdlDel" runat="server" Text="刪除" />
                        <asp:Label ID="LBdlExchNo" runat="server" /><asp:Label ID="LBdlTranID" runat="server" /><asp:Label ID="LBdlTranBNo" runat="server" />
                        <asp:Label ID="LBdlTranDTime" runat="server" /><asp:Label ID="LBdlTranUser" runat="server" />
                        <asp:Label ID="LBdlVisaNo" runat="server" /><asp:Label ID="LBdlDetailNo" runat="server" />
                        <asp:Button ID="BtnGBA" runat="server" Text="GBA" OnClick="BtnGBA_Click" />
                        <asp:DataList ID="DataList2" runat="server">
                            <ItemTemplate>
                                <asp:DropDownList ID="DDLdl2Kind" runat="server" /><asp:DropDownList ID="DDLdl2bgtSource" runat="server" />
                                <asp:DropDownList ID="DDLdl2Plan" runat="server" /><asp:DropDownList ID="DDLdl2Oul" runat="server" />
                                <asp:CheckBox ID="CBdl2PayKind" runat="server" Text="訂金" />
                            </ItemTemplate>
                        </asp:DataList>
                    </ItemTemplate>
                </asp:DataList>
            </ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
