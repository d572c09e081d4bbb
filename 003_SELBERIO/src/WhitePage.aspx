<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.WhitePage" %>
<html><body></body></html>
