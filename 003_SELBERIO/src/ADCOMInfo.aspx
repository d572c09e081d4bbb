<%@ Page Language="vb" AutoEventWireup="false" Inherits="SELBERIO.ADCOMInfo" %>
