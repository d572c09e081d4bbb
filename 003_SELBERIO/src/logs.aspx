<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.logs" %>
<html>
<head><title>Logs</title></head>
<body>
<form id="logsform" method="post" runat="server">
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
  <asp:Calendar id="cal" runat="server" />
  <asp:Label id="lblinfo" runat="server" />
  <asp:DataGrid id="grid" runat="server" AllowSorting="True" OnSortCommand="gridusers_SortCommand" />
</div>
</form>
</body>
</html>
