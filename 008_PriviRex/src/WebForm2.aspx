<%@ Page Language="C#" AutoEventWireup="false" Inherits="PriviRex.WebForm2" %>
<html>
<body>
    <form id="Form1" runat="server">
        <asp:Panel id="InfoPanel" runat="server" />
        <input type="submit" id="go" value="Go" runat="server" />
        <div id="msg" runat="server"></div>
    </form>
</body>
</html>
