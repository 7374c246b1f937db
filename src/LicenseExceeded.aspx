<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.LicenseExceeded" MasterPageFile="~/MasterLink2Both.master" Title="License Exceeded" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <asp:Label ID="lblWelcome1" runat="server" Text="The licensed number of users for this service has been reached." />
        <br />
        <asp:Label ID="lblWelcome2" runat="server" Text="New users cannot enroll at this time." />
        <br />
        <asp:Label ID="lblWelcome3" runat="server" Text="Please contact your help desk." />
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
</asp:Content>
