<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.endtrial" %>
<html><body>The trial period has ended, so your session is closed. <a href="Default.aspx" target="_parent">Log in</a></body></html>
