<%@ Application Codebehind="LorroZa\Global.asax.vb" Inherits="LorroZa.MvcApplication" Language="VB" %>
