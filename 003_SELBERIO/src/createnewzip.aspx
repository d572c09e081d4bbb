<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.createnewzip" %>
<html><body></body></html>
