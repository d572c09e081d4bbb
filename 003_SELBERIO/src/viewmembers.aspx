<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.viewmembers" %>
<html>
<head><title>Members</title></head>
<body>
<div id="NEtFrameworkNotInstalled" runat="server">ASP.NET is not running on this server.</div>
<form id="membersform" method="post" runat="server">
<div id="ADMININPUT" runat="server">
  <table>
    <tr><td>Administrator name</td><td><input type="text" id="inputadminname" runat="server" /></td></tr>
    <tr><td>Password</td><td><input type="password" id="inputadminpass" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="sendnamepass" Text="Log in" OnClick="CheckAdminNamepass" runat="server" /></td></tr>
  </table>
  <asp:Literal id="WRONGCOMBINATION" runat="server" />
</div>
<div id="INPUT" runat="server">
  <a href="adminpanel.aspx">Administration</a> | <a href="groupsaccounts.aspx">Groups</a> | File: <asp:Label id="shownUSERSANDGROUPSINFOFILE" runat="server" />
  <p><asp:Label id="Addlabel" runat="server" />
    <asp:Label id="SelectLabel" Text="User:" runat="server" />
    <asp:DropDownList id="userslst" runat="server" />
    <asp:Button id="addnewuserbutton" Text="Add to group" OnClick="AddNewUser" runat="server" /></p>
  <asp:Label id="lblinfo" runat="server" />
  <asp:DataGrid id="grid" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10"
    OnDeleteCommand="gridusers_DeleteCommand" OnPageIndexChanged="gridusers_PageIndexChanged">
    <Columns>
      <asp:BoundColumn DataField="id" HeaderText="Id" />
      <asp:BoundColumn DataField="name" HeaderText="Member" />
      <asp:ButtonColumn Text="Remove" CommandName="Delete" />
    </Columns>
  </asp:DataGrid>
</div>
</form>
</body>
</html>
