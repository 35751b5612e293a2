<%@ Page AutoEventWireup="false" Inherits="DynamicControls._Default" %>
<html>
<head><title>Customers</title></head>
<body>
    <form runat="server">
        <h1>Customers</h1>
        <asp:DataGrid id="dgCustomers" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:HyperLinkColumn HeaderText="Customer" DataTextField="Name" DataNavigateUrlField="CustomerID"
                    DataNavigateUrlFormatString="EnterData.aspx?ID={0}" />
                <asp:BoundColumn HeaderText="Type" DataField="CustomerType" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
