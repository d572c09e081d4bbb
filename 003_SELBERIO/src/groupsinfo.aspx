<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.groupsinfo" %>
<html>
<head><title>Users and groups of the domain</title></head>
<body>
<div id="NEtFrameworkNotInstalled" runat="server">ASP.NET is not running on this server.</div>
<form id="groupsinfoform" method="post" runat="server">
<div id="ADMININPUT" runat="server">
  <table>
    <tr><td>Administrator name</td><td><input type="text" id="inputadminname" runat="server" /></td></tr>
    <tr><td>Password</td><td><input type="password" id="inputadminpass" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="sendnamepass" Text="Log in" OnClick="CheckAdminNamepass" runat="server" /></td></tr>
  </table>
  <asp:Literal id="WRONGCOMBINATION" runat="server" />
</div>
<div id="INPUT" runat="server">
  <a href="adminpanel.aspx">Administration</a>
  <asp:Literal id="output" runat="server" />
</div>
</form>
</body>
</html>
