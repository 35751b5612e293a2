<%@ Page AutoEventWireup="false" Inherits="DynamicControls.ClientSideDemo" %>
<html>
<head><title>ClientSidePage example</title></head>
<body>
    <form runat="server">
        <p>Name: <asp:TextBox id="txtName" runat="server" /></p>
        <p>Colour:
            <asp:DropDownList id="ddlColour" runat="server" AutoPostBack="True">
                <asp:ListItem>Red</asp:ListItem>
                <asp:ListItem>Green</asp:ListItem>
                <asp:ListItem>Blue</asp:ListItem>
            </asp:DropDownList>
        </p>
        <p><asp:HyperLink id="lnkLeave" runat="server" NavigateUrl="Default.aspx" Text="Leave this page" /></p>
        <asp:Button id="btnClose" runat="server" Text="Close this popup" />
    </form>
</body>
</html>
