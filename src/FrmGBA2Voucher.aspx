<%@ Page AutoEventWireup="false" Inherits="UI.Voucher.Web.FrmGBA2Voucher" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>付款憑證明細(匯款)</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server" Text="團體合計 報支：" /><asp:Label ID="LBPayTotal" runat="server" />
        轉正：<asp:Label ID="LBOffsetTotal" runat="server" />
        繳回：<asp:Label ID="LBPayBackTotal" runat="server" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <%-- BtnSave reads cell 2 and cells 14 to 24 by position, and ItemDataBound turns cell 1 into a ROC date. --%>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="20" CellPadding="2">
            <PagerStyle Mode="NumericPages" />
            <Columns>
                <asp:BoundColumn DataField="acmWordNum" HeaderText="報帳號碼" />
                <asp:BoundColumn DataField="acmMarkDate" HeaderText="製票日" />
                <asp:BoundColumn DataField="acmYear" HeaderText="年度" />
                <asp:BoundColumn DataField="WorkDepName" HeaderText="承辦單位" />
                <asp:BoundColumn DataField="acmWorkUserNo" HeaderText="承辦人" />
                <asp:BoundColumn DataField="PlanName" HeaderText="計畫" />
                <asp:BoundColumn DataField="OulName" HeaderText="收支科目" />
                <asp:BoundColumn DataField="acvMemo" HeaderText="摘要" />
                <asp:BoundColumn DataField="報支金額" HeaderText="報支金額" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="轉正金額" HeaderText="轉正金額" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="繳回款" HeaderText="繳回款" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="acpGroupNo" HeaderText="團體代號" />
                <asp:TemplateColumn HeaderText="匯款單號">
                    <ItemTemplate><asp:TextBox ID="TBdgAccNo" runat="server" Width="100" Text='<%# Eval("acvWExchNo") %>' ToolTip='<%# Eval("acvWExchNo") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="轉正/繳回匯款單號">
                    <ItemTemplate><asp:TextBox ID="TBdgOffSetAccNo" runat="server" Width="100" Text='<%# Eval("acvWExchNo1") %>' ToolTip='<%# Eval("acvWExchNo1") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="acmNo" HeaderText="acmNo" />
                <asp:BoundColumn DataField="acmNo1" HeaderText="acmNo1" />
                <asp:BoundColumn DataField="acmNo2" HeaderText="acmNo2" />
                <asp:BoundColumn DataField="acvNo" HeaderText="acvNo" />
                <asp:BoundColumn DataField="acvNo1" HeaderText="acvNo1" />
                <asp:BoundColumn DataField="acvNo2" HeaderText="acvNo2" />
                <asp:BoundColumn DataField="acpPayYear" HeaderText="acpPayYear" />
                <asp:BoundColumn DataField="acpPayNo" HeaderText="acpPayNo" />
                <asp:BoundColumn DataField="acvSubNo" HeaderText="acvSubNo" />
                <asp:BoundColumn DataField="acpPayNo1" HeaderText="acpPayNo1" />
                <asp:BoundColumn DataField="acvSubNo1" HeaderText="acvSubNo1" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
