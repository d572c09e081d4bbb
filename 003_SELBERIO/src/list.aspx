<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.list" %>
<% Dim L As Object = Session("SK_LANGUAGE")
   Dim F As Object = Session("SK_CURRENT_FOLDER")
   Dim Here As String = Session("SK_ROOT_NAME") & Session("SK_DIR") & SlForDir(Session("SK_DIR"))
   Dim Bars As Object = Session("SK_WINDOW_SETTINGS") %>
<html>
<head>
<link rel="stylesheet" type="text/css" href="themes/<%= Session("SK_THEME") %>/style.css?v=<%= JS_CSS_VERSION %>">
</head>
<body>
<% If ErrorMessage <> "" Then %><p class="error"><%= ErrorMessage %></p><% End If %>
<% If Request.QueryString("RNDIND") <> "" And USE_FTP_UPLOAD_DOWNLOAD Then %>
<p><a href="<%= HTTPCorrectPath(FTP_SERVER_GLOBAL_NAME) & IIf(FTP_FOLDER_NAME <> "", FTP_FOLDER_NAME & "/", "") & "SELBERIO/" & Session("SK_TEMP_IND") & "/" & Server.UrlEncode(Request.QueryString("RNDIND")) %>"><%= L.GetText("FTP_DOWNLOAD") %></a></p>
<% End If %>
<% If Bars.ShowLocation = "yes" Then %>
<form id="location" method="post" action="goto.aspx">
<input type="text" name="fullpath" size="60" value="<%= Server.HtmlEncode(Session("SK_ROOT_NAME") & Session("SK_DIR")) %>">
<input type="submit" value="<%= L.GetText("GO") %>">
</form>
<% End If %>
<% If UsedSpace <> "" Then %><p><%= L.GetText("USED_SPACE") %> <%= UsedSpace %></p><% End If %>
<form id="list" method="post" action="copy.aspx">
<table>
<tr><th></th><th></th>
<th align="left"><a href="sort.aspx?sorttype=name"><%= L.GetText("NAME") %></a></th>
<% For Each c As Object In Session("SK_COLUMNS")
     If c.Show Then %>
<th width="<%= c.Width %>" align="<%= c.Align %>"><a href="sort.aspx?sorttype=<%= Server.UrlEncode(c.Name) %>"><%= Server.HtmlEncode(c.Name) %></a></th>
<%   End If
   Next %>
<th></th></tr>
<% If Session("SK_DIR") <> "" Then %>
<tr><td></td><td><img src="images/folder.gif" width="16" height="16"></td>
<td><button type="submit" formaction="goto.aspx" name="fullpath" value="<%= Server.HtmlEncode(Session("SK_ROOT_NAME") & GetDir(Session("SK_DIR"))) %>">..</button></td></tr>
<% End If %>
<% For n As Integer = 0 To Items.Count - 1
     Dim info As Object = Items(n) %>
<tr><td><input type="hidden" name="i<%= n %>" value="<%= Server.HtmlEncode(info.Name) %>"><input type="hidden" id="id<%= n %>" name="id<%= n %>" value="0"><input type="checkbox" onclick="document.getElementById('id<%= n %>').value = this.checked ? '1' : '0'"></td>
<% If info.Itemtype = FileFoldType.FOLDER_TYPE Then %>
<td><img src="images/folder.gif" width="16" height="16"></td>
<td><button type="submit" formaction="goto.aspx" name="fullpath" value="<%= Server.HtmlEncode(Here & info.Name) %>"><%= Server.HtmlEncode(info.Name) %></button></td>
<% Else %>
<td><img src="images/<%= GetImageExt(info.Ext).Image %>" width="16" height="16"></td>
<td><a href="<%= DownloadUrl(info.Name) %>"><%= Server.HtmlEncode(info.Name) %></a></td>
<% End If %>
<% For i As Integer = 0 To Session("SK_COLUMNS").Count - 1
     Dim c As Object = Session("SK_COLUMNS")(i)
     If c.Show Then %>
<td width="<%= c.Width %>" align="<%= c.Align %>" style="color:<%= c.Color %>"><%= CellText(info, i) %></td>
<%   End If
   Next %>
