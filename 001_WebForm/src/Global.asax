<%@ Application Codebehind="Global.asax.vb" Inherits="WebForm.MvcApplication" Language="VB" %>
