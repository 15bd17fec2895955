<%@ Page AutoEventWireup="false" Inherits="UI.Voucher.Web._Default" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>付款憑證</title>
</head>
<frameset rows="45%,*">
    <frame name="PrintKind" src="<%= PrintKind %>" />
    <frame name="PrintDetail" src="about:blank" />
</frameset>
</html>
