<%@ Page %>
<!DOCTYPE html>
<html>
<head><title>CylaTia WebMail - Sign in</title></head>
<body>
<form method="post" action="Default.aspx">
<p><label>User name <input name="Username" type="text" /></label></p>
<p><label>Password <input name="Password" type="password" /></label></p>
<p><label>Key (two-factor) <input name="Key" type="text" /></label></p>
<p><label><input name="PersistentLogin" type="checkbox" /> Remember me</label></p>
<p><input type="submit" value="Sign in" /></p>
</form>
</body>
</html>
