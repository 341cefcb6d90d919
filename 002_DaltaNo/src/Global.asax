<%@ Application Codebehind="Global.asax.cs" Inherits="DaltaNo.MvcApplication" Language="C#" %>
