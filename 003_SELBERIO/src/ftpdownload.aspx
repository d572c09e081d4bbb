<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.Ftpdownload" %>
