<%@ Page AutoEventWireup="false" Inherits="ReportPortalSDK.LoginTest" %>
<html>
<head><title>Login Test</title></head>
<body>
<form method="post">
User name: <input type="text" name="txtUserName"><br>
Password: <input type="password" name="txtPassword"><br>
<input type="submit" name="btnLogin" value="Login">
</form>
</body>
</html>
