<%@ Page Language="C#" AutoEventWireup="false" Inherits="OM.Default_" %>
<!DOCTYPE html>
<html>
<head>
    <title>Messenger</title>
    <script src="node_modules/jquery/dist/jquery.min.js"></script>
    <script src="scripts/messenger.js"></script>
</head>
<body>
    <h1><asp:Literal ID="litCompanyName" runat="server" /></h1>
    <div id="self" style="display: none">
        <asp:Literal ID="litPhoto" runat="server" />
        <strong id="userkey"></strong> <span id="selfinfo"></span>
        <asp:Literal ID="litLogOut" runat="server" />
    </div>
    <h2>Online</h2>
    <ul id="users"></ul>
    <asp:Literal ID="litScript" runat="server" />
</body>
</html>
