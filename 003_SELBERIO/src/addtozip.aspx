<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.addtozip" %>
<html><body></body></html>
