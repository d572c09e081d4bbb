<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.main1" %>
<html>
<head><title>SELBERIO</title></head>
<frameset rows="<%= IIf(Session("SK_WINDOW_SETTINGS").ShowToolbar = "no", "0", "60") %>,*,0" border="0">
  <frame name="Up" src="Up.aspx" scrolling="no">
<% If Session("SK_SHOW_FOLDERS_TREE") Then %>
  <frameset cols="220,*">
    <frame name="Tree" src="tree.aspx">
    <frame name="list" src="list.aspx">
  </frameset>
<% Else %>
  <frame name="list" src="list.aspx">
<% End If %>
  <frame name="hidden" src="WhitePage.aspx" noresize>
</frameset>
</html>
