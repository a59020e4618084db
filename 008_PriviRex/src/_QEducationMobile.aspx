<%@ Page Language="C#" AutoEventWireup="false" Inherits="PriviRex.QEducationMobile" %>
<%@ Register TagPrefix="mobile" Namespace="System.Web.UI.MobileControls" Assembly="Stubs.Mobile" %>
<html>
<body>
    <mobile:Form id="frmMain" runat="server">
        <mobile:Label id="lblWelcome" runat="server" Text="Talrevex Education" />
        <mobile:List id="lstSelections" runat="server">
            <Item Value="1" Text="Schedule" />
            <Item Value="2" Text="Transcript" />
        </mobile:List>
    </mobile:Form>
    <mobile:Form id="frmVendor" runat="server">
        <mobile:Label id="Label1" runat="server" Text="Choose a vendor:" />
        <mobile:SelectionList id="cboVendor" runat="server" />
        <mobile:Command id="cmdNext" runat="server" Text="Next" />
    </mobile:Form>
    <mobile:Form id="frmCity" runat="server">
        <mobile:Label id="Label2" runat="server" Text="Choose a city:" />
        <mobile:SelectionList id="cboLocation" runat="server" />
        <mobile:Command id="cmdGo" runat="server" Text="Go" />
    </mobile:Form>
    <mobile:Form id="frmSchedule" runat="server">
        <mobile:Label id="lblQuery" runat="server" />
        <mobile:ObjectList id="olClasses" runat="server" />
        <mobile:Command id="cmdHome" runat="server" Text="Home" />
    </mobile:Form>
    <mobile:Form id="frmTranscript" runat="server">
        <mobile:ObjectList id="olTranscript" runat="server" />
    </mobile:Form>
    <mobile:Form id="frmRegister" runat="server">
        <mobile:Label id="Label4" runat="server" Text="Email:" />
        <mobile:TextBox id="txtEmail" runat="server" />
        <mobile:Label id="Label5" runat="server" Text="Password:" />
        <mobile:TextBox id="txtPwd" runat="server" />
        <mobile:Command id="cmdVerify" runat="server" Text="Verify" />
        <mobile:Command id="cmdRegister" runat="server" Text="Register" />
        <mobile:Command id="cmdCancel" runat="server" Text="Cancel" />
    </mobile:Form>
    <mobile:Form id="frmNewUser" runat="server">
        <mobile:Label id="Label6" runat="server" Text="To register, call:" />
        <mobile:PhoneCall id="Register" runat="server" PhoneNumber="555-0100" Text="555-0100" />
    </mobile:Form>
    <mobile:Form id="frmError" runat="server">
        <mobile:Label id="lblError" runat="server" />
    </mobile:Form>
</body>
</html>
