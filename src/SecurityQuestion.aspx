<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.SecurityQuestion" MasterPageFile="~/MasterLink2Reset.master" Title="Security Questions" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<%@ Register TagPrefix="uc" TagName="ucDomUser" Src="~/ucDomUser.ascx" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2RForm" runat="server">
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" width="100%" frameborder="0" />
    <asp:Panel ID="pnlMotd" runat="server">
        <h2><asp:Label ID="lblWelcome1" runat="server" Text="Answer your security questions" /></h2>
        <p><asp:Label ID="lblWelcome2" runat="server" Text="Type the answer you gave when you set up this question." /></p>
        <p><asp:Label ID="lblWelcome4" runat="server" Text="Every answer, right or wrong, is recorded." /></p>
    </asp:Panel>
    <uc:ucDomUser ID="ucDomUser1" runat="server" />
    <asp:UpdatePanel ID="upnlAddQOwn" runat="server">
        <ContentTemplate>
            <asp:Panel ID="pnlComposeOwnQ" runat="server" DefaultButton="btnSubmitAns">
                <asp:Table ID="tblOwnQ" runat="server">
                    <asp:TableRow ID="tr0" runat="server">
                        <asp:TableCell ID="tcr0c1" runat="server" />
                        <asp:TableCell ID="tcr0c2" runat="server">
                            <asp:Label ID="lblSQs" runat="server" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr0c3" runat="server">
                            <asp:UpdateProgress ID="udpAddOwn" runat="server" AssociatedUpdatePanelID="upnlAddQOwn">
                                <ProgressTemplate>
                                    <asp:Label runat="server" meta:resourcekey="lblPleaseWaitResource1" />
                                </ProgressTemplate>
                            </asp:UpdateProgress>
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="tr1" runat="server">
                        <asp:TableCell ID="tcr1c1" runat="server">
                            <asp:Label ID="Label10" runat="server" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr1c2" runat="server">
                            <asp:Label ID="lblQ" runat="server" />
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="tr2" runat="server">
                        <asp:TableCell ID="tcr2c1" runat="server">
                            <asp:Label ID="Label7" runat="server" AssociatedControlID="tbAnswer" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr2c2" runat="server">
                            <asp:TextBox ID="tbAnswer" runat="server" MaxLength="256" autocomplete="off" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr2c3" runat="server">
                            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="tbAnswer" Display="Dynamic" />
                            <asp:CustomValidator ID="ValSQAns" runat="server" ControlToValidate="tbAnswer" Display="Dynamic"
                                OnServerValidate="ValSQAns_ServerValidate" />
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="trOHint" runat="server" Visible="false">
                        <asp:TableCell ID="tcr3c1" runat="server">
                            <asp:Label ID="Label9" runat="server" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr3c2" runat="server">
                            <asp:Label ID="lblHint" runat="server" />
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="tr4" runat="server">
                        <asp:TableCell ID="tcr4c1" runat="server" />
                        <asp:TableCell ID="tcr4c2" runat="server">
                            <asp:Button ID="btnSubmitAns" runat="server" />
                        </asp:TableCell>
                        <asp:TableCell ID="tcr4c3" runat="server">
                            <asp:Label ID="lblFailureTextSQ" runat="server" />
                        </asp:TableCell>
                    </asp:TableRow>
                    <asp:TableRow ID="tr5" runat="server">
                        <asp:TableCell ID="tcr5c1" runat="server" />
                        <asp:TableCell ID="tcr5c2" runat="server">
                            <asp:Button ID="btnAnotherQ" runat="server" CausesValidation="false" />
                        </asp:TableCell>
                    </asp:TableRow>
                </asp:Table>
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
    <asp:Panel ID="pnlAddQNotes" runat="server">
        <p><asp:Label ID="Label11" runat="server" Text="Answers are checked without regard to letter case or extra spaces." /></p>
        <p><asp:Label ID="Label12" runat="server" Text="Use Another Question if you do not remember this answer." /></p>
        <p><asp:Label ID="Label13" runat="server" Text="Too many wrong answers lock password reset for a while." /></p>
    </asp:Panel>
</asp:Content>
