<%@ Page Language="C#" AutoEventWireup="false" Inherits="Login" %>
<%-- Stand-in for the hospital system's sign-in (stubs/Login.aspx.vb); run.sh puts it in the site. --%>
<!DOCTYPE html>
<html>
<body>
    <form id="frmLogin" runat="server">
        Doctor code <input type="text" name="DoCode" />
        <input type="submit" value="Sign in" />
    </form>
</body>
</html>
