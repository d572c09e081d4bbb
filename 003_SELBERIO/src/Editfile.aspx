<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.Editfile" %>
<html><head><title><%= Server.HtmlEncode(FileName) %></title></head>
<body>
<%= Message %>
<form method="post" action="savefile.aspx">
<input type="hidden" name="file" value="<%= Server.HtmlEncode(FileName) %>">
<textarea name="textfield" rows="30" cols="100">
<%= Server.HtmlEncode(FileText) %></textarea>
<input type="submit" value="<%= Session("SK_LANGUAGE").GetText("EDITFILE", "SAVE") %>">
</form>
<a href="list.aspx"><%= Session("SK_LANGUAGE").GetText("EDITFILE", "BACK") %></a>
</body></html>
