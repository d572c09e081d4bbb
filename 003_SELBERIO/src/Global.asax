<%@ Application Inherits="SELBERIO.Global" Language="vb" %>
