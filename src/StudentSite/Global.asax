<%@ Application Codebehind="Global.asax.cs" Inherits="practice.MvcApplication" Language="C#" %>
