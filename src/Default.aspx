<%@ Page Language="C#" Async="true" AutoEventWireup="true" Inherits="SSPR.ResetPassword" MasterPageFile="~/MasterLink2Both.master" Title="Reset Password" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
            <asp:Panel ID="pnlSSLno" runat="server" Visible="false">
                <sspr:HtmlIframe ID="ifrmMotdssl" runat="server" Visible="false" width="100%" frameborder="0" />
                <asp:Panel ID="sslpnlMotd" runat="server">
                    <h2><asp:Label ID="ssllblWelcome1" runat="server" /></h2>
                </asp:Panel>
                <asp:Panel ID="sslPanel2" runat="server">
                    <p><asp:Label ID="ssllblHttps" runat="server" /></p>
                    <p><asp:Label ID="ssllblCert" runat="server" /></p>
                </asp:Panel>
            </asp:Panel>
            <asp:Panel ID="pnlSSLyes" runat="server">
                <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" width="100%" frameborder="0" />
                <asp:Panel ID="pnlMotd" runat="server">
                    <h2><asp:Label ID="lblWelcome1" runat="server" Text="Reset your password" /></h2>
                    <p><asp:Label ID="lblWelcome2" runat="server" Text="Choose your domain, type your user name and press Reset." /></p>
                    <p><asp:Label ID="lblWelcome4" runat="server" Text="You will then answer your security questions." /></p>
                </asp:Panel>
                <asp:Panel ID="pnlLogin" runat="server" DefaultButton="ResetButton">
                    <p><asp:Label ID="lblDomTxt" runat="server" Text="Domain:" /></p>
                    <asp:RadioButtonList ID="rblDomains" runat="server" />
                    <p>
                        <asp:Label ID="lblUserName" runat="server" Text="User name:" AssociatedControlID="tbUserName" />
                        <asp:TextBox ID="tbUserName" runat="server" MaxLength="256" />
                        <asp:RequiredFieldValidator ID="rfvUserName" runat="server" ControlToValidate="tbUserName"
                            Display="Dynamic" Text="Please type your user name." />
                        <asp:RegularExpressionValidator ID="revUserRegex" runat="server" ControlToValidate="tbUserName"
                            Display="Dynamic" Text="The user name contains characters that are not allowed." />
                    </p>
                    <p><asp:Literal ID="litFailureText" runat="server" /></p>
                    <p><asp:Button ID="ResetButton" runat="server" Text="Reset" OnClick="ResetButton_Click" /></p>
                    <asp:UpdateProgress ID="upPageUpdateProgress" runat="server" AssociatedUpdatePanelID="UpdatePanel1">
                        <ProgressTemplate>
                            <asp:Label runat="server" meta:resourcekey="LabelResource1" />
                        </ProgressTemplate>
                    </asp:UpdateProgress>
                </asp:Panel>
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
