<%@ Control AutoEventWireup="false" Inherits="DynamicControls.DQProduct" %>
<asp:Label id="dqQuestion" runat="server" /><br />
<asp:DropDownList id="productLine" runat="server" AutoPostBack="True" DataTextField="Name" DataValueField="ProductLineID" />
<asp:DropDownList id="product" runat="server" DataTextField="Name" DataValueField="ProductID" />
