<%@ Page Language="C#" AutoEventWireup="false" Inherits="OM.Login" %>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
<form id="frmLogin" runat="server">
    <p><%= _ErrorMessage %></p>
    <p><label>User name <asp:TextBox ID="UserKey" runat="server" /></label></p>
    <p><label>Password <asp:TextBox ID="Password" runat="server" TextMode="Password" /></label></p>
    <p><asp:CheckBox ID="chkRememberMe" runat="server" Text="Remember me" /></p>
    <input type="hidden" id="hdnpasswordlength" runat="server" />
    <input type="hidden" id="hdnpasswordchange" runat="server" value="false" />
    <p><input type="submit" value="Sign in" /></p>
</form>
<script>
    // A remembered password is not sent back: show as many asterisks, and note when the user types.
    var password = document.getElementById("Password");
    password.value = new Array(Number(document.getElementById("hdnpasswordlength").value) + 1).join("*");
    password.oninput = function () { document.getElementById("hdnpasswordchange").value = "true"; };
</script>
</body>
</html>
