<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.extractzip" %>
<html><body></body></html>
