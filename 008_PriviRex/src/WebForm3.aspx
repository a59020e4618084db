<%@ Page Language="C#" AutoEventWireup="false" Inherits="PriviRex.WebForm3" %>
<html>
<body>
    <form id="Form1" runat="server">
    </form>
</body>
</html>
