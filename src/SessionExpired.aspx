<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.SessionExpired" MasterPageFile="~/MasterLink2Both.master" Title="Session Expired" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        Your password-reset session has expired. Please start again.
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
</asp:Content>
