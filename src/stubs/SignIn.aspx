<%-- Stand-in for the program's sign-in service: signs a staff member in with forms authentication. --%>
<%@ Page Language="C#" Inherits="stubs_SignIn" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Sign in (stand-in)</title></head>
<body>
<form method="post">
    <p>Staff ID <input name="StaffID" value="1" /></p>
    <p>Inventory ID <input name="InvenID" value="1" /></p>
    <p>Language <select name="LangID"><option value="1">English</option><option value="2">ไทย</option></select></p>
    <button type="submit">Sign in</button>
</form>
</body>
</html>
