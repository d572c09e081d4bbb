<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO._Error" %>
<html><head><title>Error</title></head>
<body>
<asp:Label id="headingLabel" runat="server">An error has occurred</asp:Label>
<asp:Label id="errorLabel" runat="server" />
<p><asp:Label id="introLabel" runat="server">Address:</asp:Label> <asp:Label id="urlLabel" runat="server" /></p>
<pre><asp:Label id="detailLabel" runat="server" /></pre>
<pre><asp:Label id="stackLabel" runat="server" /></pre>
</body></html>
