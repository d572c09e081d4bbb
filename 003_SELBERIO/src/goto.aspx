<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO._goto" %>
