<%@ Control Language="C#" AutoEventWireup="false" Inherits="SSPR.ucDomUser" %>
<asp:Label ID="lblDomUser" runat="server" />
