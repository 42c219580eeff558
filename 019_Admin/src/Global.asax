<%@ Application Language="C#" Inherits="Fenrirex.Web.Admin.Global" %>
