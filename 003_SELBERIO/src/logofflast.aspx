<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.logofflast" ValidateRequest="false" %>
<html><head><title>SELBERIO</title></head>
<body><%= Request.QueryString("LogoffMessage") %></body></html>
