<%@ Page AutoEventWireup="false" Inherits="UI.ActProdApply.Web._Default" %>
<%@ Register TagPrefix="uc" TagName="Visa" Src="~/Visa.ascx" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>經費支用明細</title></head>
<body>
<form id="form1" runat="server">
    <div>
        <asp:Button ID="BtnAdd" runat="server" Text="新增" />
        <asp:Button ID="BtnEdit" runat="server" Text="修改" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:Button ID="BtnCancel" runat="server" Text="取消" />
        <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
    </div>
    <uc:Visa ID="UCVisa" runat="server" />
    <div>
        合計 <asp:Label ID="LblTotal" runat="server" />
        筆數 <asp:Label ID="LblCnt" runat="server" />
        預算單位 <asp:Label ID="LblDep" runat="server" />
    </div>
    <div>
        <asp:TextBox ID="TBMoney" runat="server" /> <asp:Button ID="BtnSetMoney" runat="server" Text="設定金額" />
        <asp:TextBox ID="TBDep" runat="server" /> <asp:Button ID="BtnSetDep" runat="server" Text="設定單位" />
        <asp:Button ID="BtnClearOul" runat="server" Text="清除用途別暫存" />
    </div>
</form>
</body>
</html>
