<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.Unavailable" MasterPageFile="~/MasterLink2Both.master" Title="Service Unavailable" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <asp:Label ID="lblWelcome1" runat="server" Text="The password service is unavailable at the moment." />
        <br />
        <asp:Label ID="lblWelcome2" runat="server" Text="Please try again later." />
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
</asp:Content>
