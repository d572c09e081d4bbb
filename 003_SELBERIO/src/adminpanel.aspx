<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.adminpanel" %>
<html>
<head><title>SELBERIO administration</title></head>
<body>
<div id="NEtFrameworkNotInstalled" runat="server">ASP.NET is not running on this server.</div>
<form id="adminform" method="post" runat="server">
<div id="ADMININPUT" runat="server">
  <table>
    <tr><td>Administrator name</td><td><input type="text" id="inputadminname" runat="server" /></td></tr>
    <tr><td>Password</td><td><input type="password" id="inputadminpass" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="sendnamepass" Text="Log in" OnClick="CheckAdminNamepass" runat="server" /></td></tr>
  </table>
  <asp:Literal id="WRONGCOMBINATION" runat="server" />
</div>
<div id="INPUT" runat="server">
  <table>
    <tr id="usersandgroupscell" runat="server"><td><a href="usersaccounts.aspx">Users</a> | <a href="groupsaccounts.aspx">Groups and their members</a></td></tr>
    <tr><td><a href="usermanager.aspx">Folders of users and groups</a></td></tr>
    <tr><td><a href="groupsinfo.aspx">Users and groups of the domain (Active Directory edition)</a></td></tr>
    <tr><td><a href="logs.aspx">Logs</a></td></tr>
  </table>
</div>
</form>
</body>
</html>
