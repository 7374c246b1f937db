<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR._SetupLogout" MasterPageFile="~/MasterLink2Both.master" Title="Logged Out" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <h2>Your setup session has ended</h2>
        <p>To change your security questions again, log in to setup once more.</p>
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" width="100%" frameborder="0" />
    <p><asp:Label ID="lblMessage" runat="server" /></p>
    <p><asp:Label ID="lblDomSecurity" runat="server" Visible="false" /></p>
</asp:Content>
