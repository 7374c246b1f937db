<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.SetupLogin2" MasterPageFile="~/MasterLink2Setup.master" Title="Setup Login" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2SForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <h2>Set up your security questions</h2>
        <p>Step 2 of the setup login.</p>
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" width="100%" frameborder="0" />
    <p><asp:Label ID="lblMessage" runat="server" /></p>
    <p><asp:Label ID="lblDomSecurity" runat="server" Visible="false" /></p>
</asp:Content>
