<%@ Page Language="C#" AutoEventWireup="false" Inherits="PriviRex.studentprofile" %>
<html>
<body>
    <form id="Form1" runat="server">
        <div id="txtMessage" runat="server"></div>
        <asp:ValidationSummary id="ValidationSummary" runat="server" />
        First name: <asp:TextBox id="txtFName" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[FName]") %>' /><br>
        Last name: <asp:TextBox id="txtLName" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[LName]") %>' />
        <asp:RequiredFieldValidator id="LNameValidator" runat="server" ControlToValidate="txtLName"
            ErrorMessage="Last name is required.">*</asp:RequiredFieldValidator><br>
        Organization: <asp:TextBox id="txtOrg" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[Organization]") %>' /><br>
        Email: <asp:TextBox id="txtEmail" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[Email]") %>' />
        <asp:RequiredFieldValidator id="EmailValidator" runat="server" ControlToValidate="txtEmail"
            ErrorMessage="Email is required.">*</asp:RequiredFieldValidator>
        <asp:RegularExpressionValidator id="EmailAtValidator" runat="server" ControlToValidate="txtEmail"
            ValidationExpression="[^@\s]+@[^@\s]+" ErrorMessage="Email must hold an @.">*</asp:RegularExpressionValidator><br>
        Address: <asp:TextBox id="txtAddress" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[Address]") %>' /><br>
        City: <asp:TextBox id="txtCity" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[City]") %>' /><br>
        State: <asp:TextBox id="txtState" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[State]") %>' /><br>
        Zip: <asp:TextBox id="txtZip" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[ZipCode]") %>' />
        <asp:RegularExpressionValidator id="ZipValidator" runat="server" ControlToValidate="txtZip"
            ValidationExpression="\d{5}(-\d{4})?" ErrorMessage="Zip must be 12345 or 12345-6789.">*</asp:RegularExpressionValidator><br>
        Phone: <asp:TextBox id="txtPhone" runat="server" Text='<%# DataBinder.Eval(mdrStud, "[Phone]") %>' />
        <asp:RegularExpressionValidator id="PhoneValidator" runat="server" ControlToValidate="txtPhone"
            ValidationExpression="(\(\d{3}\) ?|\d{3}-)?\d{3}-\d{4}" ErrorMessage="Phone must be 555-1234 or (555) 555-1234.">*</asp:RegularExpressionValidator><br>
        <asp:Button id="cmdSave" runat="server" Text="Save" />
    </form>
</body>
</html>