<td>
<% If IsViewable(info.Ext) And info.Itemtype = FileFoldType.FILE_TYPE Then %><a href="getfile.aspx?view=1&file=<%= Server.UrlEncode(info.Name) %>" target="_blank"><%= L.GetText("VIEW") %></a> <% End If %>
<% If IsEditable(info.Ext) And info.Itemtype = FileFoldType.FILE_TYPE Then %><a href="Editfile.aspx?file=<%= Server.UrlEncode(info.Name) %>"><%= L.GetText("EDIT") %></a> <% End If %>
<% If info.Ext = "ZIP" And info.Itemtype = FileFoldType.FILE_TYPE And F.CanUnzip Then %><a href="viewzipcontent.aspx?file=<%= Server.UrlEncode(info.Name) %>"><%= L.GetText("CONTENT") %></a> <% End If %>
<a href="onefileprop.aspx?fileorfolder=<%= Server.UrlEncode(Session("SK_DIR") & SlForDir(Session("SK_DIR")) & info.Name) %>"><%= L.GetText("INFO") %></a>
<% If F.CanReadProperties And F.CanAddProperties Then %><a href="addproperties.aspx?fileorfolder=<%= Server.UrlEncode(info.Name) %>"><%= L.GetText("PROPERTIES") %></a> <% End If %>
</td></tr>
<% Next %>
</table>
<% If Bars.ShowMenubar = "yes" Then %>
<p>
<% If F.CanModify And F.CanZip Then %>
<%= L.GetText("ZIP_NAME") %> <input type="text" name="zipname">
<button type="submit" formaction="createnewzip.aspx"><%= L.GetText("NEW_ZIP") %></button>
<button type="submit" formaction="createnewzip.aspx?select=1"><%= L.GetText("SELECT_ZIP") %></button>
<button type="submit" formaction="addtozip.aspx?createnewzip=1"><%= L.GetText("ZIP_TO_NEW") %></button>
<% If Session("SK_ZIP_NAME") <> "" Then %><button type="submit" formaction="addtozip.aspx"><%= String.Format(L.GetText("ADD_TO_ZIP"), Server.HtmlEncode(GetName(Session("SK_ZIP_NAME")))) %></button><% End If %>
<br>
<% End If %>
<% If F.CanModify Then %>
<button type="submit" formaction="copy.aspx"><%= L.GetText("COPY") %></button>
<button type="submit" formaction="cut.aspx"><%= L.GetText("CUT") %></button>
<button type="submit" formaction="delete.aspx"><%= L.GetText("DELETE") %></button>
<% If Session("SK_ITEMS_IN_BUFFER").Count > 0 Then %><a href="paste.aspx"><%= L.GetText("PASTE") %></a> <% End If %>
<% End If %>
<% If USE_FTP_UPLOAD_DOWNLOAD Then %><button type="submit" formaction="ftpdownload.aspx"><%= L.GetText("FTP_DOWNLOAD") %></button><% End If %>
</p>
<% End If %>
</form>
<% If Bars.ShowMenubar = "yes" And F.CanModify Then %>
<form id="rename" method="post" action="rename.aspx">
<%= L.GetText("RENAME") %> <select name="targetname"><% For Each info As Object In Items %><option><%= Server.HtmlEncode(info.Name) %></option><% Next %></select>
<%= L.GetText("TO") %> <input type="text" name="newname"> <input type="submit" value="<%= L.GetText("RENAME") %>">
</form>
<form id="newfile" method="post" action="createnewfile.aspx">
<input type="text" name="newfilename"> <input type="submit" value="<%= L.GetText("NEW_FILE") %>">
</form>
<form id="newfolder" method="post" action="createnewfolder.aspx">
<input type="text" name="newfoldername"> <input type="submit" value="<%= L.GetText("NEW_FOLDER") %>">
</form>
<% If F.CanUnzip Then %>
<form id="extract" method="post" action="extractzip.aspx">
<%= L.GetText("EXTRACT") %> <select name="zipname"><% For Each info As Object In Items
     If info.Ext = "ZIP" And info.Itemtype = FileFoldType.FILE_TYPE Then %><option><%= Server.HtmlEncode(info.Name) %></option><% End If
   Next %></select>
<%= L.GetText("INTO") %> <input type="text" name="newfoldername" size="40" value="<%= Server.HtmlEncode(Here) %>"> <input type="submit" value="<%= L.GetText("EXTRACT") %>">
</form>
<% End If %>
<% End If %>
<% If Bars.ShowStatus = "yes" Then %><p><%= String.Format(L.GetText("ITEMS"), Items.Count) %></p><% End If %>
</body>
</html>
