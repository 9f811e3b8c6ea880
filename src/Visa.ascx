<%@ Control AutoEventWireup="false" Inherits="UI.ActProdApply.Web.UCActVisa" %>
<div>
    預算單位 <asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DDLBgtDep_SelectedIndexChanged" />
    <asp:CheckBox ID="CBOtherBgtDep" runat="server" AutoPostBack="true" Text="其他單位" Enabled="false" />
    新增 <asp:TextBox ID="TBQty" runat="server" Columns="2" Enabled="false" /> 列
    <asp:CheckBox ID="CBCopy" runat="server" Text="複製" Enabled="false" />
    <asp:Button ID="BtnAddRow" runat="server" Text="新增列" Enabled="false" />
    <asp:Button ID="Btn1" runat="server" Text="重新整理" Enabled="false" />
    <input type="hidden" id="savescrollpos" runat="server" />
</div>
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="false">
    <Columns>
        <asp:TemplateColumn HeaderText="序號">
            <ItemTemplate>
                <asp:Label ID="LBdgAcvNo" runat="server" Text='<%# Eval("acvNo") %>' />
                <asp:CheckBox ID="CBdgDel" runat="server" Text="刪除" />
                <asp:CheckBox ID="CBNextYearFlag" runat="server" Text="次年" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="預算年月">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAcvBgtYear" runat="server" Columns="4" />
                <asp:TextBox ID="TBdgAcvBgtMonth" runat="server" Columns="2" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="經資門">
            <ItemTemplate><asp:DropDownList ID="DDLdgKind" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="預算來源">
            <ItemTemplate>
                <asp:DropDownList ID="DDLdgbgtSource" runat="server" AutoPostBack="true" />
                <asp:Label ID="LBAcvBgtSourTitle" runat="server" Text="次數" />
                <asp:TextBox ID="TBAcvBgtSourCnt" runat="server" Columns="2" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="預算單位">
            <ItemTemplate><asp:DropDownList ID="DDLdgBgtDepCode" runat="server" AutoPostBack="true" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="業務">
            <ItemTemplate><asp:DropDownList ID="DDLdgBiz" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="計畫類別">
            <ItemTemplate><asp:DropDownList ID="DDLdgPlanCate" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="計畫">
            <ItemTemplate><asp:DropDownList ID="DDLdgPlan" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="用途別">
            <ItemTemplate><asp:DropDownList ID="DDLdgOul" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="金額">
            <ItemTemplate><asp:TextBox ID="TBdgAcvMoney" runat="server" Columns="10" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="摘要">
            <ItemTemplate><asp:TextBox ID="TBdgAcvMemo" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="預付">
            <ItemTemplate><asp:CheckBox ID="CBdgPrePay" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="驗收">
            <ItemTemplate><asp:CheckBox ID="CBdginspect" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
