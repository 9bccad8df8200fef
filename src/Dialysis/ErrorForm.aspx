<%@ Page Language="VB" %>
<html>
<head>
    <title>Error</title>
</head>
<body>
    <h1 style="font-family: verdana; font-size: 13px; color: #c00;"><%= Server.HtmlEncode(Request("Message")) %></h1>
</body>
</html>
