<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.Savefile" ValidateRequest="false" %>
