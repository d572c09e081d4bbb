<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.StartPage" %>
<html>
<head><title>SELBERIO</title></head>
<body>
<div id="NEtFrameworkNotInstalled" runat="server">ASP.NET is not running on this server.</div>
<form id="loginform" method="post" runat="server">
<table id="StandartLoginTable" runat="server">
  <tr><td>Name</td><td><asp:TextBox id="txtUsername" runat="server" /></td></tr>
  <tr><td>Password</td><td><asp:TextBox id="txtPassword" TextMode="Password" runat="server" /></td></tr>
  <tr><td></td><td><asp:ImageButton id="topButton" ImageUrl="images/login.gif" AlternateText="Log in" OnClick="topButton_Click" runat="server" /></td></tr>
</table>
<asp:Label id="lbl1" runat="server" />
</form>
</body>
</html>
