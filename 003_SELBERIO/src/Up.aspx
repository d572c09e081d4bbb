<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.Up" %>
<html>
<head>
<link rel="stylesheet" type="text/css" href="themes/<%= Session("SK_THEME") %>/style.css?v=<%= JS_CSS_VERSION %>">
<script type="text/javascript" src="selberio.js?v=<%= JS_CSS_VERSION %>"></script>
</head>
<body>
<script type="text/javascript"><% TopPart() %></script>
</body>
</html>
