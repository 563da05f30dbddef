<%-- Stand-in for the portal web application's report page, which reportList.aspx opens: shows the reportId, viewMode and token it received. --%>
<%@ Page %>
<html>
<body>
<p>Report: <%= Server.HtmlEncode(Request.QueryString.Get("reportId")) %></p>
<p>View mode: <%= Server.HtmlEncode(Request.QueryString.Get("viewMode")) %></p>
<p>Token: <%= Server.HtmlEncode(Request.QueryString.Get("token")) %></p>
</body>
</html>
