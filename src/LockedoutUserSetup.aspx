<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.LockedoutUserSetup" MasterPageFile="~/MasterLink2Both.master" Title="Locked Out" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<%@ Register TagPrefix="uc" TagName="ucDomUser" Src="~/ucDomUser.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <uc:ucDomUser ID="ucDomUser1" runat="server" />
    <asp:Panel ID="pnlMotd" runat="server">
        <asp:Label ID="lblWelcome1" runat="server" Text="Setup is locked for this account after too many failed attempts." />
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
    <asp:Panel ID="Panel1" runat="server">
        <asp:Label ID="lblMessage" runat="server" />
    </asp:Panel>
    <asp:Label ID="lblDomSecurity" runat="server" Visible="false" />
</asp:Content>
