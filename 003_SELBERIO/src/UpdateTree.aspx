<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.UpdateTree" %>
<html><body><asp:Literal id="output" runat="server" /></body></html>
