<%@ Application Inherits="ProspectDirector.Web.HostApplication" Language="C#" %>
