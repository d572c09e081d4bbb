<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.groupsaccounts" %>
<html>
<head><title>Groups</title></head>
<body>
<div id="NEtFrameworkNotInstalled" runat="server">ASP.NET is not running on this server.</div>
<form id="groupsform" method="post" runat="server">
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
    <tr><td>Group name</td><td><asp:TextBox id="inputname" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="addnewgroupbutton" Text="Add group" OnClick="AddNewGroup" runat="server" />
      <asp:Button Text="Reset" OnClick="ResetGroup" runat="server" /></td></tr>
  </table>
  <asp:Label id="lblinfo" runat="server" />
  <asp:DataGrid id="grid" runat="server" AutoGenerateColumns="False" AllowSorting="True"
    OnEditCommand="gridusers_EditCommand" OnUpdateCommand="gridusers_UpdateCommand" OnCancelCommand="gridusers_CancelCommand"
    OnDeleteCommand="gridusers_DeleteCommand" OnSortCommand="gridusers_SortCommand">
    <Columns>
      <asp:BoundColumn DataField="name" HeaderText="Group" SortExpression="name" ReadOnly="True" />
      <asp:TemplateColumn HeaderText="New name">
        <EditItemTemplate><asp:Literal id="txtoldname" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "name") %>' />:
          <asp:TextBox id="txtname" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "name") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Members">
        <ItemTemplate><asp:Button id="butselect" Text="Members" OnCommand="SelectBtn_Click" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "name") %>' runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:EditCommandColumn EditText="Rename" UpdateText="Update" CancelText="Cancel" />
      <asp:ButtonColumn Text="Delete" CommandName="Delete" />
    </Columns>
  </asp:DataGrid>
</div>
</form>
</body>
</html>
