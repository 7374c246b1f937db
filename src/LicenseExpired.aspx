<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.LicenseExpired" MasterPageFile="~/MasterLink2Both.master" Title="License Expired" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <asp:Label ID="lblWelcome1" runat="server" Text="The license for this service has expired." />
        <br />
        <asp:Label ID="lblWelcome2" runat="server" Text="Password reset is not available." />
        <br />
        <asp:Label ID="lblWelcome3" runat="server" Text="Please contact your help desk." />
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
</asp:Content>
