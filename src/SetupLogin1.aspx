<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.SetupLogin1" MasterPageFile="~/MasterLink2Setup.master" Title="Setup Login" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2SForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <h2>Set up your security questions</h2>
        <p>Choose your domain, type your user name and press Log In.</p>
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" width="100%" frameborder="0" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
            <p>Domain:</p>
            <asp:RadioButtonList ID="rblDomains" runat="server" />
            <p>
                User name:
                <asp:TextBox ID="tbUserName" runat="server" MaxLength="256" />
                <asp:RegularExpressionValidator ID="UserRegexVal" runat="server" ControlToValidate="tbUserName"
                    Display="Dynamic" ErrorMessage="The user name contains characters that are not allowed." />
            </p>
            <p><asp:Label ID="FailureText" runat="server" /></p>
            <p><asp:Button ID="btnLogin" runat="server" Text="Log In" OnClick="LoginButton_Click" /></p>
        </ContentTemplate>
    </asp:UpdatePanel>
    <asp:UpdateProgress ID="PageUpdateProgress" runat="server" AssociatedUpdatePanelID="UpdatePanel1">
        <ProgressTemplate>
            <asp:Label runat="server" meta:resourcekey="LabelResource1" />
        </ProgressTemplate>
    </asp:UpdateProgress>
</asp:Content>
