<%@ Page AutoEventWireup="false" Inherits="ReportPortalSDK.WebForm1" %>
<html>
<head><title>Users</title></head>
<body>
<form runat="server">
<asp:Literal id="ltReportList" runat="server" />
<select name="selUserId">
<%= GetUserList() %>
</select>
<p>Token: <%= GetToken(1) %></p>
</form>
</body>
</html>
