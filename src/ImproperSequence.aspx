<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.ImproperSequence" MasterPageFile="~/MasterLink2Both.master" Title="Improper Sequence" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <asp:Label ID="lblWelcome1" runat="server" Text="The pages were used out of order." />
        <br />
        <asp:Label ID="lblWelcome2" runat="server" Text="This can happen after using the browser Back button or a bookmark." />
        <br />
        <asp:Label ID="lblWelcome3" runat="server" Text="Please start again from the beginning." />
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
</asp:Content>
