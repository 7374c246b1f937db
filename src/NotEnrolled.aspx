<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.NotEnrolled" MasterPageFile="~/MasterLink2Both.master" Title="Not Enrolled" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<%@ Register TagPrefix="uc" TagName="ucDomUser" Src="~/ucDomUser.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <uc:ucDomUser ID="ucDomUser1" runat="server" />
    <asp:Panel ID="pnlMotd" runat="server">
        <asp:Label ID="lblWelcome1" runat="server" Text="That user name was not found, or the user has not enrolled." />
        <br />
        <asp:Label ID="lblWelcome2" runat="server" Text="Check the user name and domain and try again." />
        <br />
        <asp:Label ID="lblWelcome3" runat="server" Text="If you have not enrolled yet, use the setup link to enroll." />
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
    <br />
    <asp:Button ID="btnTryAgain" runat="server" Text="Try Again" PostBackUrl="~/Default.aspx" />
</asp:Content>
