<%@ Page Language="C#" AutoEventWireup="false" Inherits="PriviRex.WebForm1" %>
<html>
<body>
    <form id="Form1" runat="server">
        <asp:DropDownList id="lstGenus" runat="server" AutoPostBack="True" />
        <asp:DropDownList id="lstSpecies" runat="server" />
        <asp:HyperLink id="HyperLink1" runat="server" />
    </form>
</body>
</html>
