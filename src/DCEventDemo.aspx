<%@ Page AutoEventWireup="false" Inherits="DynamicControls.DCEventDemo" %>
<html>
<head><title>Event on a control made in code</title></head>
<body>
    <form runat="server">
        <asp:PlaceHolder id="ph" runat="server" />
    </form>
</body>
</html>
