<%@ Control AutoEventWireup="false" Inherits="DynamicControls.DQStringQuestion" %>
<asp:Label id="dqQuestion" runat="server" /><br />
<asp:TextBox id="dqAnswer" runat="server" />
