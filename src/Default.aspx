<%@ Page AutoEventWireup="false" Inherits="StreetMap.WebForm1" %>
<%@ Register TagPrefix="sm" TagName="Banner" Src="WebRoutes/BannerModule.ascx" %>
<%@ Register TagPrefix="sm" TagName="Menu" Src="Menu.ascx" %>
<html>
<head><title>Street Map</title></head>
<body>
<form id="Form1" runat="server">
  <sm:Banner runat="server" />
  <sm:Menu runat="server" />
  <p><asp:RadioButton id="ZoomIn" runat="server" GroupName="Tool" Text="Zoom In" Checked="true" />
    <asp:RadioButton id="ZoomOut" runat="server" GroupName="Tool" Text="Zoom Out" />
    <asp:RadioButton id="Pan" runat="server" GroupName="Tool" Text="Pan" />
    <asp:RadioButton id="Identify" runat="server" GroupName="Tool" Text="Identify" />
    <asp:LinkButton id="FullExtent" runat="server" Text="Full Extent" /></p>
  <asp:ImageButton id="MapImage" runat="server" />
  <asp:ImageButton id="LegendImage" runat="server" />
</form>
</body>
</html>
