<%@ Page AutoEventWireup="false" Inherits="StreetMap.Search2" %>
<%@ Register TagPrefix="sm" TagName="Banner" Src="WebRoutes/BannerModule.ascx" %>
<%@ Register TagPrefix="sm" TagName="Menu" Src="Menu.ascx" %>
<html>
<head><title>Transportation Search</title></head>
<body>
<form id="Form1" runat="server">
  <sm:Banner runat="server" />
  <sm:Menu runat="server" />
  <p>Grade: <asp:DropDownList id="GradeDl" runat="server" AutoPostBack="true"><asp:ListItem Value="0">Grade</asp:ListItem></asp:DropDownList></p>
  <p>House number: <asp:TextBox id="HouseNumTb" runat="server" />
    Street: <asp:TextBox id="StreetTb" runat="server" />
    <asp:Button id="FindBtn" runat="server" Text="Find" /></p>
  <asp:Label id="ResultsLbl" runat="server" />
</form>
</body>
</html>
