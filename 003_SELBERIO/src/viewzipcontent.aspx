<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.viewzipcontent" %>
<html>
<head><title><%= Server.HtmlEncode(Session("SK_ZIP_CONTENT_FILE")) %></title></head>
<body>
<% If Session("SK_CURRENT_FOLDER").CanUnzip Then
      If Request.QueryString("fromzip") <> "" Then %>
<p><%= Server.HtmlEncode(Session("SK_ERROR_MESSAGE")) %></p>
<%       Session("SK_ERROR_MESSAGE") = ""
      End If
      If Session("SK_ZIP_CONTENT_FILE") <> "" Then
         Dim zip As New dzlib.CDZIPLib.CDUnZipNET()
         zip.ZIPFile = Session("SK_ZIP_CONTENT_PATH") & Session("SK_ZIP_CONTENT_FILE")
         zip.ActionDZ = dzlib.CDZIPLib.CDUnZipNET.DUZACTION.UNZIP_COUNTALLZIPMEMBERS %>
<p><%= Server.HtmlEncode(Session("SK_ZIP_CONTENT_FILE")) %></p>
<p><%= Server.HtmlEncode(Main.UnZipErrorMessage(zip.ErrorCode)) %></p>
<form method="post" action="extractcontent.aspx">
<table>
<tr><th></th><th><%= Session("SK_LANGUAGE").GetText("COMMON", "FILE") %></th><th><%= Session("SK_LANGUAGE").GetText("COMMON", "SIZE") %></th></tr>
<%       For i As Integer = 1 To zip.ReturnCount
            zip.UnZIPIndex = i - 1
            zip.ActionDZ = dzlib.CDZIPLib.CDUnZipNET.DUZACTION.UNZIP_GETINDEXEDZIPINFO %>
<tr><td><input type="checkbox" name="h<%= i %>" value="1"></td><td><%= Server.HtmlEncode(zip.zi_FileName) %></td><td><%= zip.zi_oSize %></td></tr>
<%       Next %>
</table>
<p><input type="checkbox" name="overwrite" value="1"> <%= Session("SK_LANGUAGE").GetText("OVERWRITE") %></p>
<input type="submit" value="<%= Session("SK_LANGUAGE").GetText("EXTRACT") %>">
<input type="submit" value="<%= Session("SK_LANGUAGE").GetText("DELETE") %>" formaction="extractcontent.aspx?delete=1">
</form>
<%    End If
   End If %>
</body>
</html>
