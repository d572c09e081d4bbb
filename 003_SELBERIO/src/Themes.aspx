<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.Themes" %>
<script runat="server">
    ' One list column: its checkbox <field>c and width <field>w, filled from the stored settings.
    Function ColumnRow(ByVal field As String, ByVal setting As String, ByVal label As String) As String
        Return "<tr><td>" & Server.HtmlEncode(label) & "</td><td><input type=""checkbox"" name=""" & field & "c"" value=""1""" & _
            IIf(GetSettingsValue(Session("SK_SETTINGS"), setting & "_checked") = "1", " checked", "") & "></td><td><input type=""text"" size=""4"" name=""" & _
            field & "w"" value=""" & Server.HtmlEncode(GetSettingsValue(Session("SK_SETTINGS"), setting & "_width")) & """></td></tr>"
    End Function
    Function Box(ByVal field As String, ByVal ticked As Boolean, ByVal label As String) As String
        Return "<input type=""checkbox"" name=""" & field & """ value=""1""" & IIf(ticked, " checked", "") & "> " & Server.HtmlEncode(label) & "<br>"
    End Function
</script>
<html>
<head>
<link rel="stylesheet" type="text/css" href="themes/<%= Session("SK_THEME") %>/style.css?v=<%= JS_CSS_VERSION %>">
</head>
<body>
<form id="themesform" method="post" runat="server">
<table>
<tr><td><%= Session("SK_LANGUAGE").GetText("THEME") %></td><td><asp:DropDownList id="lstTheme" runat="server" /></td></tr>
<tr><td><%= Session("SK_LANGUAGE").GetText("LANGUAGE") %></td><td><asp:DropDownList id="lstLanguage" runat="server" /></td></tr>
</table>
<p>
<%= Box("cx1", GetSettingsValue(Session("SK_SETTINGS"), "SHOWMENUBAR") = "no", Session("SK_LANGUAGE").GetText("HIDE_MENUBAR")) %>
<%= Box("cx2", GetSettingsValue(Session("SK_SETTINGS"), "SHOWTOOLBAR") = "no", Session("SK_LANGUAGE").GetText("HIDE_TOOLBAR")) %>
<%= Box("cx3", GetSettingsValue(Session("SK_SETTINGS"), "SHOWLOCATION") = "no", Session("SK_LANGUAGE").GetText("HIDE_LOCATION")) %>
<%= Box("cx4", GetSettingsValue(Session("SK_SETTINGS"), "SHOWSTATUS") = "no", Session("SK_LANGUAGE").GetText("HIDE_STATUS")) %>
<% If Not ISADVERSION Then %><%= Box("showused", GetSettingsValue(Session("SK_SETTINGS"), "SHOW_USED_SPACE") = "yes", Session("SK_LANGUAGE").GetText("SHOW_USED_SPACE")) %><% End If %>
<%= Box("showtree", GetSettingsValue(Session("SK_SETTINGS"), "SHOW_FOLDERS_TREE") = "yes" OrElse (GetSettingsValue(Session("SK_SETTINGS"), "SHOW_FOLDERS_TREE") = "" AndAlso SHOW_FOLDERS_TREE), Session("SK_LANGUAGE").GetText("SHOW_FOLDERS_TREE")) %>
</p>
<table>
<tr><th><%= Session("SK_LANGUAGE").GetText("COLUMN") %></th><th><%= Session("SK_LANGUAGE").GetText("SHOWN") %></th><th><%= Session("SK_LANGUAGE").GetText("WIDTH") %></th></tr>
<%= ColumnRow("size", "SystemSize", Session("SK_LANGUAGE").GetText("COMMON", "SIZE")) %>
<%= ColumnRow("DM", "SystemDM", Session("SK_LANGUAGE").GetText("COMMON", "DATE_MODIFIED")) %>
<%= ColumnRow("DC", "SystemDC", Session("SK_LANGUAGE").GetText("COMMON", "DATE_CREATED")) %>
<%= ColumnRow("DA", "SystemDA", Session("SK_LANGUAGE").GetText("COMMON", "DATE_ACCESSED")) %>
<% If Session("SK_CURRENT_FOLDER").CanReadProperties Then %><%= ColumnRow("CP", "SystemCP", Session("SK_LANGUAGE").GetText("COMMON", "ALL_PROPERTIES")) %><% End If %>
<% Dim pc As Integer = 1
   For Each p As Object In Session("SK_CURRENT_FOLDER").Properties
       If String.Compare(p.Name, "CUSTOM", True) <> 0 Then %><%= ColumnRow("p" & pc, p.Name, p.Name) %><% pc = pc + 1
       End If
   Next %>
</table>
<asp:Button id="btnsave" runat="server" />
<asp:Label id="lblinfo" runat="server" />
</form>
</body>
</html>
