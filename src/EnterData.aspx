<%@ Page AutoEventWireup="false" Inherits="DynamicControls.EnterData" %>
<html>
<head><title>Enter data</title></head>
<body>
    <form runat="server">
        <h1><asp:Literal id="customerName" runat="server" /></h1>
        <asp:PlaceHolder id="dynamicControls" runat="server" />
        <asp:Button id="btnSaveValues" runat="server" Text="Save" />
        <asp:Button id="btnCancel" runat="server" Text="Cancel" />
    </form>
</body>
</html>
