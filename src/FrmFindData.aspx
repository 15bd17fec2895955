<%@ Page AutoEventWireup="false" Inherits="UI.Voucher.Web.FrmFindData" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>查詢條件</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr>
                <td>日期</td>
                <td><asp:TextBox ID="TBBDate" runat="server" Width="90" /> ~ <asp:TextBox ID="TBEDate" runat="server" Width="90" /></td>
                <td><asp:Label ID="Label2" runat="server" Text="團隊" /></td>
                <td><asp:DropDownList ID="DDLTeamName" runat="server" /></td>
                <td>案號</td>
                <td><asp:TextBox ID="TBCaseNo" runat="server" /></td>
            </tr>
            <tr>
                <td>年度</td>
                <td><asp:DropDownList ID="DDLAcmYear" runat="server" /></td>
                <td>會計科目類別</td>
                <td><asp:DropDownList ID="DDLAccKind" runat="server" /></td>
                <td>承辦單位</td>
                <td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td>
            </tr>
            <tr>
                <td>承辦人</td>
                <td><asp:TextBox ID="TBStaffName" runat="server" /></td>
                <td>經費來源</td>
                <td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td>
                <td>預算單位</td>
                <td><asp:DropDownList ID="DDLBgtDep" runat="server" /></td>
            </tr>
            <tr>
                <td>業務代碼</td>
                <td><asp:DropDownList ID="DDLBiz" runat="server" /></td>
                <td>報帳號碼</td>
                <td><asp:TextBox ID="TBacmWordNum" runat="server" /></td>
                <td>摘要</td>
                <td><asp:TextBox ID="TBMemo" runat="server" /></td>
            </tr>
            <tr>
                <td>受款人</td>
                <td><asp:TextBox ID="TBPayName" runat="server" /></td>
                <td>金額</td>
                <td><asp:TextBox ID="TBPayMoney" runat="server" /></td>
                <td>計畫</td>
                <td><asp:DropDownList ID="DDLPlan" runat="server" /></td>
            </tr>
            <tr>
                <td>交易計價單號</td>
                <td><asp:TextBox ID="TBExchNo" runat="server" /></td>
                <td>收支科目</td>
                <td><asp:DropDownList ID="DDLOul" runat="server" /></td>
                <td>團體代號</td>
                <td><asp:TextBox ID="TBGroupNo" runat="server" /></td>
            </tr>
            <tr>
                <td>交易計價</td>
                <td>
                    <asp:DropDownList ID="DDLExchNoState" runat="server">
                        <asp:ListItem Value="" Text="全部" />
                        <asp:ListItem Value="1" Text="未產生" />
                        <asp:ListItem Value="2" Text="已產生" />
                    </asp:DropDownList>
                </td>
                <td colspan="4"><asp:Button ID="BtnPrint" runat="server" Text="查詢" /></td>
            </tr>
        </table>
    </form>
</body>
</html>
