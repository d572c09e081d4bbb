<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.findfile" %>
<html>
<head>
<link rel="stylesheet" type="text/css" href="themes/<%= Session("SK_THEME") %>/style.css?v=<%= JS_CSS_VERSION %>">
<script type="text/javascript" src="selberio.js?v=<%= JS_CSS_VERSION %>"></script>
</head>
<body>
<form method="post" action="findfile.aspx">
<%= Session("SK_LANGUAGE").GetText("PATTERN") %> <input type="text" name="pattern" value="<%= Server.HtmlEncode(Request.Form("pattern")) %>">
<input type="submit" value="<%= Session("SK_LANGUAGE").GetText("FIND") %>">
</form>
<% If Request.Form("pattern") <> "" Then
    myRegEx = New System.Text.RegularExpressions.Regex("^" & System.Text.RegularExpressions.Regex.Escape(Request.Form("pattern")).Replace("\*", ".*").Replace("\?", ".") & "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) %>
<script type="text/javascript">
<% recurse("") %>
</script>
<p><%= String.Format(Session("SK_LANGUAGE").GetText("FOUND"), total) %></p>
<% End If %>
<p><a href="list.aspx"><%= Session("SK_LANGUAGE").GetText("BACK") %></a></p>
</body>
</html>
