<%@ Page Language="C#" Async="true" AutoEventWireup="false" Inherits="SSPR.PageNotFound" MasterPageFile="~/MasterLink2Both.master" Title="Page Not Found" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cph2BForm" runat="server">
    <p>The page you asked for was not found.</p>
</asp:Content>
