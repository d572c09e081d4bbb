<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.AddProperties" %>
<html>
<head><title>Properties</title><script type="text/javascript" src="selberio.js"></script></head>
<body>
<form id="myform" method="post" runat="server">
<asp:Literal id="output" runat="server" />
<asp:Button id="SetButton" runat="server" />
</form>
</body>
</html>
