<%@ Page Language="C#" AutoEventWireup="false" Inherits="SSPR.ErrorPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Error</title>
</head>
<body>
    <form id="form1" runat="server">
        <p>Sorry, an error has occurred and your request could not be completed.</p>
        <p><a href="Default.aspx">Start again</a></p>
    </form>
</body>
</html>
