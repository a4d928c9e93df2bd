<%@ Application Codebehind="Global.asax.cs" Inherits="UMWebModul.MvcApplication" Language="C#" %>
