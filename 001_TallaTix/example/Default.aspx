<%@ Page Language="C#" %>
<%@ Register TagPrefix="tt" Namespace="TallaTix" Assembly="TallaTix" %>
<html>
<body>
    <form runat="server">
        <tt:ClassData id="ClassData1" runat="server" ClassID="1" />
    </form>
</body>
</html>
