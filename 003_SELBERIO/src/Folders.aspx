<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.Folders" %>
<html>
<head>
<link rel="stylesheet" type="text/css" href="themes/<%= Session("SK_THEME") %>/style.css?v=<%= JS_CSS_VERSION %>">
</head>
<body>
<h3><%= Session("SK_LANGUAGE").GetText("TITLE") %></h3>
<table>
<% For i As Integer = 0 To Session("SK_FOLDERS").Length - 1 %>
<tr><td><a href="Default.aspx?goto=<%= i %>" target="_top"><%= Server.HtmlEncode(Session("SK_FOLDERS")(i).folderName) %></a></td>
<td><%= Server.HtmlEncode(Session("SK_FOLDERS")(i).Description) %></td></tr>
<% Next %>
</table>
</body>
</html>
