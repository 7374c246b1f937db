<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.PasswordUpdated" MasterPageFile="~/MasterLink2Both.master" Title="Password Updated" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<%@ Register TagPrefix="uc" TagName="ucDomUser" Src="~/ucDomUser.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <uc:ucDomUser ID="ucDomUser1" runat="server" />
    <asp:Panel ID="pnlMotd" runat="server">
        <asp:Label ID="lblWelcome1" runat="server" Text="Your password has been changed." />
        <br />
        <asp:Label ID="lblWelcome2" runat="server" Text="You can now log on with your new password." />
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
</asp:Content>
