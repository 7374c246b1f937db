<%@ Page Language="C#" AutoEventWireup="false" EnableViewState="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>HTTPS Required</title>
</head>
<body>
    <p>This page must be opened over a secure (HTTPS) connection.</p>
    <p>Please use an address that begins with https://</p>
</body>
</html>
