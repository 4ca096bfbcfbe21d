<%@ Page AutoEventWireup="false" Inherits="StreetMap.Results2" %>
<%@ Register TagPrefix="sm" TagName="Banner" Src="WebRoutes/BannerModule.ascx" %>
<%@ Register TagPrefix="sm" TagName="Menu" Src="Menu.ascx" %>
<html>
<head><title>Transportation Results</title></head>
<body>
<form id="Form1" runat="server">
  <sm:Banner runat="server" />
  <sm:Menu runat="server" />
  <asp:Label id="ResultsLbl" runat="server" />
</form>
</body>
</html>
