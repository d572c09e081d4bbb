<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.Tree" %>
<html>
<head>
<link rel="stylesheet" type="text/css" href="themes/<%= Session("SK_THEME") %>/style.css?v=<%= JS_CSS_VERSION %>">
<script type="text/javascript" src="selberio.js?v=<%= JS_CSS_VERSION %>"></script>
</head>
<body>
<asp:Literal id="output" runat="server" />
</body>
</html>
