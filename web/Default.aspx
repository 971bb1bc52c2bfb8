<%@ Page Inherits="CylaTia.Clients.Web.MobilePage" %>
<!DOCTYPE html>
<html>
<head><title>CylaTia WebMail</title></head>
<body>
<p>You are signed in.</p>
<p><a href="Login.aspx">Sign in as someone else</a></p>
</body>
</html>
