<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.SetupLockedOut" MasterPageFile="~/MasterLink2Both.master" Title="Locked Out" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <asp:Label ID="lblWelcome1" runat="server" Text="Setup is locked for this browser session after too many failed attempts." />
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
    <asp:Panel ID="Panel1" runat="server">
        <asp:Label ID="lblMessage" runat="server" />
    </asp:Panel>
    <asp:Label ID="lblDomSecurity" runat="server" Visible="false" />
</asp:Content>
