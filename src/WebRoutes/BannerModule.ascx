<%@ Control AutoEventWireup="false" Inherits="StreetMap.WebRoutes.BannerModule" %>
<div><asp:Label id="DistrictLbl" runat="server" /></div>
