<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.NotEnoughQuestions" MasterPageFile="~/MasterLink2Both.master" Title="Too Few Questions" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        You have not registered enough security questions to reset your password.
        Please use the setup link to add more questions.
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" frameborder="0" width="100%" />
</asp:Content>
