<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.extractcontent" %>
<html><body></body></html>
