<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.onefileprop" %>
<html>
<head>
<link rel="stylesheet" type="text/css" href="themes/<%= Session("SK_THEME") %>/style.css?v=<%= JS_CSS_VERSION %>">
</head>
<body>
<asp:Literal id="lblerror" runat="server" />
<% If ShortName <> "" Then %>
<form method="post" action="onefileprop.aspx">
<input type="hidden" name="fileorfolder" value="<%= Server.HtmlEncode(Name) %>">
<input type="hidden" name="already" value="1">
<table>
<tr><td><%= Session("SK_LANGUAGE").GetText("NAME") %></td><td><%= Server.HtmlEncode(ShortName) %></td></tr>
<tr><td><%= Session("SK_LANGUAGE").GetText("TYPE") %></td><td><%= Server.HtmlEncode(FType) %></td></tr>
<tr><td><%= Session("SK_LANGUAGE").GetText("COMMON", "SIZE") %></td><td><%= FormatSize(Size) %></td></tr>
<tr><td><%= Session("SK_LANGUAGE").GetText("COMMON", "DATE_MODIFIED") %></td><td><%= DateMod %></td></tr>
<tr><td><%= Session("SK_LANGUAGE").GetText("COMMON", "DATE_CREATED") %></td><td><%= DateCreated %></td></tr>
<tr><td><%= Session("SK_LANGUAGE").GetText("ATTRIBUTES") %></td><td><%= GetAttribStr(Attrib) %></td></tr>
<% If Session("SK_CURRENT_FOLDER").CanSetAttrib And Session("SK_CURRENT_FOLDER").CanModify Then %>
<tr><td></td><td><input type="checkbox" name="readonly" value="1"<%= IIf((Attrib And 1) <> 0, " checked", "") %>> ReadOnly
<input type="checkbox" name="hidden" value="1"<%= IIf((Attrib And 2) <> 0, " checked", "") %>> Hidden
<% If isFolder Then %><br><input type="checkbox" name="Sub" value="1"> <%= Session("SK_LANGUAGE").GetText("SUB") %><% End If %>
<br><input type="submit" value="<%= Session("SK_LANGUAGE").GetText("SET") %>"></td></tr>
<% End If %>
</table>
</form>
<% End If %>
<p><a href="list.aspx"><%= Session("SK_LANGUAGE").GetText("BACK") %></a></p>
</body>
</html>
