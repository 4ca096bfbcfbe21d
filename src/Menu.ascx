<%@ Control AutoEventWireup="false" Inherits="StreetMap.Menu" %>
<div>
  <asp:Button id="SearchBtn" runat="server" Text="Search" />
  <asp:Button id="NewBtn" runat="server" Text="New" />
  <asp:Button id="LogOutBtn" runat="server" Text="Log out" />
</div>
