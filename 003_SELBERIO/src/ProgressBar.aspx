<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.ProgressBar" %>
<html>
<head><title>Upload</title><%= strMeta %><script type="text/javascript" src="selberio.js"></script></head>
<body>
<asp:Literal id="barbody" runat="server" />
</body>
</html>
