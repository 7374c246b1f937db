<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.SetupLogin2" MasterPageFile="~/MasterLink2Setup.master" Title="Setup Login" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2SForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <h2>Set up your security questions</h2>
        <p>Step 2 of the setup login: type the password of your account and press Log In.</p>
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" width="100%" frameborder="0" />
    <p>
        Password:
        <asp:TextBox ID="tbPassword" runat="server" TextMode="Password" MaxLength="256" />
    </p>
    <p><asp:Button ID="btnLogin" runat="server" Text="Log In" /></p>
    <p><asp:Label ID="lblMessage" runat="server" /></p>
    <p><asp:Label ID="lblDomSecurity" runat="server" Visible="false" /></p>
</asp:Content>
