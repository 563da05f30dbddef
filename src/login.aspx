<%@ Page AutoEventWireup="false" Inherits="ReportPortalSDK.Login" %>
<html>
<head><title>Login</title></head>
<body>
<form method="post">
<select name="selUserName">
<%= GetUserList() %>
</select>
<input type="submit" name="btnLogin" value="Login">
</form>
</body>
</html>
