<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="UI.Act.UC.PayVisaExample" %>
<%@ Register TagPrefix="uc" TagName="PayVisa" Src="UCPayVisa.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>付款拆分</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Button ID="BtnAdd" runat="server" Text="新增" />
        <asp:Button ID="BtnEdit" runat="server" Text="修改" />
        <asp:Button ID="BtnSave" runat="server" Text="儲存" />
        <asp:Button ID="BtnCancel" runat="server" Text="取消" />
        <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
        <asp:Label ID="LBMsg" runat="server" ForeColor="Red" EnableViewState="false" />
        <uc:PayVisa ID="UC1" runat="server" />
        <p>
            本次付款合計 <asp:Label ID="LBVisaMoney" runat="server" />
            業務科室 <asp:Label ID="LBBgtDep" runat="server" />
        </p>
        <p>
            匯入付款號 <asp:TextBox ID="TBImportPayNo" runat="server" Columns="4" /><asp:Button ID="BtnImport" runat="server" Text="匯入" />
            第一筆金額 <asp:TextBox ID="TBSetMoney" runat="server" Columns="8" /><asp:Button ID="BtnSetMoney" runat="server" Text="設定" />
            日期 <asp:TextBox ID="TBFindDate" runat="server" Columns="10" /><asp:Button ID="BtnFind" runat="server" Text="查詢" />
            <asp:Label ID="LBFind" runat="server" />
        </p>
    </form>
</body>
</html>
