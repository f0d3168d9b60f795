<%@ Application Codebehind="Global.asax.vb" Inherits="WebFormManager.MvcApplication" Language="VB" %>
