<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.usersaccounts" %>
<html>
<head><title>Users</title></head>
<body>
<div id="NEtFrameworkNotInstalled" runat="server">ASP.NET is not running on this server.</div>
<form id="usersform" method="post" runat="server">
<div id="ADMININPUT" runat="server">
  <table>
    <tr><td>Administrator name</td><td><input type="text" id="inputadminname" runat="server" /></td></tr>
    <tr><td>Password</td><td><input type="password" id="inputadminpass" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="sendnamepass" Text="Log in" OnClick="CheckAdminNamepass" runat="server" /></td></tr>
  </table>
  <asp:Literal id="WRONGCOMBINATION" runat="server" />
</div>
<div id="INPUT" runat="server">
  <a href="adminpanel.aspx">Administration</a> | File: <asp:Label id="shownUSERSANDGROUPSINFOFILE" runat="server" />
  <table>
    <tr><td>Name</td><td><asp:TextBox id="inputname" runat="server" /></td></tr>
    <tr><td>Password</td><td><asp:TextBox id="inputpassword" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="addnewuserbutton" Text="Add user" OnClick="AddNewUser" runat="server" />
      <asp:Button Text="Reset" OnClick="ResetUser" runat="server" /></td></tr>
  </table>
  <asp:Label id="lblinfo" runat="server" />
  <asp:DataGrid id="grid" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True" PageSize="10"
    OnEditCommand="gridusers_EditCommand" OnUpdateCommand="gridusers_UpdateCommand" OnCancelCommand="gridusers_CancelCommand"
    OnDeleteCommand="gridusers_DeleteCommand" OnSortCommand="gridusers_SortCommand" OnPageIndexChanged="gridusers_PageIndexChanged">
    <Columns>
      <asp:BoundColumn DataField="id" HeaderText="Id" SortExpression="id" ReadOnly="True" />
      <asp:TemplateColumn HeaderText="Name" SortExpression="name">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "name") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtname" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "name") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Password">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "password") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtpassword" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "password") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:EditCommandColumn EditText="Edit" UpdateText="Update" CancelText="Cancel" />
      <asp:ButtonColumn Text="Delete" CommandName="Delete" />
    </Columns>
  </asp:DataGrid>
</div>
</form>
</body>
</html>
