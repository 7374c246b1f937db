<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.SecuredPages_Setup" MasterPageFile="~/MasterLink2Setup.master" Title="Security Questions" %>
<%@ Register TagPrefix="sspr" Namespace="System.Web.UI.HtmlControls" Assembly="SSPR" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2SForm" runat="server">
    <asp:Panel ID="pnlMotd" runat="server">
        <h2>Your security questions</h2>
        <p>Add the questions and answers you will use to reset your password, and an e-mail address for alerts.</p>
    </asp:Panel>
    <sspr:HtmlIframe ID="ifrmMotd" runat="server" Visible="false" width="100%" frameborder="0" />

    <asp:Panel ID="pnlError" runat="server" Visible="false">
        <p><asp:Label ID="lblError" runat="server" /></p>
    </asp:Panel>

    <asp:Panel ID="pnlWarnAccnt1" runat="server">
        <p>Anyone who knows your answers can reset your password: choose answers that others cannot guess or look up.</p>
    </asp:Panel>
    <asp:Panel ID="pnlWarnings1" runat="server">
        <p>This session ends after a period without activity; changes not yet saved are then lost.</p>
    </asp:Panel>

    <h3>Instructions</h3>
    <p><asp:Label ID="lblInstr2" runat="server" /></p>
    <p><asp:Label ID="lblNumQuests" runat="server" /></p>
    <asp:Panel ID="pnlWarnAccnt2" runat="server"><br /></asp:Panel>
    <asp:Panel ID="pnlWarnings2" runat="server"><br /></asp:Panel>
    <p><asp:Label ID="lblSessionExpires" runat="server" /></p>

    <h3>Your questions</h3>
    <asp:RadioButtonList ID="rblQuestions" runat="server" />
    <p><asp:Button ID="btnDelQ" runat="server" Text="Delete the chosen question" /></p>

    <asp:Panel ID="pnlAddQsMsg" runat="server" Visible="false">
        <p>Add a question:</p>
    </asp:Panel>
    <asp:Panel ID="pnlAddQs" runat="server" Visible="false">
        <p>Question: <asp:DropDownList ID="ddlCQuests" runat="server" /></p>
        <p>Answer: <asp:TextBox ID="tbAnsCanned" runat="server" /></p>
        <p>Hint: <asp:TextBox ID="tbHintCanned" runat="server" MaxLength="127" /></p>
        <p><asp:Button ID="btnAddCanned" runat="server" Text="Add this question" /></p>
    </asp:Panel>
    <asp:Panel ID="pnlComposeOwnQ" runat="server" Visible="false">
        <p>Or write your own question:</p>
        <p>Question: <asp:TextBox ID="tbQOwn" runat="server" MaxLength="127" /></p>
        <p>Answer: <asp:TextBox ID="tbAnsOwn" runat="server" /></p>
        <p>Hint: <asp:TextBox ID="tbHintOwn" runat="server" MaxLength="127" /></p>
        <p><asp:Button ID="btnAddOwn" runat="server" Text="Add my question" /></p>
    </asp:Panel>

    <h3>E-mail</h3>
    <asp:Panel ID="pnlADEmail" runat="server" Visible="false">
        <p>Main address: <asp:Label ID="lblEmailMain" runat="server" /></p>
    </asp:Panel>
    <p><asp:Label ID="lblEmailInstructions" runat="server" /></p>
    <p>
        Additional address: <asp:TextBox ID="tbEmailAddl" runat="server" />
        <asp:Button ID="btnUpdateEmail" runat="server" Text="Update e-mail" />
    </p>
    <p><asp:Label ID="lblEmailResult" runat="server" /></p>

    <p><asp:Label ID="lblDomSecurity" runat="server" /></p>

    <asp:UpdateProgress ID="PageUpdateProgress" runat="server">
        <ProgressTemplate>
            <asp:Label runat="server" meta:resourcekey="LabelResource1" />
        </ProgressTemplate>
    </asp:UpdateProgress>
</asp:Content>
