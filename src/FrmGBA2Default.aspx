<%@ Page AutoEventWireup="false" Inherits="UI.Voucher.Web.FrmGBA2Default" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title>付款憑證(匯款)</title>
</head>
<frameset rows="45%,*">
    <frame name="PrintKind" src="<%= PrintKind %>" />
    <frame name="PrintDetail" src="about:blank" />
</frameset>
</html>
