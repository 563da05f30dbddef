<%-- Stand-in for the portal web application's login page, to which login.aspx hands a user over: shows the token cookie it received. --%>
<%@ Page %>
<html>
<body><p>Token: <%= Server.HtmlEncode(Request.Params.Get("token")) %></p></body>
</html>
