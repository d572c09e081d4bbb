<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.Upload" %>
<html>
<head><title>Upload</title></head>
<body>
<% If FTPMode And USE_FTP_UPLOAD_DOWNLOAD Then %>
<a href="<%= Server.HtmlEncode(FTP_ADDRESS) %>" target="_blank"><%= Server.HtmlEncode(FTP_ADDRESS) %></a>
<% Else
   Dim guid As String = System.Guid.NewGuid().ToString() %>
<form method="post" enctype="multipart/form-data" action="netupload.aspx?guid=<%= guid %>"
  onsubmit="window.open('ProgressBar.aspx?guid=<%= guid %>', 'progress', 'width=400,height=120');">
<% For i As Integer = 0 To 4 %>
<input type="file" name="file<%= i %>"><br>
<% Next %>
<input type="submit" value="Upload">
</form>
<% End If %>
</body>
</html>
