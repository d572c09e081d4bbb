<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.usermanager" %>
<html>
<head><title>Folders of users and groups</title></head>
<body>
<div id="NEtFrameworkNotInstalled" runat="server">ASP.NET is not running on this server.</div>
<form id="usermanagerform" method="post" runat="server">
<div id="ADMININPUT" runat="server">
  <table>
    <tr><td>Administrator name</td><td><input type="text" id="inputadminname" runat="server" /></td></tr>
    <tr><td>Password</td><td><input type="password" id="inputadminpass" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="sendnamepass" Text="Log in" OnClick="CheckAdminNamepass" runat="server" /></td></tr>
  </table>
  <asp:Literal id="WRONGCOMBINATION" runat="server" />
</div>
<div id="INPUT" runat="server">
  <a href="adminpanel.aspx">Administration</a> | File: <asp:Label id="shownFOLDERSINFOFILE" runat="server" />
  <asp:Table id="Table1" runat="server">
    <asp:TableRow><asp:TableCell>Type:</asp:TableCell><asp:TableCell>
      <asp:DropDownList id="inputType" AutoPostBack="True" runat="server">
        <asp:ListItem Value="User">User</asp:ListItem>
        <asp:ListItem Value="Group">Group</asp:ListItem>
        <asp:ListItem Value="GroupsUnion">Groups union</asp:ListItem>
      </asp:DropDownList></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell id="UsernameCell" Text="User name:" /><asp:TableCell>
      <asp:DropDownList id="NameList" Visible="False" runat="server" />
      <asp:TextBox id="inputName" Visible="False" runat="server" />
      <asp:Button id="Getlist" Visible="False" Text="Get list" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Folder location:</asp:TableCell><asp:TableCell>
      <asp:TextBox id="inputLocation" runat="server" />
      <span id="ShowHomePath" runat="server"><asp:CheckBox id="inputHomeDirectory" Text="Home folder" AutoPostBack="True" runat="server" />
        <asp:Label id="lblDetectedHomeDirectory" runat="server" /></span></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Folder name:</asp:TableCell><asp:TableCell><asp:TextBox id="inputfolderName" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Description:</asp:TableCell><asp:TableCell><asp:TextBox id="inputDescription" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow id="TablerowQuota"><asp:TableCell>Disk quota:</asp:TableCell><asp:TableCell>
      <asp:TextBox id="inputQuotaInteger" Visible="False" runat="server" />
      <asp:DropDownList id="inputQuota" AutoPostBack="True" runat="server">
        <asp:ListItem Value="NO">NO</asp:ListItem>
        <asp:ListItem Value="MB">MB</asp:ListItem>
        <asp:ListItem Value="KB">KB</asp:ListItem>
        <asp:ListItem Value="BY">bytes</asp:ListItem>
      </asp:DropDownList></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Can modify:</asp:TableCell><asp:TableCell>
      <asp:DropDownList id="inputModify" runat="server"><asp:ListItem>YES</asp:ListItem><asp:ListItem>NO</asp:ListItem></asp:DropDownList></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Can upload:</asp:TableCell><asp:TableCell>
      <asp:DropDownList id="inputUpload" runat="server"><asp:ListItem>YES</asp:ListItem><asp:ListItem>NO</asp:ListItem></asp:DropDownList></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Can zip:</asp:TableCell><asp:TableCell>
      <asp:DropDownList id="inputZip" runat="server"><asp:ListItem>YES</asp:ListItem><asp:ListItem>NO</asp:ListItem></asp:DropDownList></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Can unzip:</asp:TableCell><asp:TableCell>
      <asp:DropDownList id="inputUnzip" runat="server"><asp:ListItem>YES</asp:ListItem><asp:ListItem>NO</asp:ListItem></asp:DropDownList></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Can set attributes:</asp:TableCell><asp:TableCell>
      <asp:DropDownList id="inputSetattrib" runat="server"><asp:ListItem>YES</asp:ListItem><asp:ListItem>NO</asp:ListItem></asp:DropDownList></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Max size of uploading file:</asp:TableCell><asp:TableCell>
      <asp:TextBox id="inputMaxfilesizeInteger" Visible="False" runat="server" />
      <asp:DropDownList id="inputMaxfilesize" AutoPostBack="True" runat="server">
        <asp:ListItem Value="NO">NO</asp:ListItem>
        <asp:ListItem Value="MB">MB</asp:ListItem>
        <asp:ListItem Value="KB">KB</asp:ListItem>
        <asp:ListItem Value="BY">bytes</asp:ListItem>
      </asp:DropDownList></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Prohibit extensions:</asp:TableCell><asp:TableCell><asp:TextBox id="inputUnuploaded" runat="server" /></asp:TableCell></asp:TableRow>
    <asp:TableRow><asp:TableCell>Properties:</asp:TableCell><asp:TableCell>
      <asp:DropDownList id="lstProperties" runat="server" />
      <asp:CheckBox id="chkPropertyCanRead" Text="Read" Checked="True" runat="server" />
      <asp:CheckBox id="chkPropertyCanWrite" Text="Write" Checked="True" runat="server" />
      <asp:Button id="btnAddProperty" Text="Add property" runat="server" />
      <asp:Label id="lblProperties" runat="server" /></asp:TableCell></asp:TableRow>
  </asp:Table>
  <asp:Button id="Button3" Text="Add folder" OnClick="AddPath" runat="server" />
  <asp:Button id="Button4" Text="Reset" OnClick="ResetUser" runat="server" />
  <asp:Button id="addnewuserbutton" Text="Save folders" OnClick="AddNewUser" runat="server" />
  <br><asp:Literal id="PathsTable" runat="server" />
  <br><asp:Label id="lblinfo" runat="server" />
  <asp:DataGrid id="grid" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True" PageSize="10"
    OnEditCommand="gridusers_EditCommand" OnUpdateCommand="gridusers_UpdateCommand" OnCancelCommand="gridusers_CancelCommand"
    OnDeleteCommand="gridusers_DeleteCommand" OnSortCommand="gridusers_SortCommand" OnPageIndexChanged="gridusers_PageIndexChanged">
    <Columns>
      <asp:BoundColumn DataField="name" HeaderText="Name" SortExpression="name" ReadOnly="True" />
      <asp:BoundColumn DataField="type" HeaderText="Type" SortExpression="type" ReadOnly="True" />
      <asp:TemplateColumn HeaderText="Folder locations">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "folderlocation") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtpath" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "folderlocation") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Folder names">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "foldername") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtpathnames" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "foldername") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Descriptions">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "description") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtdescription" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "description") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Quotas">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "quota") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtquota" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "quota") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Modify">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "modify") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtModify" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "modify") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Upload">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "upload") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtupload" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "upload") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Zip">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "zip") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtzip" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "zip") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Unzip">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "unzip") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtunzip" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "unzip") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Set attributes">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "setattrib") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtsetattrib" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "setattrib") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Max file sizes">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "maxfilesize") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtmaxfilesize" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "maxfilesize") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Prohibited extensions">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "unuploaded") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtunuploaded" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "unuploaded") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="Properties">
        <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "properties") %></ItemTemplate>
        <EditItemTemplate><asp:TextBox id="txtproperties" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "properties") %>' /></EditItemTemplate>
      </asp:TemplateColumn>
      <asp:EditCommandColumn EditText="Edit" UpdateText="Update" CancelText="Cancel" />
      <asp:ButtonColumn Text="Delete" CommandName="Delete" />
    </Columns>
  </asp:DataGrid>
</div>
</form>
</body>
</html>
