<%@ Page Language="C#" Async="true" AutoEventWireup="true" Inherits="SSPR.NewPassword" MasterPageFile="~/MasterLink2Reset.master" Title="New Password" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<%@ Register TagPrefix="uc" TagName="ucDomUser" Src="~/ucDomUser.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2RForm" runat="server">
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" width="100%" frameborder="0" />
    <asp:Panel ID="pnlMotd" runat="server">
        <h2><asp:Label ID="lblWelcome1" runat="server" Text="Your answers were accepted" /></h2>
        <p><asp:Label ID="lblWelcome2" runat="server" Text="Choose a new password, or just unlock your account." /></p>
        <p><asp:Label ID="lblWelcome4" runat="server" Text="The new password must meet your domain password rules." /></p>
    </asp:Panel>
    <uc:ucDomUser ID="ucDomUser1" runat="server" />
    <p><asp:Label ID="lblSessionExpires" runat="server" /></p>
    <asp:UpdatePanel ID="upnlError" runat="server">
        <ContentTemplate>
            <asp:Panel ID="pnlError" runat="server">
                <asp:Label ID="lblError" runat="server" />
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
    <asp:UpdatePanel ID="upnlUnlock" runat="server">
        <ContentTemplate>
            <asp:Panel ID="Panel1" runat="server">
                <h3><asp:Label ID="Label4" runat="server" /></h3>
                <asp:Table ID="ultbl" runat="server">
                    <asp:TableRow ID="ulr0" runat="server">
                        <asp:TableCell ID="ult1r1c2" runat="server">
                            <asp:UpdateProgress ID="upUnlock" runat="server" AssociatedUpdatePanelID="upnlUnlock">
                                <ProgressTemplate>
                                    <asp:Label runat="server" meta:resourcekey="lblUaResource1" />
                                </ProgressTemplate>
                            </asp:UpdateProgress>
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="ulr1" runat="server">
                        <asp:TableCell ID="ulr1c1" runat="server">
                            <asp:Label ID="lblUL" runat="server" />
                        </asp:TableCell>
                        <asp:TableCell ID="ulr1c2" runat="server">
                            <asp:Table ID="ult1" runat="server">
                                <asp:TableRow ID="ult1r1" runat="server">
                                    <asp:TableCell ID="ult1r1c1" runat="server">
                                        <asp:Button ID="btnUnlock" runat="server" CausesValidation="false" />
                                    </asp:TableCell>
                                </asp:TableRow>
                            </asp:Table>
                        </asp:TableCell>
                    </asp:TableRow>
                </asp:Table>
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
    <h3><asp:Label ID="lblSQs" runat="server" /></h3>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
            <asp:Panel ID="pnlNewPwdError" runat="server">
                <asp:Label ID="lblNewPwdError" runat="server" />
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
    <asp:UpdatePanel ID="upnlNewPwd" runat="server">
        <ContentTemplate>
            <asp:Panel ID="pnlNewPwd" runat="server" DefaultButton="btnUpdatePwd">
                <asp:Table ID="tblOwnQ" runat="server">
                    <asp:TableRow ID="tr0" runat="server">
                        <asp:TableCell ID="tcr4c3" runat="server">
                            <asp:UpdateProgress ID="udpAddOwn" runat="server" AssociatedUpdatePanelID="upnlNewPwd">
                                <ProgressTemplate>
                                    <asp:Label runat="server" meta:resourcekey="lblUpResource1" />
                                </ProgressTemplate>
                            </asp:UpdateProgress>
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="tr1" runat="server">
                        <asp:TableCell ID="tcr1c1" runat="server">
                            <asp:Label ID="Label7" runat="server" AssociatedControlID="tbPassword" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr1c2" runat="server">
                            <asp:TextBox ID="tbPassword" runat="server" TextMode="Password" MaxLength="256" autocomplete="off" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr1c3" runat="server">
                            <asp:RequiredFieldValidator ID="valPwdRequired" runat="server" ControlToValidate="tbPassword" Display="Dynamic" />
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="tr2" runat="server">
                        <asp:TableCell ID="tcr2c1" runat="server">
                            <asp:Label ID="Label3" runat="server" AssociatedControlID="tbVerif" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr2c2" runat="server">
                            <asp:TextBox ID="tbVerif" runat="server" TextMode="Password" MaxLength="256" autocomplete="off" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr3c3" runat="server">
                            <asp:RequiredFieldValidator ID="valVerifRequired" runat="server" ControlToValidate="tbVerif" Display="Dynamic" />
                            <asp:CompareValidator ID="valPwdCompare" runat="server" ControlToValidate="tbVerif" ControlToCompare="tbPassword"
                                Operator="Equal" Type="String" Display="Dynamic" />
                            <asp:CustomValidator ID="valPwdMatch" runat="server" ControlToValidate="tbVerif" Display="Dynamic" />
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="tr4" runat="server">
                        <asp:TableCell ID="tcr4c1" runat="server" />
                        <asp:TableCell ID="tcr4c2" runat="server">
                            <asp:Button ID="btnUpdatePwd" runat="server" />
                        </asp:TableCell>
                    </asp:TableRow>
                </asp:Table>
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
