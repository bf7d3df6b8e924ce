<%@ Application Codebehind="Global.asax.vb" Inherits="AuroraWeb.MvcApplication" Language="VB" %>
